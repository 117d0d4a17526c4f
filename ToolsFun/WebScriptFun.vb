Namespace ToolsFun

    ''' <summary>Run control of the long report builders.</summary>
    Public Module WebScriptFun

        ''' <summary>
        ''' Marks in the session, under Key, the run that CheckStr names (a new one when it is empty)
        ''' while the report is built, and clears the mark when Finished.
        ''' </summary>
        Public Sub OnlyRunCheck(Optional ByRef CheckStr As String = Nothing, Optional ByVal Key As String = "_OnlyRunCheck_", Optional ByVal Finished As Boolean = False)
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return
            If Finished Then
                HttpContext.Current.Session.Remove(Key)
            Else
                If CheckStr = "" Then CheckStr = Guid.NewGuid.ToString
                HttpContext.Current.Session(Key) = CheckStr
            End If
        End Sub

    End Module

End Namespace
