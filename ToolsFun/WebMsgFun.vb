Namespace ToolsFun

    ''' <summary>Messages shown to the user in a browser alert.</summary>
    Public Module WebMsgFun

        ''' <summary>Writes the alert into the response at once, so it shows even when the page ends right after.</summary>
        Public Sub Show(ByVal Message As String)
            If HttpContext.Current Is Nothing Then Return
            HttpContext.Current.Response.Write("<script>alert('" & HttpUtility.JavaScriptStringEncode(Message) & "');</script>")
        End Sub

    End Module

End Namespace
