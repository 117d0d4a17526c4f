Imports System.Net
Imports System.Net.Http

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

End Class
