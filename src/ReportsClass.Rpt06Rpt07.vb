' Builds two special revenue and expenditure report tables. ShowRpt06 gets payment detail from
' ReportFun.CreatePayDetailTmpDT and totals paid and reserved amounts per document number with one
' SQL query. It then walks that result sorted by plan code and writes one detail row per document,
' a 小計 row whenever the level-3 work plan changes, and a closing 總計 row with budget figures.
' ShowRpt07 loads rows through LoadDataSetRpt07, passes them to SaveData and InsertSubTotal
' section by section, and appends a 總計 row from the shared dblMyTotal fields, which it zeroes
' first. LoadDataSetRpt07 binds @SDate, @EDate, @parOulYear and @parOulCode only when the matching
' input is given.
Imports ToolsFun.WebDateFun
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun.WebMsgFun
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports System.Web
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT.BasicData
Imports DB.Base.BIZ
Imports DB.Base.BIZ.BaseBiz


Imports DB.LSBAct.DAT
Imports DB.LSBAct.DAT.DocFun
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT

Partial Public Class ReportsClass

#Region "特別收支明細表_by廠商"
    ''' <summary>
    ''' 特別收支明細表
    ''' </summary>
    ''' <param name="GroupOrder">排序</param>
    ''' <param name="EDateStr">迄始日</param>
    ''' <param name="SDateStr">起始日</param>   
    ''' <param name="acmYear">年度(轉換後)</param>
    ''' <param name="acmTeaCode">機關代碼</param>
    ''' <param name="acvOutlayYear">經費來源年度</param>
    ''' <param name="acvBgtSourceCode">預算別</param>
    ''' <param name="acvAccKind">帳別</param>
    ''' <param name="acmBgtUnitNo">預算單位代碼</param>
    ''' <param name="acmWorkUnitNo">執行單位代碼</param>
    ''' <param name="acvBizCode">業務代碼</param>
    ''' <param name="plnPlanCode">計畫代碼</param>
    ''' <param name="oulOutlayCode">用途別科目</param>
    ''' <param name="acmWorkUserNo">業務人員代碼</param>
    ''' <param name="acmMemo">摘要</param>
    ''' <param name="acmPayName">簽收人</param>
    ''' <param name="acmWordNum">總收文文號</param>
    ''' <param name="acmProdCaseNum">採購案件編號</param>
    ''' <param name="Filter">篩選過濾用之欄位</param>
    Public Shared Function ShowRpt06(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional acmYear As Integer = 0, Optional acmTeaCode As String = Nothing, Optional acvOutlayYear As Integer = 0, Optional acvBgtSourceCode As String = Nothing, Optional acvAccKind As String = Nothing, _
                                     Optional ByVal acmBgtUnitNo As String = Nothing, Optional acmWorkUnitNo As String = Nothing, Optional acvBizCode As String = Nothing, Optional plnPlanCode As String = Nothing, Optional oulOutlayCode As String = Nothing, Optional acmWorkUserNo As String = Nothing, Optional acmMemo As String = Nothing, Optional acmPayName As String = Nothing,
                                     Optional acmWordNum As String = Nothing, Optional acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False,
                                     Optional SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing) As DataTable


        ' dtTmp first holds the grouped query result and is later replaced by the formatted report
        ' table; ino numbers the output rows in the order they are added.
        Dim dtTmp As New DataTable        '資料集
        Dim i As Integer
        Dim ino As Integer = 0
        Dim MyStartDate As String, MyEndDate As String
        Dim dbcn As SqlConnection = NewConn(Nothing)

        ' The opened connection is passed to CreatePayDetailTmpDT and used for the main query and
        ' for the per-row plan lookups. Note that CreatePayDetailTmpDT takes the end date before
        ' the start date.
        dbcn.Open()
        MyStartDate = ToolsFun.WebDateFun.StrToDate(SDateStr, 0)
        MyEndDate = ToolsFun.WebDateFun.StrToDate(EDateStr, 0)

        '建立資料暫存表
        Dim TmpPayDetail As String = ReportFun.CreatePayDetailTmpDT(MyEndDate, MyStartDate, 2, atoi(acmYear), True, True, True, True, True, "##_TA", dbcn, False, Nothing)

        '計算所需資料
        Dim MySqlStr As String

        ' In the outer query each group of word number plus acmNo1 becomes one report line; text
        ' and code columns are collapsed with Max and money columns with Sum.
        MySqlStr = " Select   Max( 廠商) As  廠商 , Max( 摘要) As  摘要 , Max( V2Money) as 決標金額, Max(工作計畫) As 工作計畫  , Sum(實支金額 ) as 實支金額, Sum(暫付金額 ) As 暫付金額 , Sum( 保留金額) As 保留金額, Max(acmYear) As acmYear , Max(acvPlanCode) as acvPlanCode "
        MySqlStr += " , Max( acvOutlayYear) As acvOutlayYear , Max(acvOutlaycode) As acvOutlaycode , Max(acvPlanCode)  As acvPlanCode "
        MySqlStr += " , Max(acmProdCaseVDate) as acmProdCaseVDate , Max( acmProdCaseEDate) As acmProdCaseEDate   From ( "
        ' The vendor comes from actMain1 when a matching row exists, else from actMain. The memo
        ' prefers the detail's own acvMemo, then actMain2, actMain1 and actMain, in that order.
        MySqlStr += " Select EV.AcmYear, IsNull(M1.acmPayName, M.acmPayName ) as 廠商, IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo)  as 摘要, EV.V2Money "
        ' The work plan name is the level-3 plan of the same code version whose code is a prefix
        ' of acvPlanCode; for example, plan code 'AB' matches acvPlanCode 'AB12'.
        MySqlStr += ",( Select plnPlanName From codPlanCode PND Where PND.codCodeVer = EV.acvOutlayYear  And EV.acvPlanCode Like PND.plnPlanCode +'%'  AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  ) As 工作計畫 "
        ' The paid amount counts only non-prepaid rows of acvMoney_Kind 11 or more whose document
        ' year equals the pay year. Kind 12 and above use PV1Money and kind 11 uses PVMoney; other
        ' rows give NULL, which SUM ignores.
        MySqlStr += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf
        ' The prepaid amount uses the same kind and year test but needs acvPrePayFlag '1'. A NULL
        ' flag is read as '0', so it counts as not prepaid.
        MySqlStr += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf
        ' The reserved amount is acvMoney only for kinds below 10, so a row of kind 10 lands in
        ' neither the paid nor the reserved column.
        MySqlStr += " ,(CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額 "
        ' The grouping key is the first non-empty value of acmTopWordNum and acmSourWordNum,
        ' falling back to acmWordNum. NULLIF turns empty strings into NULL so that ISNULL skips
        ' them.
        MySqlStr += " ,ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum "

        MySqlStr += " ,  EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  "
        MySqlStr += " ,  M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   "

        MySqlStr += " From "

        MySqlStr += vbCrLf
        ' The text returned by CreatePayDetailTmpDT is spliced in verbatim as the FROM source and
        ' aliased EV below.
        MySqlStr += TmpPayDetail
        MySqlStr += vbCrLf

        MySqlStr += "  EV Left Join actMain M On EV.acmYear= M.acmYear And EV.acmNo=M.acmNo  "
        MySqlStr += " Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=EV.acmNo And M1.acmNo1=EV.acmNo1 "
        ' actMain2 matches with acmNo1 taken as 0 when EV.acmNo1 is NULL, while the actMain1 join
        ' needs a non-null acmNo1.
        MySqlStr += " Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=EV.acmNo And M2.acmNo1=IsNull(EV.acmNo1,0) And M2.acmNo2=EV.acmNo2 "

        ' The year is always bound. The outlay code and outlay year filters are appended only when
        ' given, and the parameter block below uses the same tests, so each placeholder in the
        ' text gets a value.
        MySqlStr += " Where EV.acmYear=@AcmYear "
        ' VB treats Nothing as an empty string when comparing it with a String, so an empty
        ' oulOutlayCode also skips this filter.
        If oulOutlayCode <> Nothing Then
            ' This is a prefix match: a code of '04' keeps outlay codes such as '04' and '0401'.
            MySqlStr += " And EV.acvOutlayCode like @parOulCode +'%' "
        End If
        If acvOutlayYear > 0 Then
            MySqlStr += " And EV.acvOutlayYear =@parOulYear "
        End If
        MySqlStr += " ) MyDS Group By acmWordNum , acmNo1   "
        ' A group is dropped when both its reserved and paid sums are zero or below; prepaid
        ' amounts alone do not keep a group.
        MySqlStr += " Having  Sum(保留金額) >0 Or  Sum(實支金額) >0 "

        Dim myComm As New SqlCommand
        With myComm
            .CommandText = MySqlStr
            .CommandType = Data.CommandType.Text
            .Connection = dbcn
            With .Parameters
                .Add(New SqlParameter("@SDate", Data.SqlDbType.DateTime))
                .Item("@SDate").Value = MyStartDate
                .Add(New SqlParameter("@EDate", Data.SqlDbType.DateTime))
                .Item("@EDate").Value = MyEndDate
                .Add(New SqlParameter("@AcmYear", Data.SqlDbType.SmallInt))
                .Item("@AcmYear").Value = acmYear
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", Data.SqlDbType.SmallInt))
                    .Item("@parOulYear").Value = acvOutlayYear
                End If
                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", Data.SqlDbType.VarChar))
                    .Item("@parOulCode").Value = oulOutlayCode
                End If
            End With
        End With
        ' If the query fails, the message is shown and the still-empty dtTmp is returned without
        ' the report columns. Finally closes the connection and disposes the command on both
        ' paths.
        Try
            dtTmp = GetDbTable(myComm)
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return dtTmp
        Finally
            CloseConn(dbcn)
            myComm.Dispose()
        End Try
        ' Columns added by name only are String columns, so the numbers assigned below are stored
        ' as text.
        Dim DefDT As New DataTable
        With DefDT
            .Columns.Add("DataNo")
            .Columns.Add("AcmYear")
            .Columns.Add("PayName")
            .Columns.Add("AcmMemo")
            .Columns.Add("Visa2Money")
            .Columns.Add("ContractDate")
            .Columns.Add("ContractBDae")
            .Columns.Add("ContractEDate")
            .Columns.Add("acvPlanCode")
            .Columns.Add("PlanName")
            .Columns.Add("AcpPayMoney")
            .Columns.Add("VisaMoney")
            .Columns.Add("ReserveMoney")
            .Columns.Add("TotalMoney")
            .Columns.Add("DataDate")
            .Columns.Add("MyField1")
        End With
        ' Pay, KeepMoney, TotalMoney and MyV2Money are running totals for the current plan and
        ' reset at each subtotal. The Sum* variables and SumBudget run over the whole report and
        ' feed the 總計 row.
        Dim Pay As Double, SumPay As Double
        Dim KeepMoney As Double, SumKeepMoney As Double
        Dim TotalMoney As Double, SumTotalMoney As Double
        Dim SumV2Money As Double
        Dim strPlanCode As String = ""
        Dim strPlanName As String = ""
        Dim strOutlayYear As String = ""
        Dim SumBudget As Double = 0
        Dim strNowPlanCode As String
        Dim Row As DataRow
        Dim sglBudget As Double

        Dim MyV2Money As Double

        If dtTmp.Rows.Count > 0 Then
            dtTmp.DefaultView.RowFilter = ""
            ' Sorting by the full acvPlanCode keeps codes that share a prefix next to each other,
            ' so rows of one level-3 plan arrive in a single run and get a single subtotal.
            dtTmp.DefaultView.Sort = "acvPlanCode"
        End If

        If dtTmp.DefaultView.Count > 0 Then
            For i = 0 To dtTmp.DefaultView.Count - 1
                ' The level-3 plan is looked up with the same prefix rule as the query's 工作計畫
                ' column. Single quotes in the code are doubled because the value is inlined into
                ' the SQL text.
                Dim sqlPlan As String = GetPlanSql(" Select plnPlanCode,  plnPlanName, codCodeVer ", dtTmp.DefaultView(i)("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, False, " And ('" & Replace(dtTmp.DefaultView(i)("acvPlanCode") & "", "'", "''") & "' LIKE plnPlanCode + '%') AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))", 1, "codPlanCode")
                Dim strNowPlanName As String
                Dim dtTmp3 As DataTable
                dtTmp3 = GetDbTable(sqlPlan, Nothing, dbcn)
                ' A row with no matching plan gets an empty code and name, so all such rows group
                ' together under an empty plan.
                If dtTmp3.Rows.Count > 0 Then
                    strNowPlanCode = dtTmp3.Rows(0)("plnPlanCode")
                    strNowPlanName = dtTmp3.Rows(0)("plnPlanName")

                Else
                    strNowPlanCode = ""
                    strNowPlanName = ""
                End If

                ' When the plan code changes, a subtotal for the previous plan is written before
                ' the current row. Trace: plans A, A, B give detail A, detail A, 小計 A, detail B,
                ' then 小計 B and 總計 on the last row. The i > 0 test prevents a subtotal before the
                ' first row.
                If strPlanCode <> strNowPlanCode And i > 0 Then
                    Row = DefDT.NewRow
                    ino = ino + 1
                    ' The "0000#" format pads to five digits, so row 7 becomes "00007".
                    Row("DataNo") = Format(ino, "0000#")
                    Row("AcmYear") = ""
                    Row("PayName") = ""
                    Row("AcmMemo") = "小計"
                    Row("Visa2Money") = MyV2Money
                    Row("ContractDate") = ""
                    Row("ContractBDae") = ""
                    Row("ContractEDate") = ""
                    Row("acvPlanCode") = strPlanCode
                    Row("PlanName") = strPlanName
                    Row("AcpPayMoney") = Pay
                    Row("VisaMoney") = "0"
                    Row("ReserveMoney") = KeepMoney
                    Row("TotalMoney") = TotalMoney
                    Row("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' The budget is fetched for the plan just finished, using the previous row's
                    ' outlay year. strOutlayYear still holds that year because it is updated only
                    ' after this block.
                    sglBudget = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, strOutlayYear, Nothing, Nothing, Nothing, Nothing, Nothing, strPlanCode, Nothing, Nothing, 0, 0, 0, 0) & "")
                    SumBudget = SumBudget + sglBudget

                    ' The budget is shown in thousands; for example 2500000 becomes "預算總數
                    ' 2500千元". SumBudget adds up the budgets of the plans that have subtotals, for
                    ' the grand total.
                    Row("MyField1") = "預算總數 " & sglBudget / 1000 & "千元"
                    DefDT.Rows.Add(Row)

                    strPlanCode = strNowPlanCode
                    strPlanName = strNowPlanName
                    MyV2Money = 0
                    Pay = 0
                    KeepMoney = 0
                    TotalMoney = 0
                End If

                strOutlayYear = dtTmp.DefaultView(i)("acvOutlayYear")

                '小科目標題
                Row = DefDT.NewRow
                ino = ino + 1
                Row("DataNo") = Format(ino, "0000#")

                Row("AcmYear") = dtTmp.DefaultView(i)("AcmYear")
                Row("PayName") = dtTmp.DefaultView(i)("廠商")
                Row("AcmMemo") = dtTmp.DefaultView(i)("摘要")
                ' Concatenating with "" turns DBNull into an empty string, which Val reads as 0;
                ' numeric text becomes its number.
                Row("Visa2Money") = Val(dtTmp.DefaultView(i)("決標金額") & "")


                Row("ContractDate") = dtTmp.DefaultView(i)("acmProdCaseVDate")
                Row("ContractBDae") = dtTmp.DefaultView(i)("acmProdCaseEDate")
                Row("ContractEDate") = ""
                Row("acvPlanCode") = strNowPlanCode
                Row("PlanName") = strNowPlanName
                ' The current plan is stored so that the next iteration can detect a change.
                strPlanCode = Row("acvPlanCode")
                strPlanName = Row("PlanName")


                Row("AcpPayMoney") = Val(dtTmp.DefaultView(i)("實支金額") & "")
                Row("VisaMoney") = "0"
                Row("ReserveMoney") = Val(dtTmp.DefaultView(i)("保留金額") & "")

                ' The row total is paid plus VisaMoney plus reserved. VisaMoney is always "0"
                ' here, so paid 300 and reserved 200 give 500.
                Row("TotalMoney") = Val(Row("AcpPayMoney") & "") + Val(Row("VisaMoney") & "") + Val(Row("ReserveMoney") & "")
                Row("DataDate") = "中華民國 " & acmYear & " 年度"



                ' Each amount is added both to the current plan's running total and to the
                ' report-wide total below.
                MyV2Money = MyV2Money + Val(dtTmp.DefaultView(i)("決標金額") & "")
                Pay = Pay + Val(dtTmp.DefaultView(i)("實支金額") & "")
                KeepMoney = KeepMoney + Val(dtTmp.DefaultView(i)("保留金額") & "")
                TotalMoney = TotalMoney + Val(Row("AcpPayMoney") & "") + Val(Row("VisaMoney") & "") + Val(Row("ReserveMoney") & "")


                '全部
                SumV2Money = SumV2Money + Val(dtTmp.DefaultView(i)("決標金額") & "")
                SumPay = SumPay + Val(dtTmp.DefaultView(i)("實支金額") & "")
                SumKeepMoney = SumKeepMoney + Val(dtTmp.DefaultView(i)("保留金額") & "")

                SumTotalMoney = SumTotalMoney + Val(Row("AcpPayMoney") & "") + Val(Row("VisaMoney") & "") + Val(Row("ReserveMoney") & "")

                '-------------------------------------------------------


                DefDT.Rows.Add(Row)


                '************************************
                If i = dtTmp.DefaultView.Count - 1 Then    '加入最後
                    ' On the last row, the final plan's subtotal and the grand total are written
                    ' here, because no later plan change will trigger them.
                    Row = DefDT.NewRow
                    ino = ino + 1
                    Row("DataNo") = Format(ino, "0000#")
                    Row("AcmYear") = ""
                    Row("PayName") = ""
                    Row("AcmMemo") = "小計"
                    Row("Visa2Money") = MyV2Money
                    Row("ContractDate") = ""
                    Row("ContractBDae") = ""
                    Row("ContractEDate") = ""
                    Row("acvPlanCode") = strNowPlanCode
                    Row("PlanName") = strNowPlanName
                    Row("AcpPayMoney") = Pay
                    Row("VisaMoney") = "0"
                    Row("ReserveMoney") = KeepMoney
                    Row("TotalMoney") = TotalMoney
                    Row("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' This is the same budget lookup as the mid-report subtotal. SumBudget then
                    ' holds the budgets of every subtotaled plan for the 總計 row.
                    sglBudget = Val(ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, strOutlayYear, Nothing, Nothing, Nothing, Nothing, Nothing, strPlanCode, Nothing, Nothing, 0, 0, 0, 0) & "")
                    Row("MyField1") = "預算總數 " & sglBudget / 1000 & "千元"
                    SumBudget = SumBudget + sglBudget
                    DefDT.Rows.Add(Row)
                    '*********總計
                    Row = DefDT.NewRow
                    ino = ino + 1
                    Row("DataNo") = Format(ino, "0000#")
                    Row("AcmYear") = ""
                    Row("PayName") = ""
                    Row("AcmMemo") = "總計"
                    Row("Visa2Money") = SumV2Money
                    Row("ContractDate") = ""
                    Row("ContractBDae") = ""
                    Row("ContractEDate") = ""
                    Row("acvPlanCode") = ""
                    Row("PlanName") = ""
                    Row("AcpPayMoney") = SumPay
                    Row("VisaMoney") = "0"
                    Row("ReserveMoney") = SumKeepMoney
                    Row("TotalMoney") = SumTotalMoney
                    Row("DataDate") = "中華民國 " & acmYear & " 年度"
                    ' The grand total shows the summed budget in thousands; for example, plan
                    ' budgets of 1000000 and 500000 give "預算總數 1500千元".
                    Row("MyField1") = "預算總數 " & SumBudget / 1000 & "千元"
                    DefDT.Rows.Add(Row)

                    '*************
                    strPlanCode = ""        'Make not trigger second sub-subtotal row
                    MyV2Money = 0 : Pay = 0 : TotalMoney = 0
                End If
            Next i
        Else
            ' With no data rows, the report still returns one all-zero 小計 row carrying the year
            ' text, so the normal path never returns an empty table.
            Row = DefDT.NewRow
            Row("AcmYear") = ""
            Row("PayName") = ""
            Row("AcmMemo") = "小計"
            Row("Visa2Money") = 0
            Row("ContractDate") = ""
            Row("ContractBDae") = ""
            Row("ContractEDate") = ""
            Row("acvPlanCode") = ""
            Row("PlanName") = ""
            Row("AcpPayMoney") = 0
            Row("VisaMoney") = "0"
            Row("ReserveMoney") = "0"
            Row("TotalMoney") = 0
            Row("DataDate") = "中華民國 " & acmYear & " 年度"
            DefDT.Rows.Add(Row)
        End If
        ' The formatted table replaces the query result as the return value.
        dtTmp = DefDT
        dtTmp.Dispose()
        CloseConn(dbcn)
        Return dtTmp
    End Function

#End Region

#Region "NewFun_LoadData"
    Public Shared Function ShowRpt07(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
                   Optional ByVal parOulCode As String = Nothing, Optional ByVal parOulYear As Integer = 0) As DataTable
        ' The report has eleven text columns. Each SaveData and InsertSubTotal call receives this
        ' table and returns a table that replaces DefDT.
        Dim DefDT As New DataTable
        With DefDT
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")
            .Columns.Add("OulName")
            .Columns.Add("Memo")
            .Columns.Add("PlanName")
            .Columns.Add("Pay")
            .Columns.Add("KeepMoney")
            .Columns.Add("TotalMoney")
            .Columns.Add("ReturnMoney")
            .Columns.Add("MarkDate")
            .Columns.Add("ReturnDate")
        End With

        ' The shared totals are zeroed first so that figures from an earlier call do not carry
        ' into this report's 總計 row.
        dblMyTotalPay = 0
        dblMyTotalKeep = 0
        dblMyTotalAll = 0
        dblMyTotalReturn = 0
        ' The outlay-code filter is fixed at "04" for this load, and the same dtTmp feeds every
        ' SaveData call below.
        Dim dtTmp As DataTable = LoadDataSetRpt07(parAcmYear, parBDate, parEDate, "04", parOulYear)

        ' Each SaveData call passes an outlay code or comma-separated list, the line's DataNo key,
        ' its label, and a flag that is True only for top-level sections. Sections run from 五 down
        ' to 一. Within a group, the numbered items come before the InsertSubTotal call with the
        ' group's key; for example, items 0401 to 0408 come before subtotal 04.
        DefDT = SaveData(dtTmp, "0461", DefDT, "05", "五.對特種基金補助", True)

        DefDT = SaveData(dtTmp, "047502", DefDT, "0408", "　8.慰問金", False)
        DefDT = SaveData(dtTmp, "047101", DefDT, "0407", "　7.損失及賠償", False)
        DefDT = SaveData(dtTmp, "045402", DefDT, "0406", "　6.差額補貼", False)
        DefDT = SaveData(dtTmp, "0280", DefDT, "0405", "　5.給養費", False)
        DefDT = SaveData(dtTmp, "044502,044503", DefDT, "0404", "　4.濟助及補償費", False)
        DefDT = SaveData(dtTmp, "045101", DefDT, "0403", "　3.就養費", False)
        DefDT = SaveData(dtTmp, "047501", DefDT, "0402", "　2.獎勵金", False)
        DefDT = SaveData(dtTmp, "044101", DefDT, "0401", "　1.對學生之獎助", False)
        DefDT = InsertSubTotal("04", DefDT, "04", "四.獎助", True)

        DefDT = SaveData(dtTmp, "0436", DefDT, "03", "三.捐助外國政府", True)

        ' Items with code "-1" still get a SaveData call with their own key and label. Subtotal
        ' 0201 is built before 02, so one subtotal sits inside another.
        DefDT = SaveData(dtTmp, "-1", DefDT, "0203", "　3.對個人之捐助", False)
        DefDT = SaveData(dtTmp, "-1", DefDT, "0202", "　2.其他團體", False)
        DefDT = SaveData(dtTmp, "043702", DefDT, "020102", "　　(2)計畫捐助", False)
        DefDT = SaveData(dtTmp, "-1", DefDT, "020101", "　　(1)基金捐助", False)
        DefDT = InsertSubTotal("0201", DefDT, "0201", "　1.財團法人", False)
        DefDT = InsertSubTotal("02", DefDT, "02", "二.捐助團體及個人", True)

        ' The local-government items are subtotaled as 0102 before central item 0101 is added, and
        ' 01 then closes the first section.
        DefDT = SaveData(dtTmp, "0429", DefDT, "010204", "　　(4)金門及連江縣政府", False)
        DefDT = SaveData(dtTmp, "0410", DefDT, "010203", "　　(3)台灣省各縣市政府", False)
        DefDT = SaveData(dtTmp, "0402", DefDT, "010202", "　　(2)高雄市政府", False)
        DefDT = SaveData(dtTmp, "0401", DefDT, "010201", "　　(1)台北市政府", False)
        DefDT = InsertSubTotal("0102", DefDT, "0102", "　2.地方政府", False)
        DefDT = SaveData(dtTmp, "0430", DefDT, "0101", "　1.中央政府機關學校間", False)
        DefDT = InsertSubTotal("01", DefDT, "01", "一.補助其他政府機關", True)

        ' The 總計 row uses key "09". It copies DataDate from the table's first row when one exists;
        ' otherwise it builds the year text from GetWorkCYear.
        Dim Row As DataRow = DefDT.NewRow
        Row("DataNo") = "09"
        If DefDT.Rows.Count > 0 Then
            Row("DataDate") = DefDT.Rows(0)("DataDate")
        Else
            Row("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
        End If
        Row("OulName") = "總計"
        Row("Pay") = dblMyTotalPay
        Row("KeepMoney") = dblMyTotalKeep
        Row("TotalMoney") = dblMyTotalAll
        Row("ReturnMoney") = dblMyTotalReturn
        DefDT.Rows.Add(Row)
        Return DefDT
    End Function

    Public Shared Function LoadDataSetRpt07(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parSDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parOulYear As Integer = 0) As DataTable
        Dim myComm As New SqlCommand
        ' The command text comes from GetDataSql with the same filters, and the connection is
        ' handed to GetDbTable through the command without being opened or closed in this method.
        Dim myConn As SqlConnection = NewConn(Nothing, Nothing)

        With myComm
            .CommandType = Data.CommandType.Text
            .Connection = myConn
            .CommandText = GetDataSql(parAcmYear, parSDate, parEDate, parOulCode, parOulYear, myConn)
            With .Parameters
                If parSDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", Data.SqlDbType.DateTime))
                    .Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(parSDate, 1)
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", Data.SqlDbType.DateTime))
                    .Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                End If
                ' A parOulYear of 0 or less, or an empty or Nothing parOulCode, leaves the
                ' matching parameter unbound, in line with the conditional filters.
                If parOulYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", Data.SqlDbType.SmallInt))
                    .Item("@parOulYear").Value = parOulYear
                End If
                If parOulCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", Data.SqlDbType.VarChar))
                    .Item("@parOulCode").Value = parOulCode
                End If
            End With
        End With
        Return ToolsFun.MsDbFun.GetDbTable(myComm)

    End Function


#End Region
End Class
