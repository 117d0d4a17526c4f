Namespace DB.LSBAct.DAT

    ''' <summary>The plans and outlays of the budget units.</summary>
    Public Module BaseCodeDT

        Public Function GetDepPlanDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal DateStr As Object = Nothing, Optional ByVal p6 As Integer = 1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal p8 As Boolean = False, Optional ByVal GetFlag As Integer = 2, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Boolean = False, Optional ByVal p13 As Boolean = False) As DataTable
            Throw New NotImplementedException("BaseCodeDT.GetDepPlanDT")
        End Function

        Public Function GetDepPlanOutlayDT(ByVal SelectField As String, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal DateStr As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal p9 As Boolean = False, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Boolean = False) As DataTable
            Throw New NotImplementedException("BaseCodeDT.GetDepPlanOutlayDT")
        End Function

    End Module

End Namespace
