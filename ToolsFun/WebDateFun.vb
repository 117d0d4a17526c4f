Namespace ToolsFun

    ''' <summary>
    ''' Date text in the Minguo (ROC) calendar, "113/05/31", or the Western one, "2024/5/31". A year
    ''' below 1911 is a Minguo year: adding 1911 gives the Western year.
    ''' </summary>
    Public Module WebDateFun

        ''' <summary>
        ''' The Western date "yyyy/MM/dd" of a Minguo or Western date text. A date without its day (or
        ''' month) gets the first day (month) of the period, or with DayMode 31 the last one. Empty text
        ''' gives "", text that is no date comes back as it is.
        ''' </summary>
        Public Function StrToDate(ByVal DateStr As String, Optional ByVal DayMode As Integer = 0) As String
            DateStr = Trim(DateStr & "")
            If DateStr = "" Then Return ""
            Dim Parts() As String = DateStr.Split(" "c)(0).Split("/"c, "-"c, "."c)
            Dim Y, M, D As Integer
            If Not Integer.TryParse(Parts(0), Y) Then Return DateStr
            If Y < 1911 Then Y += 1911
            If Parts.Length < 2 Then
                M = IIf(DayMode = 31, 12, 1)
            ElseIf Not Integer.TryParse(Parts(1), M) OrElse M < 1 OrElse M > 12 Then
                Return DateStr
            End If
            If Parts.Length < 3 Then
                D = IIf(DayMode = 31, Date.DaysInMonth(Y, M), 1)
            ElseIf Not Integer.TryParse(Parts(2), D) OrElse D < 1 OrElse D > Date.DaysInMonth(Y, M) Then
                Return DateStr
            End If
            Return New Date(Y, M, D).ToString("yyyy\/MM\/dd")
        End Function

        ''' <summary>The date text as StrToDate gives it, for the SQL builders.</summary>
        Public Function StrToDateSQL(ByVal DateStr As String, Optional ByVal DayMode As Integer = 0) As String
            Return StrToDate(DateStr, DayMode)
        End Function

        ''' <summary>The Minguo year of the date text, or of today without one.</summary>
        Public Function GetWorkCYear(Optional ByVal DateStr As String = Nothing, Optional ByVal Kind As Integer = 0) As Integer
            Dim WDate As String = StrToDate(DateStr)
            If Not IsDate(WDate) Then Return Date.Today.Year - 1911
            Return CDate(WDate).Year - 1911
        End Function

        ''' <summary>The date as "yyy/MM/dd" with a Minguo year (CDateFlag) or "yyyy/MM/dd".</summary>
        Public Function GetDateStr(ByVal DateValue As Object, Optional ByVal CDateFlag As Boolean = False, Optional ByVal TimeFlag As Boolean = False) As String
            If TypeOf DateValue Is String Then DateValue = StrToDate(DateValue)
            If Not IsDate(DateValue) Then Return DateValue & ""
            Dim d As Date = CDate(DateValue)
            If Not CDateFlag Then Return d.ToString("yyyy\/MM\/dd")
            Return (d.Year - 1911) & d.ToString("\/MM\/dd")
        End Function

    End Module

End Namespace
