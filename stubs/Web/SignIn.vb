' Stand-in for the system's sign-in, which is not part of this module. Served as Login.aspx: it
' lets the user enter who and where they are, fills the session keys that the pages read, and goes
' back to the page asked for (ReturnUrl).
Imports System.Web.SessionState

Namespace Stubs

    Public Class SignIn
        Implements IHttpHandler, IRequiresSessionState

        ''' <summary>The form's fields: each fills Default_&lt;name&gt;, and the first four Login_&lt;name&gt; too.</summary>
        Private Shared ReadOnly Fields() As String = {"UserNo", "UserName", "UnitNo", "UnitName", "TeamNo", "TeamName", "RankNo", "Year", "Month"}

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim ReturnUrl As String = Context.Request.QueryString("ReturnUrl") & ""
            If Context.Request.HttpMethod = "POST" Then
                For Each Name As String In Fields
                    ' The pages read the team keys as default_TeamNo and default_TeamName.
                    Context.Session(IIf(Name.StartsWith("Team"), "default_", "Default_") & Name) = Context.Request.Form(Name)
                    If Array.IndexOf(Fields, Name) < 4 Then Context.Session("Login_" & Name) = Context.Request.Form(Name)
                Next
                Context.Response.Redirect(IIf(ReturnUrl = "", "~/", ReturnUrl))
                Return
            End If
            Dim Defaults As New Hashtable From {{"Year", Date.Today.Year - 1911}, {"Month", Date.Today.Month}}
            Context.Response.ContentType = "text/html; charset=utf-8"
            Context.Response.Write("<html><head><title>Sign in</title></head><body><form method=""post""><table>")
            For Each Name As String In Fields
                Context.Response.Write("<tr><td>" & Name & "</td><td><input name=""" & Name & """ value=""" & HttpUtility.HtmlAttributeEncode(Defaults(Name) & "") & """></td></tr>")
            Next
            Context.Response.Write("</table><input type=""submit"" value=""Sign in""></form></body></html>")
        End Sub

    End Class

End Namespace
