' Builds the data table for a report of actual payments. It fetches grouped payment rows from
' ReportFun.GetPayGroupDT, looks up a display name for each chosen filter, and adds text columns
' for those names, for pairs of formatted money figures and for a date-range caption. Each row's
' 預算金額 arrives as a semicolon-joined triple, which the row loop splits into its three budget
' parts. From those parts it derives the unverified countersigned amount, the remaining spendable
' balance and the execution rate. parDownLoadFlag chooses between two nearly identical loops that
' differ in whether 預備金或追加減預算金額 is refilled from that triple.
Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class ReportsClass


    '2-1,實支實付明細表
    Public Shared Function ShowRpt02_1(Optional ByVal GroupOrder As String = Nothing, _
                                         Optional ByVal EDateStr As String = Nothing, _
Optional ByVal SDateStr As String = Nothing, _
  Optional ByVal acmYear As Integer = 0, _
                               Optional ByVal acmTeaCode As String = Nothing, _
                                                               Optional ByVal acvOutlayYear As Integer = 0, _
                               Optional ByVal acvBgtSourceCode As String = Nothing, _
                               Optional ByVal acvAccKind As String = Nothing, _
                               Optional ByVal acmBgtUnitNo As String = Nothing, _
                                                             Optional ByVal acmWorkUnitNo As String = Nothing, _
                                        Optional ByVal acvBizCode As String = Nothing, _
                                          Optional ByVal plnPlanCode As String = Nothing, _
                          Optional ByVal oulOutlayCode As String = Nothing, _
                               Optional ByVal acmWorkUserNo As String = Nothing, _
                               Optional ByVal acmMemo As String = Nothing, _
                               Optional ByVal acmPayName As String = Nothing, _
    Optional ByVal acmWordNum As String = Nothing, _
   Optional ByVal acmProdCaseNum As String = Nothing, _
  Optional ByVal ChkV2Flag As Boolean = Nothing, _
   Optional ByVal ChkV2ResFlag As Boolean = Nothing, _
  Optional ByVal ChkPrePayFlag As Boolean = Nothing, _
   Optional ByVal ChkNoFinalFlag As Boolean = Nothing, _
    Optional ByVal SelectField As String = Nothing,
    Optional ByVal plnLevel As String = Nothing, _
    Optional ByVal oulLevel As String = Nothing, Optional ByVal OtherFieldKind As Integer = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = Nothing _
                                                , Optional ByVal SubPlanLevel As Integer = 3, Optional ByVal TopCnt As Integer = 0, Optional ByVal parDownLoadFlag As Boolean = True) As DataTable

        Dim MyDT1 As Data.DataTable
        Dim I As Integer
        ' One connection serves all the name lookups below and is passed to each MsDbFun.GetDbVal
        ' call.
        Dim conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        ' The loops below require 預算金額 in each returned row to be a semicolon-joined string of
        ' three amounts: index 0 is the budget, 1 the reserve or supplementary amount, and 2 the
        ' inflow or outflow amount.
        MyDT1 = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(GroupOrder, EDateStr, Nothing, StrFun.atoi(acmYear), Nothing, StrFun.atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, _
    ChkV2Flag, _
    ChkV2ResFlag, _
   ChkPrePayFlag, _
    ChkNoFinalFlag, _
    SelectField,
   plnLevel, _
   oulLevel, 2, SQL, _
                                                                       Nothing, -1, -1, _
                                                        Nothing, _
                                                        True, _
                                                          True, _
                                                          True, _
                                                          True, _
                                                          True, ShowLevelFlag, _
                                                            Nothing, 3, _
                                                            TopCnt, False, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
        ' Columns added without a type hold strings. They carry captions and preformatted text,
        ' and each money pair is joined with a line feed so that one cell shows two figures on two
        ' lines.
        MyDT1.Columns.Add("AdjustBudget")
        MyDT1.Columns.Add("MyPayMoney")
        MyDT1.Columns.Add("MyVisaMoney")
        MyDT1.Columns.Add("PlanName")
        MyDT1.Columns.Add("OulName")

        MyDT1.Columns.Add("BgtSource")
        MyDT1.Columns.Add("AccKind")
        MyDT1.Columns.Add("BgtDep")
        MyDT1.Columns.Add("BizName")


        MyDT1.Columns.Add("DataDate")

        MyDT1.Columns.Add("MyPayBackMoney")
        Dim OulStr As String
        Dim PlanStr As String
        Dim BudgetStr As String
        Dim DepStr As String
        Dim BizStr As String
        Dim AccKindStr As String

        ' VB treats a Nothing string as equal to "", so a filter left as Nothing or given as an
        ' empty string falls back to the label 全部 (all) instead of a looked-up name.
        If oulOutlayCode <> Nothing Then
            OulStr = MsDbFun.GetDbVal(DB.BasicData.DAT.BasicData.GetOutlaySql("Select oulOutlayName ", acvOutlayYear, oulOutlayCode, Nothing, 1, Nothing, Nothing, 1, "codOutlayCode"), Nothing, conn)
        Else
            OulStr = "全部"
        End If
        If acvBgtSourceCode <> Nothing Then
            BudgetStr = MsDbFun.GetDbVal(DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select A.OrgName ", Nothing, acvBgtSourceCode, Nothing, 1, Nothing, Nothing, Nothing, 1), Nothing, conn)
        Else
            BudgetStr = "全部"
        End If

        If acvAccKind <> Nothing Then
            AccKindStr = MsDbFun.GetDbVal(DB.BasicData.DAT.BasicData.GetAccKindSql(" Select A.accKindName ", acvAccKind, Nothing, Nothing, Nothing, 1), Nothing, conn)
        Else
            AccKindStr = "全部"
        End If
        If acmBgtUnitNo <> Nothing Then
            DepStr = MsDbFun.GetDbVal(DB.BasicData.DAT.BasicData.GetDepSql("Select dptName ", acmBgtUnitNo, Nothing, Nothing, 0, False, Nothing, 1), Nothing, conn)
        Else
            DepStr = "全部"
        End If
        If acvBizCode <> Nothing Then
            BizStr = MsDbFun.GetDbVal(DB.BasicData.DAT.BasicData.GetBizNameSql("Select bizName ", acvOutlayYear, acvBizCode, Nothing, Nothing, Nothing, Nothing, 1), Nothing, conn)

        Else
            BizStr = "全部"
        End If
        ' The extra condition keeps every plan whose code is a prefix of plnPlanCode, so the given
        ' plan and its ancestors are listed. Single quotes are doubled to keep the code one SQL
        ' literal. Example: A0102 matches plans coded A, A01 and A0102.
        If plnPlanCode <> "" Then
            Dim MYDT2 As Data.DataTable
            MYDT2 = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", acvOutlayYear, Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(plnPlanCode, "'", "''") & "' Like A.plnPlanCode + '%' ", Nothing, Nothing, "codPlanCode")
            PlanStr = ""
            ' Names are appended in the table's row order, and each is followed by a line feed,
            ' including the last one.
            For I = 0 To MYDT2.Rows.Count - 1
                PlanStr = PlanStr & (MYDT2.Rows(I).Item("plnPlanName") & vbLf)
            Next
        Else
            PlanStr = "全部"

        End If

        ' Both branches fill the same columns. Only this one also overwrites 預備金或追加減預算金額 from part
        ' 1 of the triple, so the balance and rate here use that part.
        If parDownLoadFlag = True Then
            For I = 0 To MyDT1.Rows.Count - 1
                MyDT1.Rows(I).Item("PlanName") = PlanStr
                MyDT1.Rows(I).Item("OulName") = OulStr
                MyDT1.Rows(I).Item("BgtSource") = BudgetStr
                MyDT1.Rows(I).Item("AccKind") = AccKindStr
                MyDT1.Rows(I).Item("BgtDep") = DepStr
                MyDT1.Rows(I).Item("BizName") = BizStr
                ' The pattern #,##0;(#,##0);- prints positives with thousands separators,
                ' negatives in parentheses and zero as a dash. For example, 1234567 gives
                ' 1,234,567, -500 gives (500) and 0 gives -.
                MyDT1.Rows(I).Item("AdjustBudget") = Format(Val(MyDT1.Rows(I).Item("預算金額").split(";")(1)), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("預算金額").split(";")(2)), "#,##0;(#,##0);-")
                MyDT1.Rows(I).Item("預備金或追加減預算金額") = MyDT1.Rows(I).Item("預算金額").split(";")(1)
                MyDT1.Rows(I).Item("流入流出金額") = MyDT1.Rows(I).Item("預算金額").split(";")(2)

                ' This must come after parts 1 and 2 are read. Once 預算金額 holds only part 0,
                ' splitting it again yields one element, and indexes 1 and 2 would fail.
                MyDT1.Rows(I).Item("預算金額") = MyDT1.Rows(I).Item("預算金額").split(";")(0)

                ' The first line is the countersigned amount not yet covered by actual or advance
                ' payments, and the second is the countersigned total. Val of a value & "" turns a
                ' DBNull into 0. Example: 會簽數 100000, 實支數 60000 and 暫付數 10000 give 30,000 over
                ' 100,000.
                MyDT1.Rows(I).Item("MyVisaMoney") = Format(Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("實支數") & "") - Val(MyDT1.Rows(I).Item("暫付數") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("會簽數") & ""), "#,##0;(#,##0);-")
                MyDT1.Rows(I).Item("未核銷會簽數") = Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("實支數") & "") - Val(MyDT1.Rows(I).Item("暫付數") & "")
                ' The spendable balance is the three budget parts minus the countersigned and 標餘款
                ' amounts. Example: 500000 + 20000 + (-10000) - 300000 - 5000 = 205000.
                MyDT1.Rows(I).Item("可動支餘額") = Val(MyDT1.Rows(I).Item("預備金或追加減預算金額") & "") + Val(MyDT1.Rows(I).Item("流入流出金額") & "") + Val(MyDT1.Rows(I).Item("預算金額") & "") - Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("標餘款") & "")
                MyDT1.Rows(I).Item("MyPayMoney") = Format(Val(MyDT1.Rows(I).Item("實支數") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("暫付數") & ""), "#,##0;(#,##0);-")
                ' The guard avoids dividing by a zero or negative total, and the rate is stored as
                ' a fraction, not a percentage. Example: (200000 + 50000 + 5000) / 510000 = 0.5.
                If (MyDT1.Rows(I).Item("預備金或追加減預算金額") + MyDT1.Rows(I).Item("流入流出金額") + MyDT1.Rows(I).Item("預算金額")) > 0 Then
                    MyDT1.Rows(I).Item("執行率") = (MyDT1.Rows(I).Item("實支數") + MyDT1.Rows(I).Item("暫付數") + MyDT1.Rows(I).Item("決標未執行數")) / (MyDT1.Rows(I).Item("預備金或追加減預算金額") + MyDT1.Rows(I).Item("流入流出金額") + MyDT1.Rows(I).Item("預算金額"))
                Else
                    MyDT1.Rows(I).Item("執行率") = 0
                End If
                ' The caption runs from 1 January of the end year to the end date itself. EDateStr
                ' must split on / into at least year, month and day, or indexing fails as soon as
                ' any row exists. Example: 113/06/30 gives 中華民國 113年01月01日 至 113年06月30日.
                MyDT1.Rows(I).Item("DataDate") = "中華民國 " & EDateStr.Split("/")(0) & "年" & "01月01日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) & "月" & EDateStr.Split("/")(2) & "日 "
                ' 標餘款 goes on the first line and 繳回款 on the second, both with the same pattern.
                MyDT1.Rows(I).Item("MyPayBackMoney") = Format(Val(MyDT1.Rows(I).Item("標餘款") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("繳回款") & ""), "#,##0;(#,##0);-")
            Next
        Else
            For I = 0 To MyDT1.Rows.Count - 1
                MyDT1.Rows(I).Item("PlanName") = PlanStr
                MyDT1.Rows(I).Item("OulName") = OulStr
                MyDT1.Rows(I).Item("BgtSource") = BudgetStr
                MyDT1.Rows(I).Item("AccKind") = AccKindStr
                MyDT1.Rows(I).Item("BgtDep") = DepStr
                MyDT1.Rows(I).Item("BizName") = BizStr
                MyDT1.Rows(I).Item("AdjustBudget") = Format(Val(MyDT1.Rows(I).Item("預算金額").split(";")(1)), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("預算金額").split(";")(2)), "#,##0;(#,##0);-")
                ' Here 預備金或追加減預算金額 is not taken from part 1, although AdjustBudget still displays
                ' part 1.
                MyDT1.Rows(I).Item("流入流出金額") = MyDT1.Rows(I).Item("預算金額").split(";")(2)
                MyDT1.Rows(I).Item("預算金額") = MyDT1.Rows(I).Item("預算金額").split(";")(0)

                MyDT1.Rows(I).Item("MyPayMoney") = Format(Val(MyDT1.Rows(I).Item("實支數") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("暫付數") & ""), "#,##0;(#,##0);-")
                MyDT1.Rows(I).Item("MyVisaMoney") = Format(Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("實支數") & "") - Val(MyDT1.Rows(I).Item("暫付數") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("會簽數") & ""), "#,##0;(#,##0);-")
                MyDT1.Rows(I).Item("未核銷會簽數") = Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("實支數") & "") - Val(MyDT1.Rows(I).Item("暫付數") & "")
                ' This uses whatever 預備金或追加減預算金額 GetPayGroupDT supplied, so for the same data the
                ' balance can differ from the other branch.
                MyDT1.Rows(I).Item("可動支餘額") = Val(MyDT1.Rows(I).Item("預備金或追加減預算金額") & "") + Val(MyDT1.Rows(I).Item("流入流出金額") & "") + Val(MyDT1.Rows(I).Item("預算金額") & "") - Val(MyDT1.Rows(I).Item("會簽數") & "") - Val(MyDT1.Rows(I).Item("標餘款") & "")
                ' The rate's denominator also uses the returned 預備金或追加減預算金額 rather than part 1 of
                ' the triple.
                If (MyDT1.Rows(I).Item("預備金或追加減預算金額") + MyDT1.Rows(I).Item("流入流出金額") + MyDT1.Rows(I).Item("預算金額")) > 0 Then
                    MyDT1.Rows(I).Item("執行率") = (MyDT1.Rows(I).Item("實支數") + MyDT1.Rows(I).Item("暫付數") + MyDT1.Rows(I).Item("決標未執行數")) / (MyDT1.Rows(I).Item("預備金或追加減預算金額") + MyDT1.Rows(I).Item("流入流出金額") + MyDT1.Rows(I).Item("預算金額"))
                Else
                    MyDT1.Rows(I).Item("執行率") = 0
                End If
                ' Same caption as in the other branch, with the same requirement on the EDateStr
                ' format.
                MyDT1.Rows(I).Item("DataDate") = "中華民國 " & EDateStr.Split("/")(0) & "年" & "01月01日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) & "月" & EDateStr.Split("/")(2) & "日 "
                MyDT1.Rows(I).Item("MyPayBackMoney") = Format(Val(MyDT1.Rows(I).Item("標餘款") & ""), "#,##0;(#,##0);-") & vbLf & Format(Val(MyDT1.Rows(I).Item("繳回款") & ""), "#,##0;(#,##0);-")
            Next
        End If
        ' When GetPayGroupDT returns no rows, the table comes back with only the empty added
        ' columns, and EDateStr is never parsed.
        Return MyDT1
    End Function


End Class
