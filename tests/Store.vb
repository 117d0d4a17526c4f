Imports ToolsFun

''' <summary>The test database: runs the rows a test writes, on the stand-in that run.sh started.</summary>
Public Module Store

    Public Sub Run(ByVal ParamArray Sql() As String)
        For Each Statement In Sql
            MsDbFun.GetDbVal(Statement)
        Next
    End Sub

    ''' <summary>Empties the tables before a test writes its own rows.</summary>
    Public Sub Clear(ByVal ParamArray Tables() As String)
        Run(Tables.Select(Function(t) "Delete From " & t).ToArray)
    End Sub

End Module
