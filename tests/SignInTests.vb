Imports System.Net

Public Class SignInTests

    <Fact>
    Public Sub APageSendsAnUnsignedUserToSignInAndSignInBringsTheUserBack()
        Dim Browser As New Site
        ' With redirects turned off in Site, a request without the sign-in cookie comes back as
        ' 302 Found rather than as the sign-in page.
        Dim Response = Browser.Get("FrmPrint01.aspx?MenuID=1")
        Assert.Equal(HttpStatusCode.Found, Response.StatusCode)
        Dim SignInPath As String = Response.Headers.Location.OriginalString
        Assert.StartsWith("/Login.aspx?ReturnUrl=", SignInPath)

        Response = Browser.Post(SignInPath, New Dictionary(Of String, String) From {{"UserName", "Tester"}, {"Year", "113"}, {"Month", "5"}})
        Assert.Equal("/FrmPrint01.aspx?MenuID=1", Response.Headers.Location.OriginalString)
        ' The client's cookie container now holds the sign-in cookie, so this same request is not
        ' redirected.
        Response = Browser.Get("FrmPrint01.aspx?MenuID=1")
        Assert.NotEqual(HttpStatusCode.Found, Response.StatusCode)
    End Sub

End Class
