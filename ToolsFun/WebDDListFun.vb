Namespace ToolsFun

    ''' <summary>Fills and searches the pages' list controls.</summary>
    Public Module WebDDListFun

        ''' <summary>
        ''' Refills the list from the table: column 0 is the value and column 1 the text. FirstItemText,
        ''' when given, comes first with the value "", which the pages read as "nothing chosen".
        ''' </summary>
        Public Sub SetItems(ByVal List As DropDownList, ByVal Source As DataTable, Optional ByVal FirstItemText As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Boolean = False, Optional ByVal p6 As Boolean = False)
            List.Items.Clear()
            If FirstItemText IsNot Nothing Then List.Items.Add(New ListItem(FirstItemText, ""))
            For Each Row As DataRow In Source.Rows
                AddItem(List.Items, Row(0) & "", Row(1) & "")
            Next
        End Sub

        ''' <summary>The index of the item with this value, or -1.</summary>
        Public Function FindIdx(ByVal Items As ListItemCollection, ByVal Value As String, Optional ByVal p3 As Boolean = False) As Integer
            Return Items.IndexOf(Items.FindByValue(Value & ""))
        End Function

        ''' <summary>Adds an item at Index, or at the end for -1.</summary>
        Public Sub AddItem(ByVal Items As ListItemCollection, ByVal Value As String, ByVal Text As String, Optional ByVal Index As Integer = -1)
            If Index < 0 Then Items.Add(New ListItem(Text, Value)) Else Items.Insert(Index, New ListItem(Text, Value))
        End Sub

    End Module

End Namespace
