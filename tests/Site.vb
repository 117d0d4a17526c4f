Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports NPOI.HSSF.UserModel

''' <summary>A browser session against the site that run.sh started.</summary>
Public Class Site

    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("REPORTS_URL"), "http://127.0.0.1:8080/")
    Public ReadOnly Client As HttpClient

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Url)}
    End Sub

    ''' <summary>Signs in through the sign-in stand-in as a user of UnitNo in Year.</summary>
    Public Function SignIn(Optional ByVal UnitNo As String = "D01", Optional ByVal Year As Integer = 113, Optional ByVal Month As Integer = 5) As HttpResponseMessage
        Return Post("Login.aspx", New Dictionary(Of String, String) From {
            {"UserNo", "U01"}, {"UserName", "Tester"}, {"UnitNo", UnitNo}, {"UnitName", "Unit " & UnitNo},
            {"TeamNo", "T1"}, {"TeamName", "Team 1"}, {"RankNo", "1"}, {"Year", Year}, {"Month", Month}})
    End Function

    Public Function [Get](ByVal Path As String) As HttpResponseMessage
        Return Client.GetAsync(Path).Result
    End Function

    Public Function Post(ByVal Path As String, ByVal Form As IDictionary(Of String, String)) As HttpResponseMessage
        Return Client.PostAsync(Path, New FormUrlEncodedContent(Form)).Result
    End Function

    Public Function Html(ByVal Path As String) As String
        Return [Get](Path).Content.ReadAsStringAsync.Result
    End Function

    ''' <summary>Posts the page back as its form would, with Fields (name, value, ...) set; Target names the list whose change it raises.</summary>
    Public Function PostBack(ByVal Path As String, ByVal Page As String, ByVal Target As String, ByVal ParamArray Fields() As String) As HttpResponseMessage
        Dim Form As New Dictionary(Of String, String)
        For Each Input As Match In Regex.Matches(Page, "<input[^>]*type=""hidden""[^>]*>")
            Form(Regex.Match(Input.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(Input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        Form("__EVENTTARGET") = Target
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        Return Post(Path, Form)
    End Function

    ''' <summary>The values of the options of the list named Name.</summary>
    Public Shared Function Options(ByVal Page As String, ByVal Name As String) As List(Of String)
        Dim List As String = Regex.Match(Page, "<select[^>]*name=""" & Name & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(List, "<option[^>]*value=""([^""]*)""").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList
    End Function

    ''' <summary>Signs in as a user of D01 in 113 and prints the menu's report with the end date and unit given.</summary>
    Public Shared Function Print(ByVal MenuID As String, ByVal DownLoad As Boolean, ByVal ParamArray Fields() As String) As HttpResponseMessage
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        Dim Path As String = "FrmPrint01.aspx?MenuID=" & MenuID
        Dim Form As New List(Of String)(Fields) From {"TBEDate", "113/12/31", "DDLBgtDep", "D01", "BtnPrint", "列印"}
        If DownLoad Then Form.AddRange({"CBDownLoad", "on"})
        Return Browser.PostBack(Path, Browser.Html(Path), "", Form.ToArray)
    End Function

    ''' <summary>The rows of an .xls reply, each as the text of its cells.</summary>
    Public Shared Function Rows(ByVal Response As HttpResponseMessage) As List(Of String())
        Assert.Equal("application/vnd.ms-excel", Response.Content.Headers.ContentType.MediaType)
        Dim Book As New HSSFWorkbook(New IO.MemoryStream(Response.Content.ReadAsByteArrayAsync.Result))
        Dim Sheet = Book.GetSheetAt(0)
        Return Enumerable.Range(0, Sheet.LastRowNum + 1).Select(Function(r) If(Sheet.GetRow(r) Is Nothing, New String() {}, Sheet.GetRow(r).Cells.Select(Function(c) c.ToString).ToArray)).ToList
    End Function

End Class
