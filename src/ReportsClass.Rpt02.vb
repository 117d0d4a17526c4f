' Builds the rows of a grouped budget-execution summary for one period ending at EDateStr. A
' temporary detail table is created first, under the name "##TC02" on the connection opened here.
' GetPayGroupDT then groups that table's data by the given filters into MyTable. Each filter code
' that was supplied is turned into a display name with a single-value lookup on the same
' connection. A per-row pass then splits packed ";" amounts into their own columns, computes
' balances, an execution rate and formatted two-line cells, and fills every row with the same
' filter names and date label.
Imports System.Data.SqlClient
Imports System.Configuration
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT

Partial Public Class ReportsClass

#Region " ShowRpt02 one month "
    ''' <summary>
    ''' 取得顯示php3.0報表群組匯總表 資料內容
    ''' </summary>
    ''' <param name="GroupOrder">資料群組排序欄位(Optional)</param>
    ''' <param name="EDateStr">查詢結束日期(Optional)</param>
    ''' <param name="SDateStr">查詢起始日期(Optional)</param>
    ''' <param name="acmYear">查詢年度(Optional)</param>
    ''' <param name="acmTeaCode">計畫碼(Optional)</param>
    ''' <param name="acvOutlayYear">業務費代碼年度(Optional)</param>
    ''' <param name="acvBgtSourceCode">預算來源代碼(Optional)</param>
    ''' <param name="acvAccKind">科目別(Optional)</param>
    ''' <param name="acmBgtUnitNo">預算單位代碼(Optional)</param>
    ''' <param name="acmWorkUnitNo">所屬單位代碼(Optional)</param>
    ''' <param name="acvBizCode">業務項目代碼(Optional)</param>
    ''' <param name="plnPlanCode">計畫代碼(Optional)</param>
    ''' <param name="oulOutlayCode">業務費項目代碼(Optional)</param>
    ''' <param name="acmWorkUserNo">承辦人(Optional)</param>
    ''' <param name="acmMemo">用途(Optional)</param>
    ''' <param name="acmPayName">受款對象(Optional)</param>
    ''' <param name="acmWordNum">繳納憑證字號(Optional)</param>
    ''' <param name="acmProdCaseNum">物品驗收單號(Optional)</param>
    ''' <param name="ChkV2Flag">已核結(Optional)</param>
    ''' <param name="ChkV2ResFlag">未核結(Optional)</param>
    ''' <param name="ChkPrePayFlag">預付(Optional)</param>
    ''' <param name="ChkNoFinalFlag">暫付(Optional)</param>
    ''' <returns>查詢資料的DataTable</returns>
    Public Shared Function ShowRpt02(Optional ByVal GroupOrder As String = vbNullString, Optional ByVal EDateStr As String = vbNullString _
                                     , Optional ByVal SDateStr As String = vbNullString, Optional ByVal acmYear As Integer = 0 _
                                     , Optional ByVal acmTeaCode As String = vbNullString, Optional ByVal acvOutlayYear As Integer = 0 _
                                     , Optional ByVal acvBgtSourceCode As String = vbNullString, Optional ByVal acvAccKind As String = vbNullString _
                                     , Optional ByVal acmBgtUnitNo As String = vbNullString, Optional ByVal acmWorkUnitNo As String = vbNullString _
                                     , Optional ByVal acvBizCode As String = vbNullString, Optional ByVal plnPlanCode As String = vbNullString _
                                     , Optional ByVal oulOutlayCode As String = vbNullString, Optional ByVal acmWorkUserNo As String = vbNullString _
                                     , Optional ByVal acmMemo As String = vbNullString, Optional ByVal acmPayName As String = vbNullString _
                                     , Optional ByVal acmWordNum As String = vbNullString, Optional ByVal acmProdCaseNum As String = vbNullString _
                                     , Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False _
                                     , Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False _
                                     , Optional ByVal SelectField As String = vbNullString, Optional ByVal plnLevel As String = vbNullString _
                                     , Optional ByVal oulLevel As String = vbNullString, Optional ByVal OtherFieldKind As Integer = 0 _
                                     , Optional ByRef SQL As String = vbNullString, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing _
                                     , Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1 _
                                     , Optional ByVal Filter As String = vbNullString, Optional ByVal UserRes1Flag As Boolean = True _
                                     , Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True _
                                     , Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True _
                                     , Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = vbNullString _
                                     , Optional ByVal SubPlanLevel As Integer = 3, Optional ByVal TopCnt As Integer = 0 _
                                     , Optional ByVal parDownLoadFlag As Boolean = True, Optional ByVal parAccNoFlag As String = "0" _
                                     , Optional ByVal parBgtKind As String = "-1", Optional ByVal parReloadFlag As Boolean = False _
                                     , Optional ByVal parPassMod As String = Nothing, Optional ByVal parBgtWhereTxt As String = Nothing _
                                     , Optional ByVal acpIsAudit As String = "1" _
                                     ) As DataTable
        ' This one connection serves the temporary-table creation and every name lookup below.
        ' GetPayGroupDT is not given it and receives only the table name the helper returns.
        Dim conn As SqlConnection = NewConn(Nothing, Nothing)
        Dim PlanName As String
        Dim BizName As String
        Dim BudgetName As String
        Dim BudgetName2 As String
        Dim OulName As String
        Dim AccKind As String
        Dim MyTable As DataTable
        Dim i As Integer
        Dim TmpTableName As String
        ' The setting is read again inside the row loop, so both places must agree on the value
        ' "HPAGFC".
        Dim SysKind As String = ConfigurationSettings.AppSettings("SysKind")
        ' Under HPAGFC a TopCnt below 1 is raised to 50000, so 0 or -5 both become 50000 and 200
        ' stays 200. Under any other SysKind, 0 is passed on unchanged.
        If SysKind = "HPAGFC" And TopCnt < 1 Then
            TopCnt = 50000
        End If
        '建立暫存資料表
        TmpTableName = CreatePayDetailTmpDT(EDateStr, vbNullString, 2, atoi(acmYear), , , , , , "##TC02", conn, parReloadFlag, parPassMod)

        ' SDateStr and acmTeaCode are not passed here. SDateStr is used only later, in the HPAGFC
        ' estimate call. SQL and Params are handed on by reference, so whatever GetPayGroupDT puts
        ' in them reaches this method's caller.
        MyTable = GetPayGroupDT(GroupOrder, EDateStr, , acmYear _
                                , , atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode _
                                , plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum _
                                , ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, SelectField _
                                , plnLevel, oulLevel, 2, SQL, Params, EMonth, SMonth, Filter, UserRes1Flag _
                                , Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag _
                                , ShowLevelFlag, GroupFilter, SubPlanLevel, Val(TopCnt), False, parAccNoFlag, parBgtKind, TmpTableName _
                                , parPassMod:=parPassMod, parBgtWhereTxt:=parBgtWhereTxt, acpIsAudit:=acpIsAudit)

        ' These columns are added by name only, which makes them String columns in a DataTable.
        ' Every number written to them below is stored as text.
        MyTable.Columns.Add("AdjustBudget")
        MyTable.Columns.Add("MyPayMoney")
        MyTable.Columns.Add("MyVisaMoney")
        MyTable.Columns.Add("MyPayBackMoney")
        MyTable.Columns.Add("PlanName")
        MyTable.Columns.Add("OulName")
        MyTable.Columns.Add("BgtSource")
        MyTable.Columns.Add("AccKind")
        MyTable.Columns.Add("BgtDep")
        MyTable.Columns.Add("BizName")


        ' 支付金額, 調整後預算數 and 應付費用 are filled per row below. 應付費用 is set only on the download path
        ' and only under HPAGFC.
        MyTable.Columns.Add("DataDate")
        MyTable.Columns.Add("支付日期")
        MyTable.Columns.Add("支付金額")
        MyTable.Columns.Add("調整後預算數")
        MyTable.Columns.Add("應付費用")
        ' An empty filter compares equal to vbNullString in Visual Basic, so both Nothing and ""
        ' produce "全部". Any other value is looked up with GetDbVal, which reads one value from the
        ' generated query.
        If oulOutlayCode <> vbNullString Then
            Dim strw As String
            strw = GetOutlaySql("Select oulOutlayName ", acvOutlayYear, oulOutlayCode, , 1, , , 1, "codOutlayCode")
            OulName = GetDbVal(strw, , conn)
        Else
            OulName = "全部"
        End If
        ' The budget source name comes from GetBgtSourceSql's OrgName column for the given code.
        If acvBgtSourceCode <> vbNullString Then
            BudgetName = GetDbVal(GetBgtSourceSql(" Select A.OrgName ", , acvBgtSourceCode, _
                                            , 1, , , , 1), _
                                            , conn)
        Else
            BudgetName = "全部"
        End If
        ' The account kind name is looked up by acvAccKind alone, with no year argument.
        If acvAccKind <> vbNullString Then
            AccKind = GetDbVal(GetAccKindSql(" Select A.accKindName ", acvAccKind, , , , 1), _
                                           , conn)
        Else
            AccKind = "全部"
        End If
        ' The department name is looked up from the budget unit number.
        If acmBgtUnitNo <> vbNullString Then
            BudgetName2 = GetDbVal(GetDepSql("Select dptName ", acmBgtUnitNo, , , 0, False, , 1), _
                                           , conn)
        Else
            BudgetName2 = "全部"
        End If
        ' The business item name depends on both acvOutlayYear and acvBizCode, like the outlay
        ' lookup above.
        If acvBizCode <> vbNullString Then
            BizName = GetDbVal(GetBizNameSql("Select bizName ", acvOutlayYear, acvBizCode, , , , , 1), , conn)
        Else
            BizName = "全部"
        End If
        ' The condition keeps every plan whose code is a prefix of plnPlanCode. With "0102", plans
        ' coded "01" and "0102" both match, so the ancestor names come out together. Single quotes
        ' are doubled before the value is embedded in the SQL text.
        If plnPlanCode <> "" Then
            Dim PlanDT As DataTable
            PlanDT = GetPlanDT("", acvOutlayYear,,, "2",,, False, " and '" & plnPlanCode.Replace("'", "''") & "' Like A.plnPlanCode + '%' ",, Nothing)
            PlanName = ""
            ' Matched names are joined with a line feed after each one, so the text ends in vbLf.
            ' If nothing matches, PlanName stays "".
            For i = 0 To PlanDT.Rows.Count - 1
                PlanName = PlanName & PlanDT.Rows(i).Item("plnPlanName") & vbLf
            Next
        Else
            PlanName = "全部"
        End If
        ' With parDownLoadFlag False, 應付費用 is never filled and stays as loaded.
        If parDownLoadFlag Then
            ' The filter names are the same for every row because they describe the query, not the
            ' group.
            For i = 0 To MyTable.Rows.Count - 1
                MyTable.Rows(i).Item("PlanName") = PlanName
                MyTable.Rows(i).Item("OulName") = OulName
                MyTable.Rows(i).Item("BgtSource") = BudgetName
                MyTable.Rows(i).Item("AccKind") = AccKind
                MyTable.Rows(i).Item("BgtDep") = BudgetName2
                MyTable.Rows(i).Item("BizName") = BizName
                ' 預算金額 arrives as one ";"-joined string of at least three parts. Part 0 is kept as
                ' the base amount, part 1 goes to 預備金或追加減預算金額 and part 2 goes to 流入流出金額. Every
                ' read of parts 1 and 2 must come before the line that overwrites the column with part 0.
                ' After that the split has a single part and index 1 throws.
                MyTable.Rows(i).Item("AdjustBudget") = Format(Val(MyTable.Rows(i).Item("預算金額").split(";")(1)), "#,##0;(#,##0);-") & vbLf & Format(Val(MyTable.Rows(i).Item("預算金額").split(";")(2)), "#,##0;(#,##0);-")
                MyTable.Rows(i).Item("預備金或追加減預算金額") = MyTable.Rows(i).Item("預算金額").split(";")(1)
                MyTable.Rows(i).Item("流入流出金額") = MyTable.Rows(i).Item("預算金額").split(";")(2)
                MyTable.Rows(i).Item("預算金額") = MyTable.Rows(i).Item("預算金額").split(";")(0)
                ' 凍結節約刪減數 is split into frozen, savings and cut amounts. Its source column is not
                ' overwritten, so these three reads can come in any order, but the value still
                ' needs at least three parts.
                MyTable.Rows(i).Item("凍結數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(0)
                MyTable.Rows(i).Item("節約數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(1)
                MyTable.Rows(i).Item("刪減數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(2)
                ' This is the base amount plus the flow and reserve parts taken from 預算金額 just
                ' above.
                MyTable.Rows(i).Item("調整後預算數") = MyTable.Rows(i).Item("預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預備金或追加減預算金額")
                ' The first line is the unreconciled amount, 會簽數 - 實支數 - 暫付數, and the second is
                ' 會簽數. With 1000, 600 and 100 the cell reads "300" over "1,000". The format prints
                ' thousands separators, puts negatives in parentheses ("(250)") and shows zero as
                ' "-".
                MyTable.Rows(i).Item("MyVisaMoney") = Format(Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("實支數") & "") - Val(MyTable.Rows(i).Item("暫付數") & ""), "#,##0;(#,##0);-") _
                                                      & vbLf & Format(Val(MyTable.Rows(i).Item("會簽數") & ""), "#,##0;(#,##0);-")
                ' Each cell is concatenated with "" before Val, so DBNull or empty cells count as
                ' 0 instead of throwing.
                MyTable.Rows(i).Item("未核銷會簽數") = Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("實支數") & "") - Val(MyTable.Rows(i).Item("暫付數") & "")
                ' Available balance = reserve + flow + base - 會簽數 - 標餘款 - frozen - savings - cut.
                ' With 500, -200, 10000, 6000, 300, 1000, 0 and 0 the result is 3000.
                MyTable.Rows(i).Item("可動支餘額") = Val(MyTable.Rows(i).Item("預備金或追加減預算金額") & "") + Val(MyTable.Rows(i).Item("流入流出金額") & "") + Val(MyTable.Rows(i).Item("預算金額") & "") - Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("標餘款") & "") _
                    - Val(MyTable.Rows(i).Item("凍結數") & "") - Val(MyTable.Rows(i).Item("節約數") & "") - Val(MyTable.Rows(i).Item("刪減數") & "")
                ' This cell shows 實支數 over 暫付數, in the same format.
                MyTable.Rows(i).Item("MyPayMoney") = Format(Val(MyTable.Rows(i).Item("實支數") & ""), "#,##0;(#,##0);-") _
                                                     & vbLf & Format(Val(MyTable.Rows(i).Item("暫付數") & ""), "#,##0;(#,##0);-")
                ' The rate is computed only when the adjusted budget is positive. A zero or
                ' negative total gives 0, which also keeps the division from running on zero. With
                ' 實支數 4000, 暫付數 500, 決標未執行數 500 and a total of 10000, the stored rate is 0.5, a
                ' fraction rather than a percentage.
                If (MyTable.Rows(i).Item("預備金或追加減預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預算金額")) > 0 Then
                    MyTable.Rows(i).Item("執行率") = (MyTable.Rows(i).Item("實支數") + MyTable.Rows(i).Item("暫付數") + MyTable.Rows(i).Item("決標未執行數")) / (MyTable.Rows(i).Item("預備金或追加減預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預算金額"))
                Else
                    MyTable.Rows(i).Item("執行率") = 0
                End If
                ' EDateStr must be set and split on "/" into at least year, month and day, or this
                ' line throws. The range always starts on 01月01日 of the end year, whatever
                ' SDateStr holds. "112/05/31" yields "中華民國 112年01月01日 至 112年05月31日 ".
                MyTable.Rows(i).Item("DataDate") = "中華民國 " & EDateStr.Split("/")(0) & "年01月01日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) _
                                                   & "月" & EDateStr.Split("/")(2) & "日 "
                ' This cell shows 標餘款 over 繳回款.
                MyTable.Rows(i).Item("MyPayBackMoney") = Format(Val(MyTable.Rows(i).Item("標餘款") & ""), "#,##0;(#,##0);-") _
                                                       & vbLf & Format(Val(MyTable.Rows(i).Item("繳回款") & ""), "#,##0;(#,##0);-")
                ' The paid amount is 實支數 plus 暫付數, with blanks counted as 0.
                MyTable.Rows(i).Item("支付金額") = Val(MyTable.Rows(i).Item("實支數") & "") + Val(MyTable.Rows(i).Item("暫付數") & "")

                ' Only the HPAGFC value has a case here. Any other setting leaves 應付費用 empty on
                ' this path as well.
                Dim tmpCfg As String = ConfigurationSettings.AppSettings("SysKind") '專案配置
                Select Case tmpCfg
                    Case "HPAGFC"
                        Dim tmpaccno As String = ""
                        Dim tmpbgtunitno As String = ""
                        Dim tmpyears As Integer = 0
                        Dim tmpplancode As String = ""
                        Dim tmpoutlaycode As String = ""
                        ' Each grouping key is read only if GetPayGroupDT produced that column,
                        ' which depends on how the rows were grouped. A missing column leaves the
                        ' key as "", or 0 for the year.
                        If MyTable.Columns.Contains("acvAccKind") Then
                            tmpaccno = MyTable.Rows(i).Item("acvAccKind").ToString
                        End If
                        If MyTable.Columns.Contains("acmBgtUnitNo") Then
                            tmpbgtunitno = MyTable.Rows(i).Item("acmBgtUnitNo").ToString
                        End If
                        If MyTable.Columns.Contains("acvOutlayYear") Then
                            ' A blank year cell is skipped, so Convert.ToInt32 runs only on a
                            ' non-empty value.
                            If MyTable.Rows(i).Item("acvOutlayYear") & "" <> "" Then
                                tmpyears = Convert.ToInt32(MyTable.Rows(i).Item("acvOutlayYear"))
                            End If
                        End If
                        If MyTable.Columns.Contains("plnPlanCode") Then
                            tmpplancode = MyTable.Rows(i).Item("plnPlanCode").ToString
                        End If
                        If MyTable.Columns.Contains("oulOutlayCode") Then
                            tmpoutlaycode = MyTable.Rows(i).Item("oulOutlayCode").ToString
                        End If

                        ' One GetGetEstimateMoneySum2 call is made per row. It uses that row's
                        ' keys together with the report's year and the SDateStr–EDateStr range, so
                        ' the cost grows with the number of grouped rows.
                        MyTable.Rows(i).Item("應付費用") = GetGetEstimateMoneySum2(acmYear, Nothing, tmpaccno, tmpbgtunitno, tmpyears, tmpplancode, tmpoutlaycode, EDateStr, SDateStr, Nothing)


                End Select

            Next
        Else
            ' This branch repeats the download path's per-row steps but never fills 應付費用. The
            ' order of the formatted cells differs, but none of them reads another.
            For i = 0 To MyTable.Rows.Count - 1
                MyTable.Rows(i).Item("PlanName") = PlanName
                MyTable.Rows(i).Item("OulName") = OulName
                MyTable.Rows(i).Item("BgtSource") = BudgetName
                MyTable.Rows(i).Item("AccKind") = AccKind
                MyTable.Rows(i).Item("BgtDep") = BudgetName2
                MyTable.Rows(i).Item("BizName") = BizName
                ' The same order applies here: parts 1 and 2 are read before 預算金額 is replaced
                ' with part 0.
                MyTable.Rows(i).Item("AdjustBudget") = Format(Val(MyTable.Rows(i).Item("預算金額").split(";")(1)), "#,##0;(#,##0);-") & vbLf & Format(Val(MyTable.Rows(i).Item("預算金額").split(";")(2)), "#,##0;(#,##0);-")
                MyTable.Rows(i).Item("預備金或追加減預算金額") = MyTable.Rows(i).Item("預算金額").split(";")(1)
                MyTable.Rows(i).Item("流入流出金額") = MyTable.Rows(i).Item("預算金額").split(";")(2)
                MyTable.Rows(i).Item("預算金額") = MyTable.Rows(i).Item("預算金額").split(";")(0)
                ' The same three-part rule applies to 凍結節約刪減數 in this branch.
                MyTable.Rows(i).Item("凍結數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(0)
                MyTable.Rows(i).Item("節約數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(1)
                MyTable.Rows(i).Item("刪減數") = MyTable.Rows(i).Item("凍結節約刪減數").split(";")(2)
                MyTable.Rows(i).Item("調整後預算數") = MyTable.Rows(i).Item("預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預備金或追加減預算金額")
                MyTable.Rows(i).Item("MyPayMoney") = Format(Val(MyTable.Rows(i).Item("實支數") & ""), "#,##0;(#,##0);-") _
                                                     & vbLf & Format(Val(MyTable.Rows(i).Item("暫付數") & ""), "#,##0;(#,##0);-")
                MyTable.Rows(i).Item("MyVisaMoney") = Format(Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("實支數") & "") - Val(MyTable.Rows(i).Item("暫付數") & ""), "#,##0;(#,##0);-") _
                                                      & vbLf & Format(Val(MyTable.Rows(i).Item("會簽數") & ""), "#,##0;(#,##0);-")
                MyTable.Rows(i).Item("未核銷會簽數") = Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("實支數") & "") - Val(MyTable.Rows(i).Item("暫付數") & "")
                ' The formula matches the download branch, so the balance is the same whichever
                ' path is taken.
                MyTable.Rows(i).Item("可動支餘額") = Val(MyTable.Rows(i).Item("預備金或追加減預算金額") & "") + Val(MyTable.Rows(i).Item("流入流出金額") & "") + Val(MyTable.Rows(i).Item("預算金額") & "") - Val(MyTable.Rows(i).Item("會簽數") & "") - Val(MyTable.Rows(i).Item("標餘款") & "") _
                    - Val(MyTable.Rows(i).Item("凍結數") & "") - Val(MyTable.Rows(i).Item("節約數") & "") - Val(MyTable.Rows(i).Item("刪減數") & "")
                ' The division is guarded the same way as before, giving 0 when the adjusted
                ' budget is not positive.
                If (MyTable.Rows(i).Item("預備金或追加減預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預算金額")) > 0 Then
                    MyTable.Rows(i).Item("執行率") = (MyTable.Rows(i).Item("實支數") + MyTable.Rows(i).Item("暫付數") + MyTable.Rows(i).Item("決標未執行數")) / (MyTable.Rows(i).Item("預備金或追加減預算金額") + MyTable.Rows(i).Item("流入流出金額") + MyTable.Rows(i).Item("預算金額"))
                Else
                    MyTable.Rows(i).Item("執行率") = 0
                End If
                ' EDateStr must again have three "/"-separated parts, or this line throws.
                MyTable.Rows(i).Item("DataDate") = "中華民國 " & EDateStr.Split("/")(0) & "年01月01日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) _
                                                   & "月" & EDateStr.Split("/")(2) & "日 "
                MyTable.Rows(i).Item("MyPayBackMoney") = Format(Val(MyTable.Rows(i).Item("標餘款") & ""), "#,##0;(#,##0);-") _
                                                       & vbLf & Format(Val(MyTable.Rows(i).Item("繳回款") & ""), "#,##0;(#,##0);-")

                ' 支付金額 is the only total this branch adds after the date label, and it has no 應付費用
                ' counterpart.
                MyTable.Rows(i).Item("支付金額") = Val(MyTable.Rows(i).Item("實支數") & "") + Val(MyTable.Rows(i).Item("暫付數") & "")
            Next
        End If

        ' In the returned table 預算金額 holds only its first part. Its other two parts now sit in
        ' 預備金或追加減預算金額 and 流入流出金額.
        Return MyTable
    End Function


#End Region

End Class
