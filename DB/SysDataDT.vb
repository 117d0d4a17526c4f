Namespace DB.SystemData.DAT

    ''' <summary>The system's menu table.</summary>
    Public Module SysDataDT

        ''' <summary>
        ''' The menu entry's columns (PK_MnuNo, mnuName, mnuMode) by name; empty for an unknown
        ''' MenuID, so that PK_MnuNo reads as nothing.
        ''' </summary>
        Public Function GetMenuModeDT(ByVal MenuID As String, Optional ByVal Conn As SqlConnection = Nothing) As SortedList
            Dim Cmd As New SqlCommand(" Select PK_MnuNo, mnuName, mnuMode From sysMenu Where PK_MnuNo = @MenuID ")
            Cmd.Parameters.AddWithValue("@MenuID", MenuID & "")
            Dim Menu As New SortedList(StringComparer.OrdinalIgnoreCase)
            Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(Cmd, Nothing, Conn)
            If dt.Rows.Count > 0 Then
                For Each Column As DataColumn In dt.Columns
                    Menu(Column.ColumnName) = dt.Rows(0)(Column)
                Next
            End If
            Return Menu
        End Function

    End Module

End Namespace
