Namespace DB.SystemData.DAT

    ''' <summary>The system's menu table.</summary>
    Public Module SysDataDT

        Public Function GetMenuModeDT(ByVal MenuID As String, Optional ByVal p2 As Object = Nothing) As SortedList
            Throw New NotImplementedException("SysDataDT.GetMenuModeDT")
        End Function

    End Module

End Namespace
