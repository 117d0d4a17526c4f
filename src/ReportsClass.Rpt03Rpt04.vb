' Builds the data tables for two reports on top of DB.LSBAct.DAT.ReportFun.GetPayGroupDT, which
' does the querying, so both methods only adjust the rows it returns. ShowRpt03 forwards its
' caller's filters almost unchanged and stamps each row with a title built from EDateStr.
' ShowRpt04 fixes the grouping, month range and flags itself, adds a plnAliasNo column through a
' SQL fragment, and splits that alias into 款, 項, 目 and 節 columns. It also unpacks the
' semicolon-joined 原分配預算數 value into inflow, outflow, percentage and after-transfer amounts.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports DB.Base.BIZ

Partial Public Class ReportsClass

    Public Shared Function ShowRpt03(Optional GroupOrder As String = Nothing, Optional EDateStr As String = Nothing, Optional SDateStr As String = Nothing, Optional acmYear As Integer = 0, Optional acmTeaCode As String = Nothing, Optional acvOutlayYear As Integer = 0, Optional acvBgtSourceCode As String = Nothing, Optional acvAccKind As String = Nothing, Optional acmBgtUnitNo As String = Nothing, Optional acmWorkUnitNo As String = Nothing, Optional acvBizCode As String = Nothing, Optional plnPlanCode As String = Nothing, Optional oulOutlayCode As String = Nothing, Optional acmWorkUserNo As String = Nothing, Optional acmMemo As String = Nothing, Optional acmPayName As String = Nothing, Optional acmWordNum As String = Nothing, Optional acmProdCaseNum As String = Nothing, Optional ChkV2Flag As Boolean = False, Optional ChkV2ResFlag As Boolean = False, Optional ChkPrePayFlag As Boolean = False, Optional ChkNoFinalFlag As Boolean = False, Optional SelectField As String = Nothing, Optional plnLevel As String = Nothing, Optional oulLevel As String = Nothing, Optional OtherFieldKind As Integer = 0, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing, Optional EMonth As Integer = -1, Optional SMonth As Integer = -1, Optional Filter As String = Nothing, Optional UserRes1Flag As Boolean = True, Optional Kind1Res2_3_11Flag As Boolean = True, Optional Kind2Res3_11Flag As Boolean = True, Optional Kind3Res11Flag As Boolean = True, Optional Kind11Res12Flag As Boolean = True, Optional ShowLevelFlag As Integer = 1, Optional GroupFilter As String = Nothing, Optional SubPlanLevel As Integer = 3, Optional TopCnt As Integer = 0) As DataTable
        ' These three locals hold the values ShowRpt03 always sends for the date-mark,
        ' account-number and budget-kind arguments, which ShowRpt04 takes as optional parameters
        ' instead.
        Dim SDateChkMarkFlag As Boolean = False
        Dim parAccNoFlag As String = "0"
        Dim parBgtKind As String = "-1"

        Dim DT As DataTable
        Dim I As Integer

        Dim cnS As SqlConnection = Nothing
        ' SQL and Params are the caller's own ByRef variables, passed straight on, so anything
        ' GetPayGroupDT writes back through them reaches ShowRpt03's caller.
        DT = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(GroupOrder, EDateStr, SDateStr, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, SelectField, plnLevel, oulLevel, OtherFieldKind, SQL, Params, EMonth, SMonth, Filter, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, ShowLevelFlag, GroupFilter, SubPlanLevel, TopCnt, SDateChkMarkFlag, parAccNoFlag, parBgtKind, Nothing, cnS, Nothing, False, Nothing, Nothing, "1")
        DT.Columns.Add("DataDate")
        ' Every row gets the same title text; when the query returns no rows, no title row is
        ' added, unlike ShowRpt04.
        For I = 0 To DT.Rows.Count - 1
            '找標題資料
            DT.Rows(I)("DataDate") = "至 " & EDateStr & " 月各組室差旅費"
        Next
        Return DT
    End Function

    Public Shared Function ShowRpt04(Optional GroupOrder As String = Nothing, Optional EDateStr As String = Nothing, Optional SDateStr As String = Nothing, Optional acmYear As Integer = 0, Optional acmTeaCode As String = Nothing, Optional acvOutlayYear As Integer = 0, Optional acvBgtSourceCode As String = Nothing, Optional acvAccKind As String = Nothing, Optional acmBgtUnitNo As String = Nothing, Optional acmWorkUnitNo As String = Nothing, Optional acvBizCode As String = Nothing, Optional plnPlanCode As String = Nothing, Optional oulOutlayCode As String = Nothing, Optional acmWorkUserNo As String = Nothing, Optional acmMemo As String = Nothing, Optional acmPayName As String = Nothing, Optional acmWordNum As String = Nothing, Optional acmProdCaseNum As String = Nothing, Optional ChkV2Flag As Boolean = False, Optional ChkV2ResFlag As Boolean = False, Optional ChkPrePayFlag As Boolean = False, Optional ChkNoFinalFlag As Boolean = False, Optional SelectField As String = Nothing, Optional plnLevel As String = Nothing, Optional oulLevel As String = Nothing, Optional OtherFieldKind As Integer = 0, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing, Optional EMonth As Integer = -1, Optional SMonth As Integer = -1, Optional Filter As String = Nothing, Optional UserRes1Flag As Boolean = True, Optional Kind1Res2_3_11Flag As Boolean = True, Optional Kind2Res3_11Flag As Boolean = True, Optional Kind3Res11Flag As Boolean = True, Optional Kind11Res12Flag As Boolean = True, Optional ShowLevelFlag As Integer = 1, Optional GroupFilter As String = Nothing, Optional SubPlanLevel As Integer = 3, Optional TopCnt As Integer = 0, Optional SDateChkMarkFlag As Boolean = False, Optional parAccNoFlag As String = "0", Optional parBgtKind As String = "-1") As DataTable
        Dim DT As DataTable
        Dim I As Integer
        Dim SplitPlanAlias As String()
        Dim bSMonth As Integer = -1
        Dim bEMonth As Integer = -1
        Dim bShowLevelFlag As Integer = 3
        Dim bSDateChkMarkFlag As Boolean = False
        Dim cnINVDB As SqlConnection = Nothing
        ' The group order, the empty start date, the months of -1, the False check flags and
        ' OtherFieldKind 2 are fixed here. The SQL fragment adds plnAliasNo: for a non-empty plan
        ' code it takes the first non-empty alias from codPlanCode of the same code version whose
        ' plan code is a prefix of CP.plnPlanCode, ordered by plan code descending, and otherwise
        ' ''.
        DT = DB.LSBAct.DAT.ReportFun.GetPayGroupDT("門計用流群項", EDateStr, Nothing, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, False, False, False, False, ",(CASE WHEN CP.plnPlanCode<>'' THEN ISNULL(( Select  top 1 plnAliasNo From codPlanCode PN Where NULLIF(plnAliasNo,'') IS NOT NULL AND PN.codCodeVer=acvOutlayYear And CP.plnPlanCode LIKE PN.plnPlanCode+'%' ORDER BY PN.plnPlanCode DESC),'') ELSE '' END) As plnAliasNo ", plnLevel, oulLevel, 2, SQL, Nothing, bSMonth, bEMonth, Nothing, False, False, False, False, False, ShowLevelFlag, Nothing, bShowLevelFlag, 0, bSDateChkMarkFlag, parAccNoFlag, parBgtKind, Nothing, cnINVDB, Nothing, False, Nothing, Nothing, "1")

        ' These columns are filled only by the loops below and start out empty.
        DT.Columns.Add("款")
        DT.Columns.Add("項")
        DT.Columns.Add("目")
        DT.Columns.Add("節")
        DT.Columns.Add("DataDate")

        If DT.Rows.Count > 0 Then
            ' Appending "" makes a missing key compare equal to "", so an absent SplitPlanAlias
            ' setting falls through to the fixed 2-5-2-2 split.
            If System.Configuration.ConfigurationSettings.AppSettings.Item("SplitPlanAlias") & "" <> "" Then
                ' The setting must hold at least four colon-separated lengths. Each piece starts
                ' where the previous ones end, so "2:5:2:2" yields positions 1-2, 3-7, 8-9 and
                ' 10-11.
                SplitPlanAlias = System.Configuration.ConfigurationSettings.AppSettings.Item("SplitPlanAlias").Split(":")
                For I = 0 To DT.Rows.Count - 1
                    DT.Rows(I)("款") = Mid(DT.Rows(I)("plnAliasNo"), 1, SplitPlanAlias(0))
                    DT.Rows(I)("項") = Mid(DT.Rows(I)("plnAliasNo"), Val(SplitPlanAlias(0)) + 1, SplitPlanAlias(1))
                    DT.Rows(I)("目") = Mid(DT.Rows(I)("plnAliasNo"), Val(SplitPlanAlias(0)) + Val(SplitPlanAlias(1)) + 1, SplitPlanAlias(2))
                    DT.Rows(I)("節") = Mid(DT.Rows(I)("plnAliasNo"), Val(SplitPlanAlias(0)) + Val(SplitPlanAlias(1)) + Val(SplitPlanAlias(2)) + 1, SplitPlanAlias(3))
                    ' EDateStr must be non-null and its text before the first "/" must be numeric,
                    ' or CInt throws. That year number is passed through BaseBiz.WNumToCNum to
                    ' build the title.
                    DT.Rows(I)("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(EDateStr.Split("/")(0))) & "年度"
                    ' 原分配預算數 arrives as at least three ";"-separated numbers. Parts 1 and 2 are
                    ' compared; in this branch CDbl throws on an empty or non-numeric part.
                    Select Case CDbl(DT.Rows(I)("原分配預算數").split(";")(1)) '經費換新
                        Case Is > CDbl(DT.Rows(I)("原分配預算數").split(";")(2))
                            ' For "1000;300;100", part 1 exceeds part 2, so 流入金額 becomes 200 and
                            ' 流出金額 becomes 0. With the parts swapped, 流出金額 would be 200 instead.
                            DT.Rows(I)("流入金額") = Val(DT.Rows(I)("原分配預算數").split(";")(1) & "") - Val(DT.Rows(I)("原分配預算數").split(";")(2) & "")
                            DT.Rows(I)("流出金額") = 0
                        Case Is < CDbl(DT.Rows(I)("原分配預算數").split(";")(2))
                            DT.Rows(I)("流入金額") = 0
                            DT.Rows(I)("流出金額") = Val(DT.Rows(I)("原分配預算數").split(";")(2) & "") - Val(DT.Rows(I)("原分配預算數").split(";")(1) & "")
                        Case Else
                            DT.Rows(I)("流入金額") = 0
                            DT.Rows(I)("流出金額") = 0
                    End Select
                    ' This must follow the comparison above, because replacing the packed value
                    ' with part 0 removes the parts used there.
                    DT.Rows(I)("原分配預算數") = DT.Rows(I)("原分配預算數").split(";")(0)
                    ' Both percentages fall back to 0 when the base is zero or negative.
                    ' Continuing the example, 200 / 1000 gives 0.2 for inflow and 0 for outflow.
                    DT.Rows(I)("流入百分比") = IIf(Val(DT.Rows(I)("原分配預算數")) > 0, Val(DT.Rows(I)("流入金額")) / Val(DT.Rows(I)("原分配預算數")), 0)
                    DT.Rows(I)("流出百分比") = IIf(Val(DT.Rows(I)("原分配預算數")) > 0, Val(DT.Rows(I)("流出金額")) / Val(DT.Rows(I)("原分配預算數")), 0)
                    ' The example gives 1000 + 200 − 0 = 1200.
                    DT.Rows(I)("流用後分配預算數") = Val(DT.Rows(I)("原分配預算數") & "") + Val(DT.Rows(I)("流入金額") & "") - Val(DT.Rows(I)("流出金額") & "")
                    ' Only this branch clears 流入流出說明, and only for rows with an empty outlay code.
                    If DT.Rows(I)("oulOutlayCode") & "" = "" Then
                        DT.Rows(I)("流入流出說明") = ""
                    End If
                Next
            Else
                ' The fixed widths 2, 5, 2 and 2 give the same split as the setting "2:5:2:2".
                For I = 0 To DT.Rows.Count - 1
                    DT.Rows(I)("款") = Mid(DT.Rows(I)("plnAliasNo"), 1, 2)  '取款
                    DT.Rows(I)("項") = Mid(DT.Rows(I)("plnAliasNo"), 3, 5)  '取項
                    DT.Rows(I)("目") = Mid(DT.Rows(I)("plnAliasNo"), 8, 2)  '取目
                    DT.Rows(I)("節") = Mid(DT.Rows(I)("plnAliasNo"), 10, 2)  '取節
                    DT.Rows(I)("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(EDateStr.Split("/")(0))) & "年度"
                    ' Here Val does the comparison, so an empty or non-numeric part counts as 0
                    ' instead of throwing. The subtraction below then relies on VB's implicit
                    ' string-to-number conversion.
                    Select Case Val(DT.Rows(I)("原分配預算數").split(";")(1) & "") '經費換新
                        Case Is > Val(DT.Rows(I)("原分配預算數").split(";")(2) & "")
                            DT.Rows(I)("流入金額") = DT.Rows(I)("原分配預算數").split(";")(1) - DT.Rows(I)("原分配預算數").split(";")(2)
                            DT.Rows(I)("流出金額") = 0
                        Case Is < Val(DT.Rows(I)("原分配預算數").split(";")(2) & "")
                            DT.Rows(I)("流入金額") = 0
                            DT.Rows(I)("流出金額") = DT.Rows(I)("原分配預算數").split(";")(2) - DT.Rows(I)("原分配預算數").split(";")(1)
                        Case Else
                            DT.Rows(I)("流入金額") = 0
                            DT.Rows(I)("流出金額") = 0
                    End Select
                    DT.Rows(I)("原分配預算數") = DT.Rows(I)("原分配預算數").split(";")(0)
                    DT.Rows(I)("流入百分比") = IIf(Val(DT.Rows(I)("原分配預算數")) > 0, Val(DT.Rows(I)("流入金額")) / Val(DT.Rows(I)("原分配預算數")), 0)
                    DT.Rows(I)("流出百分比") = IIf(Val(DT.Rows(I)("原分配預算數")) > 0, Val(DT.Rows(I)("流出金額")) / Val(DT.Rows(I)("原分配預算數")), 0)
                    DT.Rows(I)("流用後分配預算數") = Val(DT.Rows(I)("原分配預算數") & "") + Val(DT.Rows(I)("流入金額") & "") - Val(DT.Rows(I)("流出金額") & "")
                Next
            End If
        Else
            ' For an empty result, a single row carrying only the year title is added, so the
            ' report still has its heading. The same EDateStr precondition applies.
            Dim DR As DataRow = DT.NewRow
            DR("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(EDateStr.Split("/")(0))) & "年度"
            DT.Rows.Add(DR)
        End If

        Return DT
    End Function

End Class
