Namespace MyLibrary

    ''' <summary>Binds list controls to DataTables.</summary>
    Public Class BindDataExt

        ''' <summary>
        ''' Binds the list to the table: column 0 is the value and column 1 the text, after a first
        ''' item "......" of value "", as WebDDListFun gives every list.
        ''' </summary>
        Public Shared Sub BindListControl(ByVal List As ListControl, ByVal Source As DataTable)
            List.DataSource = Source
            List.DataValueField = Source.Columns(0).ColumnName
            List.DataTextField = Source.Columns(1).ColumnName
            List.DataBind()
            List.Items.Insert(0, New ListItem("......", ""))
        End Sub

    End Class

End Namespace
