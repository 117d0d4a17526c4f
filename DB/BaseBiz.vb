Namespace DB.Base.BIZ

    ''' <summary>Minguo dates and Chinese numerals for the reports.</summary>
    Public Module BaseBiz

        ''' <summary>The Minguo date "yyy/MM/dd" of a Western date text; "" for empty text.</summary>
        Public Function WDateToCDate(ByVal WDate As String) As String
            Return ToolsFun.WebDateFun.GetDateStr(WDate, True)
        End Function

        ''' <summary>The number in Chinese numerals, as years are written in titles: 113 gives 一百一十三.</summary>
        Public Function WNumToCNum(ByVal Number As Integer) As String
            Const Digits As String = "零一二三四五六七八九"
            Dim Units() As String = {"", "十", "百", "千"}
            If Number = 0 Then Return "零"
            Dim NumStr As String = Number.ToString
            Dim Result As String = ""
            Dim ZeroFlag As Boolean = False
            For i As Integer = 0 To NumStr.Length - 1
                Dim d As Integer = Val(NumStr(i))
                If d = 0 Then
                    ZeroFlag = True
                Else
                    If ZeroFlag Then Result &= "零"
                    ZeroFlag = False
                    Result &= Digits(d) & Units(NumStr.Length - 1 - i)
                End If
            Next
            ' Ten to nineteen are read without the leading one: 十五, not 一十五.
            If Result.StartsWith("一十") Then Result = Result.Substring(1)
            Return Result
        End Function

    End Module

End Namespace
