Namespace DB.LSBAct.DAT

    ''' <summary>The payment-detail set, budget groups and the ledger lines that the reports read.</summary>
    Public Module ReportFun

        Public Function CreatePayDetailTmpDT(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal Kind As Integer = 2, Optional ByVal acmYear As Integer = 0,
                Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal TmpTableName As String = Nothing, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal parReloadFlag As Boolean = False, Optional ByVal parPassMod As String = Nothing) As String
            Throw New NotImplementedException("ReportFun.CreatePayDetailTmpDT")
        End Function

        Public Function GetPayGroupDT(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing,
                Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0,
                Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing,
                Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing,
                Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing,
                Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing,
                Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False,
                Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByVal plnLevel As String = Nothing,
                Optional ByVal oulLevel As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByRef SQL As String = Nothing,
                Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1,
                Optional ByVal Filter As String = Nothing, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = Nothing, Optional ByVal SubPlanLevel As Integer = 3,
                Optional ByVal TopCnt As Integer = 0, Optional ByVal SDateChkMarkFlag As Boolean = False, Optional ByVal parAccNoFlag As String = "0",
                Optional ByVal parBgtKind As String = "-1", Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal conn As SqlConnection = Nothing,
                Optional ByVal p46 As Object = Nothing, Optional ByVal p47 As Boolean = False, Optional ByVal parPassMod As String = Nothing,
                Optional ByVal parBgtWhereTxt As String = Nothing, Optional ByVal acpIsAudit As String = "1") As DataTable
            Throw New NotImplementedException("ReportFun.GetPayGroupDT")
        End Function

        Public Function GetPayBookDT(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing,
                Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0,
                Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing,
                Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing,
                Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing,
                Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing,
                Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False,
                Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing,
                Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1,
                Optional ByVal Filter As String = Nothing, Optional ByVal parAccNoFlag As String = "0", Optional ByVal p30 As Integer = -1,
                Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal p33 As Boolean = False,
                Optional ByVal parPassMod As String = Nothing) As DataTable
            Throw New NotImplementedException("ReportFun.GetPayBookDT")
        End Function

        Public Function GetSumAdjustMoney(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, Optional ByVal acvNo As Integer = 0,
                Optional ByVal acmNo1 As Integer = 0, Optional ByVal acvNo1 As Integer = 0, Optional ByVal acmNo2 As Integer = 0, Optional ByVal acvNo2 As Integer = 0,
                Optional ByVal p10 As Integer = 0, Optional ByVal p11 As Integer = 0, Optional ByVal p12 As Integer = 0, Optional ByVal p13 As Integer = 0, Optional ByVal p14 As Integer = 0,
                Optional ByVal p15 As Boolean = False, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal parPassMod As String = Nothing) As String
            Throw New NotImplementedException("ReportFun.GetSumAdjustMoney")
        End Function

        Public Function GetPayDetailSQL(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal p3 As Integer = 0, Optional ByVal p4 As Integer = 0,
                Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal parPassMod As String = Nothing, Optional ByVal p11 As Integer = 0, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing,
                Optional ByVal p14 As Object = Nothing, Optional ByVal p15 As Object = Nothing, Optional ByVal p16 As Object = Nothing, Optional ByVal p17 As Object = Nothing) As String
            Throw New NotImplementedException("ReportFun.GetPayDetailSQL")
        End Function

        Public Function GetBudgetVal(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0,
                Optional ByVal p6 As Object = Nothing, Optional ByVal OutlayCodeOrYear As String = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing, Optional ByVal p10 As Object = Nothing,
                Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal p14 As Object = Nothing, Optional ByVal p15 As Object = Nothing,
                Optional ByVal p16 As Integer = 0, Optional ByVal p17 As Integer = 0, Optional ByVal p18 As Integer = 0, Optional ByVal p19 As Integer = 0) As Object
            Throw New NotImplementedException("ReportFun.GetBudgetVal")
        End Function

    End Module

End Namespace
