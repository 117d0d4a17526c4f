' Builds the flat DataTable that a report prints from two ReportFun queries per period. In monthly
' mode the entered range is cut into one window per month; otherwise one window covers the whole
' range. Each window fetches group rows with GetPayGroupDT and detail rows with GetPayBookDT. For
' each group row, a walk over its key columns sets page-level strMy* names and codes and builds a
' RowFilter. The filtered detail rows are then written as stacked two-line cells, followed by a
' period subtotal and a cumulative row from further GetPayGroupDT calls. The strMy* values must be
' set for a group before its rows are written, because detail and summary rows both read them.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports ComponentArt.Web.UI
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.LogFun
Imports ExcelHelper
Imports VBReg_Fun
Imports System.Drawing
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports DB.Base.BIZ

Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page

#Region "顯示報表 Sub ShowRpt01"
    '顯示報表
    Private Function ShowRpt01() As DataTable
        Dim tmpDT As DataTable, mydt As DataTable, mydt1 As DataTable, mydt2 As DataTable
        Dim i As Integer, j As Integer, k As Integer, k1 As Integer
        Dim C1 As String, c1Value As String
        Dim myrow As DataRow
        Dim tmpEndKey As String, tmpEndNum As Double
        Dim tmpAllID As String, tmpCale As String, tmpCaleSQL As String
        Dim tmpGroupNo As Integer = 0, tmpMaxRecord As Integer = Val(TBMaxRec.Text)
        Dim mydt10 As DataTable, mydt11 As DataTable, newdr As DataView
        Dim myLeftNum As Integer = 0, myValue As Double = 0
        ' newdt is the table handed back to the report. Columns.Add with only a name makes String
        ' columns, so every amount below is stored as text. Several cells hold two values joined
        ' by vbLf so one report cell can show them stacked.
        Dim newdt As New DataTable
        Dim cTxt As String
        Dim myEndVal As Double
        Dim cMon As Integer, bMon As Integer 'BDate為起始月 EDate為結束月

        newdt.Columns.Add("AllID")
        newdt.Columns.Add("DataDate")
        newdt.Columns.Add("acvOutlayYear")
        newdt.Columns.Add("acvBgtSourceCode")
        newdt.Columns.Add("acvAccKind")
        newdt.Columns.Add("acmBgtUnitNo")
        newdt.Columns.Add("acvBizCode")
        newdt.Columns.Add("plnPlanCode")
        newdt.Columns.Add("oulOutlayCode")

        ' DataGroupNo is a zero-padded group counter and DataNo is the row's position inside the
        ' group. The two summary rows take the numbers after the last detail index, so they follow
        ' the detail rows.
        newdt.Columns.Add("DataGroupNo")
        newdt.Columns.Add("DataNo")

        ' These six budget figures come from the group row, not the detail row, so every row
        ' emitted for one group repeats the same values.
        newdt.Columns.Add("全年預算數")
        newdt.Columns.Add("增減調整數")
        newdt.Columns.Add("全年可用數")
        newdt.Columns.Add("全年簽證數")
        newdt.Columns.Add("保留標餘款")
        newdt.Columns.Add("剩餘可用數")

        ' In detail rows these columns hold names and ledger values. In the subtotal and
        ' cumulative rows several of them, such as 動支編號 and 暫付日期, are reused for totals.
        newdt.Columns.Add("預算來源")
        newdt.Columns.Add("承辦業務")
        newdt.Columns.Add("支出性質")
        newdt.Columns.Add("計畫名稱")
        newdt.Columns.Add("用途別科目")
        newdt.Columns.Add("預算單位")
        newdt.Columns.Add("執行單位")
        newdt.Columns.Add("acmMonth")
        newdt.Columns.Add("acmDay")
        newdt.Columns.Add("摘要")
        newdt.Columns.Add("動支編號")
        newdt.Columns.Add("簽證金額")
        newdt.Columns.Add("決標日期") '這裏的決標日期為標餘款
        newdt.Columns.Add("決標金額")
        newdt.Columns.Add("動支金額")
        newdt.Columns.Add("暫付日期")
        newdt.Columns.Add("暫付金額")
        newdt.Columns.Add("實支日期")
        newdt.Columns.Add("實支金額")
        newdt.Columns.Add("動支餘額")
        newdt.Columns.Add("計畫名稱1")
        newdt.Columns.Add("計畫名稱2")
        newdt.Columns.Add("計畫名稱3")

        Dim myrow1 As DataRow
        Dim mTmpMonth As Integer

        ' Monthly mode walks every month from the start date's month to the end date's month.
        ' Otherwise the loop runs once, for the end date's month, with the whole entered range. If
        ' the start month is later than the end month, the loop body never runs and a table with
        ' columns but no rows is returned.
        If CBMonthly.Checked = True Then
            bMon = Month(CDate(TBBDate.Text))
            cMon = Month(CDate(TBEDate.Text))
        Else
            bMon = Month(CDate(TBEDate.Text))
            cMon = Month(CDate(TBEDate.Text))
        End If
        Dim tmpCDate As String, tmpEDate As String, mi As Integer
        ' MyConn is opened before the Try and closed in its Finally. It is not passed to any call
        ' in this function.
        Dim MyConn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)

        MyConn.Open()
        Try
        For mTmpMonth = bMon To cMon
            If CBMonthly.Checked = True Then
                ' Only the first month keeps the typed start date and only the last keeps the
                ' typed end date. For TBBDate 105/3/15 and TBEDate 105/5/10 the windows are
                ' 105/3/15 to 105/3/31, 105/4/1 to 105/4/30, and 105/5/1 to 105/5/10.
                If mTmpMonth = bMon Then
                    If TBBDate.Text <> "" Then
                        tmpCDate = TBBDate.Text
                    Else
                        tmpCDate = Nothing
                    End If
                Else
                    ' A later month starts on day 1 and takes its year from the first /-separated
                    ' part of TBBDate.
                    tmpCDate = TBBDate.Text.Split("/")(0) & "/" & mTmpMonth & "/1"
                End If
                If mTmpMonth = cMon Then
                    tmpEDate = TBEDate.Text
                Else
                    ' A month before the last ends on its last day, from Date.DaysInMonth with the
                    ' year part of TBEDate. For example, month 4 gives 30.
                    tmpEDate = TBEDate.Text.Split("/")(0) & "/" & mTmpMonth & "/" & Date.DaysInMonth(TBEDate.Text.Split("/")(0), mTmpMonth)

                End If

            Else
                ' Outside monthly mode both window ends are the typed dates unchanged.
                tmpCDate = TBBDate.Text
                tmpEDate = TBEDate.Text
            End If

            ' Fetches the group rows for this window from the grouping field text with 群 appended
            ' and the end date only. Each row k becomes one group whose 預算金額, 會簽數 and 標餘款 feed the
            ' budget columns.
            mydt = ReportFun.GetPayGroupDT(TBGroupFiled.Value & "群", tmpEDate, Nothing, atoi(intDefYear), Nothing, atoi(tmpYear), DDLBgtSource.SelectedValue,
                                           DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, tmpOulCode,
                                           Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text),
                                           CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, strPlanLevel, strOulLevel,
                                           1, Nothing, Nothing, -1, -1, Nothing, True, True, True, True, True, IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, CInt(Val(TBMaxRec.Text)), False,
                                           IIf(CBAccNo.Checked, "1", "0"), "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

            ' Fetches the detail ledger rows between tmpCDate and tmpEDate once per window. Each
            ' group below narrows this same table with a RowFilter instead of querying again. The
            ' business, plan and outlay filters here come from the drop-downs, while the group
            ' query uses tmpBizCode, tmpPlanCode and tmpOulCode.
            mydt10 = ReportFun.GetPayBookDT(Nothing,
                              tmpEDate, tmpCDate, atoi(intDefYear), Nothing, atoi(tmpYear), DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue,
                              DDLBiz.SelectedValue, DDLPlan.SelectedValue, DDLOul.SelectedValue, Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                            Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked,
                            ", * ", Nothing, Nothing, -1, -1, Nothing, IIf(CBAccNo.Checked, "1", "0"), -1, Nothing, Nothing, False, Nothing)

            For k = 0 To mydt.Rows.Count - 1
                tmpCaleSQL = ""
                ' Walks mydt's columns, so only the key columns the group query actually returned
                ' shape the filter. For a present key, an empty value adds no clause and sets the
                ' name to 全部, while a value adds a clause and looks up its name. strMy* fields for
                ' keys absent from mydt are not touched and keep earlier values.
                For k1 = 0 To mydt.Columns.Count - 1
                    Select Case mydt.Columns(k1).ColumnName
                        Case "acvOutlayYear"
                            If mydt.Rows(k)("acvOutlayYear") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                tmpCaleSQL = tmpCaleSQL & " acvOutlayYear = " & mydt.Rows(k)("acvOutlayYear")
                                strMyOulYear = mydt.Rows(k)("acvOutlayYear")
                            Else
                                strMyOulYear = 0
                            End If
                        Case "acvBgtSourceCode"
                            If mydt.Rows(k)("acvBgtSourceCode") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                tmpCaleSQL = tmpCaleSQL & " acvBgtSourceCode = " & mydt.Rows(k)("acvBgtSourceCode")
                                strMyBgtSourceName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetBgtSourceSql(" Select orgName ", Nothing, mydt.Rows(k)("acvBgtSourceCode"), Nothing, 1, Nothing, Nothing, Nothing, 1))
                                strMyBgtSource = mydt.Rows(k)("acvBgtSourceCode")
                            Else
                                strMyBgtSourceName = "全部" : strMyBgtSource = ""
                            End If

                        Case "acvAccKind" '支出性質
                            If mydt.Rows(k)("acvAccKind") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                tmpCaleSQL = tmpCaleSQL & " acvAccKind = " & mydt.Rows(k)("acvAccKind")
                                strMyAccKindName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetAccKindSql(" Select accKindName ", mydt.Rows(k)("acvAccKind"), Nothing, Nothing, Nothing, 1))
                                strMyAccKind = mydt.Rows(k)("acvAccKind")
                            Else
                                strMyAccKindName = "全部" : strMyAccKind = ""
                            End If
                        Case "acmWorkUnitNo"
                            If mydt.Rows(k)("acmWorkUnitNo") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                tmpCaleSQL = tmpCaleSQL & " acmWorkUnitNo = " & mydt.Rows(k)("acmWorkUnitNo")
                                strMyWorkDepName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", mydt.Rows(k)("acmWorkUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                strMyWorkUnitNo = mydt.Rows(k)("acmWorkUnitNo")
                            Else
                                strMyWorkDepName = "全部" : strMyWorkUnitNo = ""

                            End If
                        Case "acmBgtUnitNo"
                            If mydt.Rows(k)("acmBgtUnitNo") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                ' The unit clause compares IsNull(acmBgtUnitNo, acmWorkUnitNo), so
                                ' a detail row without a budget unit matches through its work
                                ' unit.
                                tmpCaleSQL = tmpCaleSQL & " IsNull(acmBgtUnitNo, acmWorkUnitNo) = " & mydt.Rows(k)("acmBgtUnitNo")
                                If mydt.Rows(k)("acmBgtUnitNo") & "" = "" Then
                                    strMyBgtDepName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", mydt.Rows(k)("acmWorkUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                Else
                                    strMyBgtDepName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", mydt.Rows(k)("acmBgtUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                End If
                                strMyBgtUnitNo = mydt.Rows(k)("acmBgtUnitNo")
                            Else
                                strMyBgtDepName = "全部" : strMyBgtUnitNo = ""
                            End If
                        Case "acvBizCode"
                            If mydt.Rows(k)("acvBizCode") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                tmpCaleSQL = tmpCaleSQL & " acvBizCode = " & mydt.Rows(k)("acvBizCode")
                                strMyBizName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetBizNameSql(" Select BizName ", mydt.Rows(k)("acvOutlayYear"), mydt.Rows(k)("acvBizCode"), Nothing, Nothing, Nothing, Nothing, 1))
                                strMyBizCode = mydt.Rows(k)("acvBizCode")
                                ' strMyYear is set only by the business, plan and outlay keys. It
                                ' is the year the summary queries receive through atoi.
                                strMyYear = mydt.Rows(k)("acvOutlayYear")
                            Else
                                strMyBizName = "全部" : strMyBizCode = ""
                            End If
                        Case "plnPlanCode" '計畫代號
                            If mydt.Rows(k)("plnPlanCode") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                ' Plan codes match by prefix, so a group on plan A1 also takes
                                ' detail rows for plans whose codes start with A1.
                                tmpCaleSQL = tmpCaleSQL & " acvPlanCode Like '" & mydt.Rows(k)("plnPlanCode") & "%" & "'"
                                ' Fetches the plan itself and every plan whose code is a prefix of
                                ' the group's code. Single quotes in the code are doubled for the
                                ' SQL literal.
                                tmpdt = BasicDataDT.GetPlanDT("", mydt.Rows(k)("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(mydt.Rows(k)("plnPlanCode") & "", "'", "''") & "' Like A.plnPlanCode + '%' ", Nothing, Nothing, "codPlanCode")
                                strMyPlanName = "" : strMyPlanName1 = "" : strMyPlanName2 = "" : strMyPlanName3 = ""
                                ' When the group's year is before intDefYear, that year is put in
                                ' parentheses before the first name. For example, year 104 with
                                ' intDefYear 105 gives (104) followed by the name.
                                If mydt.Rows(k)("acvOutlayYear") < intDefYear Then strMyPlanName = strMyPlanName & "(" & mydt.Rows(k)("acvOutlayYear") & ")"
                                ' The first four rows fill 計畫名稱 through 計畫名稱3 in the order
                                ' GetPlanDT returns them, and any further rows are ignored. All
                                ' four are cleared beforehand, so a shorter chain leaves no names
                                ' from the previous group.
                                For mi = 0 To tmpdt.Rows.Count - 1
                                    Select Case mi
                                        Case 0
                                            strMyPlanName = strMyPlanName & tmpdt.Rows(mi)("plnPlanName")
                                        Case 1
                                            strMyPlanName1 = tmpdt.Rows(mi)("plnPlanName")
                                        Case 2
                                            strMyPlanName2 = tmpdt.Rows(mi)("plnPlanName")
                                        Case 3
                                            strMyPlanName3 = tmpdt.Rows(mi)("plnPlanName")
                                    End Select

                                Next
                                strMyYear = mydt.Rows(k)("acvOutlayYear")
                                strMyPlanCode = mydt.Rows(k)("plnPlanCode")
                            Else
                                strMyPlanName = "全部" : strMyPlanCode = ""
                            End If
                        Case "oulOutlayCode" '用途別科目代號

                            If mydt.Rows(k)("oulOutlayCode") & "" <> "" Then
                                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                                ' Outlay codes match by prefix in the same way as plan codes.
                                tmpCaleSQL = tmpCaleSQL & " acvOutlayCode Like '" & mydt.Rows(k)("oulOutlayCode") & "%" & "'"
                                strMyOulName = ToolsFun.MsDbFun.GetDbVal(BasicData.GetOutlaySql(" select oulOutlayName ", mydt.Rows(k)("acvOutlayYear"),
                                                            mydt.Rows(k)("oulOutlayCode"), Nothing, 1, Nothing, Nothing, " 1", "codOutlayCode"), Nothing, Nothing, Nothing, -1)
                                strMyOulCode = mydt.Rows(k)("oulOutlayCode")
                                strMyYear = mydt.Rows(k)("acvOutlayYear")
                            Else
                                strMyOulName = "全部" : strMyOulCode = ""
                            End If
                    End Select

                Next

                ' Every filter ends with a month cap from the window's end. For example, a group
                ' with year 105, source 2 and plan A1 in a window ending in month 5 gives
                ' acvOutlayYear = 105 And acvBgtSourceCode = 2 And acvPlanCode Like 'A1%' And
                ' acmMonth <= 5.
                If tmpCaleSQL <> "" Then tmpCaleSQL = tmpCaleSQL & " And "
                tmpCaleSQL = tmpCaleSQL & "  acmMonth <= " & Month(CDate(tmpEDate))

                ' The filter goes on mydt10's DefaultView, and newdr is that same view, so
                ' newdr(i) walks only this group's rows. The item and run checks below compare
                ' each row only with the one before it, so rows of one item must come out of
                ' GetPayBookDT next to each other; no Sort is set here.
                mydt10.DefaultView.RowFilter = tmpCaleSQL
                ' Per-group reset. tmpEndKey and myrow1 are not reset here, so they carry over
                ' from the previous group and month.
                myValue = 0 : tmpAllID = "" : myLeftNum = -1 : c1Value = ""
                newdr = mydt10.DefaultView
                ' A group with detail rows emits them followed by a period subtotal and a
                ' cumulative row. A group with none still gets those two summary rows in the Else
                ' branch.
                If mydt10.DefaultView.Count > 0 Then
                    ' tmpGroupNo is never reset between months, so each window continues the
                    ' numbering. For example, three groups in March are 001 to 003 and April's
                    ' first group is 004.
                    tmpGroupNo = tmpGroupNo + 1
                    For i = 0 To mydt10.DefaultView.Count - 1
                        myrow = newdt.NewRow
                        ' Only the key columns present in mydt are copied onto the row. newdt has
                        ' no acmWorkUnitNo column, so that key is never copied.
                        For j = 0 To mydt.Columns.Count - 1
                            Select Case mydt.Columns(j).ColumnName
                                Case "acvOutlayYear"
                                    myrow("acvOutlayYear") = mydt.Rows(k)("acvOutlayYear")
                                Case "acvBgtSourceCode"
                                    myrow("acvBgtSourceCode") = mydt.Rows(k)("acvBgtSourceCode")
                                Case "acvAccKind"  '支出性質
                                    myrow("acvAccKind") = mydt.Rows(k)("acvAccKind")
                                Case "acmBgtUnitNo"
                                    myrow("acmBgtUnitNo") = mydt.Rows(k)("acmBgtUnitNo")
                                Case "acvBizCode"
                                    myrow("acvBizCode") = mydt.Rows(k)("acvBizCode")
                                Case "plnPlanCode"  '計畫代號
                                    myrow("plnPlanCode") = mydt.Rows(k)("plnPlanCode")
                                Case "oulOutlayCode"  '用途別科目代號
                                    myrow("oulOutlayCode") = mydt.Rows(k)("oulOutlayCode")
                            End Select
                        Next

                        ' Unlike the comparison keys built below, AllID joins the raw key parts
                        ' with colons, leaves out acmYear and does not pass the parts through Val.
                        cTxt = newdr(i)("acmNo") & ":" & newdr(i)("acvNo") & ":" & newdr(i)("acmNo1") & ":" & newdr(i)("acvNo1") & ":" & newdr(i)("acmNo2")

                        myrow("AllID") = cTxt

                        ' The 00# format pads to three digits, so 7 becomes 007 and text order
                        ' matches group order up to 999.
                        myrow("DataGroupNo") = Format(tmpGroupNo, "00#")
                        myrow("DataNo") = i
                        ' The period text splits both date strings on / and reads three parts from
                        ' each. A date with fewer parts raises an exception here.
                        myrow("DataDate") = "中華民國" & tmpCDate.Split("/")(0) & "年" & tmpCDate.Split("/")(1) & "月" & tmpCDate.Split("/")(2) & "日" & "  至 " & tmpEDate.Split("/")(0) & "年" & tmpEDate.Split("/")(1) & "月" & tmpEDate.Split("/")(2) & "日"
                        ' 預算金額 holds ;-separated amounts: part 0 is the year budget and parts 1
                        ' and 2 together are the adjustment. For 1000;200;-50 this gives 全年預算數
                        ' 1000, 增減調整數 150 and 全年可用數 1150. Fewer than three parts raises an
                        ' exception.
                        myrow("增減調整數") = Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                        myrow("全年預算數") = Val(mydt.Rows(k)("預算金額").split(";")(0))
                        myrow("全年簽證數") = mydt.Rows(k)("會簽數")
                        myrow("全年可用數") = Val(myrow("全年預算數") & "") + Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                        myrow("保留標餘款") = mydt.Rows(k)("標餘款")
                        ' Subtracts 會簽數 and 標餘款 from the available total, so 1150 − 800 − 100
                        ' gives 250. The operands are string cells and are converted to numbers at
                        ' run time.
                        myrow("剩餘可用數") = myrow("全年可用數") - myrow("全年簽證數") - myrow("保留標餘款")

                        ' These names are the strMy* values the column walk set for group row k.
                        myrow("預算來源") = strMyBgtSourceName
                        myrow("承辦業務") = strMyBizName
                        myrow("支出性質") = strMyAccKindName
                        myrow("計畫名稱") = strMyPlanName
                        myrow("計畫名稱1") = strMyPlanName1
                        myrow("計畫名稱2") = strMyPlanName2
                        myrow("計畫名稱3") = strMyPlanName3
                        myrow("用途別科目") = strMyOulName
                        myrow("預算單位") = strMyBgtDepName
                        myrow("執行單位") = strMyWorkDepName
                        myrow("acmMonth") = newdr(i)("acmMonth")
                        myrow("acmDay") = newdr(i)("acmDay")
                        ' The memo joins 結轉, the handling person in parentheses, and GetMasterMemo
                        ' text for this row's numbers. Blank numeric parts reach GetMasterMemo as
                        ' 0 through Val.
                        myrow("摘要") = newdr(i)("結轉") & "(" & newdr(i)("承辦人") & ")" & ReportsClass.GetMasterMemo(newdr(i)("acmYear"), newdr(i)("acmNoPrv"), Val(newdr(i)("acmNo1") & ""), Val(newdr(i)("acmNo2") & ""), Val(newdr(i)("acpPayYear") & ""), Val(newdr(i)("acpPayNo") & ""), Val(newdr(i)("acpPayNo1") & ""), Nothing)
                        myrow("動支編號") = newdr(i)("動支編號")
                        '行政性質的摘要
                        myrow("決標日期") = BaseBiz.WDateToCDate(newdr(i)("決標日期") & "") '決標日期 這一欄顯示標準餘額
                        '**********行政性質 所以把標準餘額放於決標日期中
                        tmpCale = ""
                        ' The advance date is shown only when the stored value is non-empty and
                        ' IsDate accepts it. The line break and full-width space are always
                        ' appended, so the cell always has a second line.
                        If newdr(i)("暫付日期") & "" <> "" Then
                            If IsDate(newdr(i)("暫付日期")) = True Then
                                tmpCale = BaseBiz.WDateToCDate(newdr(i)("暫付日期") & "")
                            Else
                                tmpCale = ""
                            End If
                        Else
                            tmpCale = ""
                        End If
                        myrow("暫付日期") = tmpCale & vbLf & "　"
                        '先把所有數值取到C1的變數中
                        C1 = Format(Val(newdr(i)("繳回款") & ""), "#,##0;(#,##0);""")
                        '接著判斷時間是否有值有則呈現反之則不呈現
                        myrow("實支日期") = BaseBiz.WDateToCDate(newdr(i)("實支日期") & "") & vbLf & C1
                        '統一把所有數值取出給C1
                        C1 = newdr(i)("繳回號") & ""
                        '接著判斷時間是否有值有則呈現反之則不呈現
                        myrow("實支金額") = Format(Val(newdr(i)("實支金額") & ""), "#,##0;(#,##0);""") & vbLf & C1

                        '開始計算簽證金額 and 動支金額 and 決標金額 
                        If c1Value = Val(newdr(i)("acmYear") & "") & ":" & Val(newdr(i)("acmNo") & "") & ":" & Val(newdr(i)("acvNo") & "") & ":" & Val(newdr(i)("acmNo1") & "") & ":" & Val(newdr(i)("acvNo1") & "") Then
                            ' This branch runs when the row's acmYear:acmNo:acvNo:acmNo1:acvNo1
                            ' key equals c1Value, meaning the row continues the item started by an
                            ' earlier row. c1Value is reset to empty per group and a built key
                            ' always contains colons, so a group's first row always takes the Else
                            ' branch.
                            If myLeftNum < 0 Then
                                ' At an item's first repeat, myLeftNum records the last index in
                                ' newdt. Deletion stops at that index if a carried-over row of the
                                ' item later nets to zero.
                                myLeftNum = newdt.Rows.Count - 1
                            End If

                            ' Repeat rows leave 簽證金額 empty so the item's amount appears once. The
                            ' 暫付金額 set here is overwritten after the If.
                            myrow("簽證金額") = DBNull.Value
                            myrow("暫付金額") = ""
                            '簽證金額為0
                            If tmpEndKey = Val(newdr(i)("acmNo2") & "") & ":" & Val(newdr(i)("acvNo2") & "") Then
                                '動支金額為0
                                myrow("動支金額") = DBNull.Value : myrow("決標金額") = ""
                            Else
                                ' Runs when acmNo2:acvNo2 differs from tmpEndKey, meaning a new
                                ' disbursement within the same item. When the keys match, 動支金額
                                ' stays empty and myEndVal is not recomputed, so the balance below
                                ' continues from the earlier row.
                                myrow("動支金額") = Format(Val(newdr(i)("動支金額") & ""), "#,##0;(#,##0);""") & vbLf
                                ' GetSumAdjustMoney gets the full key down to acmNo2/acvNo2 plus
                                ' True. It is dated by TBEDate rather than the window end.
                                C1 = ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing,
                                                                     newdr(i)("acmYear"), newdr(i)("acmNo"), newdr(i)("acvNo"),
                                                                     Val(newdr(i)("acmNo1") & ""), Val(newdr(i)("acvNo1") & ""),
                                                                     Val(newdr(i)("acmNo2") & ""), Val(newdr(i)("acvNo2") & ""),
                                                                     0, 0, 0, 0, 0, True, Nothing, Nothing)

                                ' Commas are stripped before Val because Val stops at the first
                                ' comma. 動支金額 5000 with an adjustment of 1,200 gives myEndVal
                                ' 3800.
                                myEndVal = Val(Replace(C1, ",", "")) : myEndVal = Val(newdr(i)("動支金額") & "") - myEndVal

                                ' The award amount, net of the same adjustment and with the vendor
                                ' on a second line, is written only when acmNo2 is above 0.
                                ' Otherwise 決標金額 stays unset.
                                If Val(newdr(i)("acmNo2") & "") > 0 Then myrow("決標金額") = Format(Val(newdr(i)("決標金額") & "") - Val(C1 & ""), "#,##0;(#,##0);""") & vbLf & newdr(i)("廠商")
                                tmpEndKey = Val(newdr(i)("acmNo2") & "") & ":" & Val(newdr(i)("acvNo2") & "")
                            End If
                        Else
                            ' A new item clears myLeftNum, so a zero balance on this item is
                            ' handled by the first-row rule below instead of by deleting earlier
                            ' rows.
                            myLeftNum = -1
                            '此處為當C1<>C1Value 把以下訊息轉入
                            tmpEndKey = Val(newdr(i)("acmNo2") & "") & ":" & Val(newdr(i)("acvNo2") & "")
                            ' Zeros in the acmNo2/acvNo2 slots and False give an item-wide
                            ' adjustment total, printed under 簽證金額 on the second line.
                            C1 = Format(ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, newdr(i)("acmYear"), newdr(i)("acmNo"), newdr(i)("acvNo"), Val(newdr(i)("acmNo1") & ""), Val(newdr(i)("acvNo1") & ""), 0, 0, 0, 0, 0, 0, 0, False, Nothing, Nothing), "#,##0;(#,##0);""")

                            myrow("簽證金額") = Trim(Format(Val(newdr(i)("簽證金額") & ""), "#,##0;(#,##0);""")) & vbLf & C1

                            C1 = Format(ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, newdr(i)("acmYear"), newdr(i)("acmNo"), newdr(i)("acvNo"), Val(newdr(i)("acmNo1") & ""), Val(newdr(i)("acvNo1") & ""),
                                                             Val(newdr(i)("acmNo2") & ""), Val(newdr(i)("acvNo2") & ""),
                                                             0, 0, 0, 0, 0, True, Nothing, Nothing), "#,##0;(#,##0);""")

                            myrow("動支金額") = Format(Val(newdr(i)("動支金額") & ""), "#,##0;(#,##0);""") & vbLf

                            C1 = ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, newdr(i)("acmYear"), newdr(i)("acmNo"), newdr(i)("acvNo"), Val(newdr(i)("acmNo1") & ""), Val(newdr(i)("acvNo1") & ""),
                                                             Val(newdr(i)("acmNo2") & ""), Val(newdr(i)("acvNo2") & ""),
                                                             0, 0, 0, 0, 0, True, Nothing, Nothing)

                            ' myEndVal is this disbursement's 動支金額 minus its adjustment total, and
                            ' it is the base for 動支餘額 further down.
                            myEndVal = Val(Replace(C1, ",", ""))
                            tmpEndNum = Val(newdr(i)("動支金額") & "")
                            myEndVal = tmpEndNum - myEndVal

                            ' Same award rule as in the repeat branch: written only when acmNo2 is
                            ' above 0.
                            If Val(newdr(i)("acmNo2") & "") > 0 Then myrow("決標金額") = Format(Val(newdr(i)("決標金額") & "") - Val(C1 & ""), "#,##0;(#,##0);""") & vbLf & newdr(i)("廠商")
                            '判斷的關鍵是在於 標餘款
                            C1 = Format(Val(newdr(i)("標餘款") & ""), "#,##0;(#,##0);""")
                            '動支金額 = 簽證金額 取動支 and 決標 = 簽證金額 標餘款 
                            myrow("決標日期") = myrow("決標日期") & vbLf & C1
                            ' c1Value is set only here, after an item's first row is built, so the
                            ' next row with the same key takes the repeat branch.
                            c1Value = Val(newdr(i)("acmYear") & "") & ":" & Val(newdr(i)("acmNo") & "") & ":" & Val(newdr(i)("acvNo") & "") & ":" & Val(newdr(i)("acmNo1") & "") & ":" & Val(newdr(i)("acvNo1") & "")
                        End If
                        ' 轉正數 is negated before formatting, so 300 appears as (300) on the second
                        ' line under the advance amount.
                        C1 = Format(Val(newdr(i)("轉正數") & "") * -1, "#,##0;(#,##0);""")
                        myrow("暫付金額") = Format(Val(newdr(i)("暫付金額") & ""), "#,##0;(#,##0);""")
                        myrow("暫付金額") &= vbLf & C1
                        ' tmpAllID is the seven-part key that includes acmNo2:acvNo2. A row
                        ' continuing the same disbursement adds its acvMoney to myValue only when
                        ' acvMoney_Kind is 11 or more.
                        If tmpAllID = Val(newdr(i)("acmYear") & "") & ":" & Val(newdr(i)("acmNo") & "") & ":" & Val(newdr(i)("acvNo") & "") & ":" & Val(newdr(i)("acmNo1") & "") & ":" & Val(newdr(i)("acvNo1") & "") & ":" & Val(newdr(i)("acmNo2") & "") & ":" & Val(newdr(i)("acvNo2") & "") Then
                            If newdr(i)("acvMoney_Kind") >= 11 Then
                                myValue = myValue + Val(newdr(i)("acvMoney") & "")
                            End If
                            '不能為nothing 只能為空白

                            If Not myrow1 Is Nothing Then
                                ' Blanking the previous row's 動支餘額 leaves the balance only on the
                                ' latest row of a run. myrow1 refers to that earlier row object,
                                ' so the change shows in newdt if the row was added.
                                myrow1("動支餘額") = "" 'myrow1 為前一筆
                            End If
                            myrow1 = myrow
                        Else
                            ' A new run restarts myValue from this row's own acvMoney, or 0 below
                            ' the kind threshold, and records the run key.
                            myrow1 = myrow
                            If newdr(i)("acvMoney_Kind") >= 11 Then
                                myValue = Val(newdr(i)("acvMoney") & "")
                            Else
                                myValue = 0
                            End If
                            tmpAllID = Val(newdr(i)("acmYear") & "") & ":" & Val(newdr(i)("acmNo") & "") & ":" & Val(newdr(i)("acvNo") & "") & ":" & Val(newdr(i)("acmNo1") & "") & ":" & Val(newdr(i)("acvNo1") & "") & ":" & Val(newdr(i)("acmNo2") & "") & ":" & Val(newdr(i)("acvNo2") & "")

                        End If
                        ' For example, with myEndVal 3800 and two rows of one run with acvMoney
                        ' 1000 and 500, both of kind 11 or more, the first row gets 2,800 and is
                        ' blanked when the second gets 2,300.
                        myrow("動支餘額") = Format(Val(myEndVal) - myValue, "#,##0;(#,##0);""")
                        '判斷如果結轉為空白的話 丟回資料集
                        If newdr(i)("結轉") & "" = "" Then
                            '呈現初值
                            newdt.Rows.Add(myrow)
                        Else
                            '但有結轉時若金額為0的話 則給他清掉 資料的呈現

                            If Val(myEndVal) - myValue = 0 Then
                                ' A row with 結轉 and a zero balance inside a repeated item removes
                                ' every row after myLeftNum and is not added itself.
                                If myLeftNum > -1 Then
                                    ' Delete removes a row that was only added and never accepted
                                    ' from Rows at once, so stepping down from the end keeps the
                                    ' lower indexes valid.
                                    For k1 = newdt.Rows.Count - 1 To myLeftNum + 1 Step -1
                                        newdt.Rows(k1).Delete()
                                    Next
                                Else
                                    '在第一筆資料時改用此方式判斷1/1 and 01/01 則為第一筆又為0才不丟回
                                    '01/01/1 or  > 0 and 第一筆至少前一筆為01/01
                                    If tmpCDate.EndsWith("/01/01") OrElse tmpCDate.EndsWith("/1/1") OrElse tmpCDate.EndsWith("/1/01") OrElse tmpCDate.EndsWith("/01/1") Then
                                        ' This is a text match on tmpCDate, not a date
                                        ' comparison. A start text ending in one of these
                                        ' pieces passes, e.g. "105/1/1", but not "105/1/15".
                                        newdt.Rows.Add(myrow)
                                    Else
                                        ' Otherwise the row is kept only when the source row's own
                                        ' 動支餘額 column is above 0, not the computed balance.
                                        If Val(newdr(i)("動支餘額") & "") > 0 Then newdt.Rows.Add(myrow)
                                    End If
                                End If
                            Else
                                ' A row with 結轉 and a non-zero computed balance is always kept.
                                newdt.Rows.Add(myrow)
                            End If
                        End If
                        '列印小計合計資料
                        '這裡只會判斷第最後一筆資料列印小計合計資料
                        If i = mydt10.DefaultView.Count - 1 Then
                            ' Runs once, after the group's last detail row, to build the period
                            ' subtotal. It queries again with this group's codes, both window
                            ' dates, and the end and start months. A non-empty outlay drop-down
                            ' overrides the group's outlay code.
                            mydt2 = ReportFun.GetPayGroupDT(Nothing, tmpEDate, tmpCDate, atoi(intDefYear), Nothing, atoi(strMyYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                                        Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked,
                                        Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(tmpEDate)), Month(CDate(tmpCDate)), Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")


                            ' mydt11 repeats the query with the boolean after the 3, 0 arguments
                            ' switched to True. Only its 實支數 is used, in the subtotal's 實支金額.
                            mydt11 = ReportFun.GetPayGroupDT(Nothing, tmpEDate, tmpCDate, atoi(intDefYear), Nothing, atoi(strMyYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                                        Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, Nothing,
                                        Nothing, 1, Nothing, Nothing, Month(CDate(tmpEDate)), Month(CDate(tmpCDate)), Nothing, True, True, True, True, True, 1, Nothing, 3, 0, True, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

                            ' Summary rows carry the group's budget and name columns but no key
                            ' columns, AllID, 執行單位, acmMonth or acmDay.
                            myrow = newdt.NewRow
                            myrow("DataGroupNo") = Format(tmpGroupNo, "00#")
                            myrow("DataNo") = i + 1
                            myrow("DataDate") = "中華民國" & tmpCDate.Split("/")(0) & "年" & tmpCDate.Split("/")(1) & "月" & tmpCDate.Split("/")(2) & "日" & "  至 " & tmpEDate.Split("/")(0) & "年" & tmpEDate.Split("/")(1) & "月" & tmpEDate.Split("/")(2) & "日"
                            myrow("增減調整數") = Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                            myrow("全年預算數") = Val(mydt.Rows(k)("預算金額").split(";")(0))
                            myrow("全年簽證數") = mydt.Rows(k)("會簽數")
                            myrow("全年可用數") = Val(myrow("全年預算數") & "") + Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                            myrow("保留標餘款") = mydt.Rows(k)("標餘款")
                            myrow("剩餘可用數") = myrow("全年可用數") - myrow("全年簽證數") - myrow("保留標餘款")
                            myrow("預算來源") = strMyBgtSourceName
                            myrow("承辦業務") = strMyBizName
                            myrow("支出性質") = strMyAccKindName
                            myrow("計畫名稱") = strMyPlanName
                            myrow("計畫名稱1") = strMyPlanName1
                            myrow("計畫名稱2") = strMyPlanName2
                            myrow("計畫名稱3") = strMyPlanName3

                            myrow("用途別科目") = strMyOulName
                            myrow("預算單位") = strMyBgtDepName

                            ' The 本月 label is used only when the window is a whole calendar month:
                            ' same year and month, start on day 1, end on that month's last day.
                            ' In monthly mode a first month that starts mid-month therefore gets
                            ' 本期間合計.
                            If Year(CDate(tmpCDate)) = Year(CDate(tmpEDate)) And Month(CDate(tmpCDate)) = Month(CDate(tmpEDate)) And Day(CDate(tmpCDate)) = 1 And Day(CDate(tmpEDate)) = Date.DaysInMonth(Year(CDate(tmpEDate)), Month(CDate(tmpEDate))) Then
                                myrow("摘要") = "        本月( " & mTmpMonth & "月 )合計" '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                            Else
                                myrow("摘要") = "        本期間合計" '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                            End If
                            ' Rows(0) is read directly, so the query must return at least one row;
                            ' an empty result raises an exception that the Catch rethrows. From
                            ' here on 動支編號 shows 累計分配數, 簽證金額 shows 會簽數 plus 標餘款, 決標日期 shows 標餘款
                            ' and 動支金額 shows 會簽數.
                            myrow("動支編號") = Format(Val(mydt2.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                            myrow("簽證金額") = Format(Val(mydt2.Rows(0)("會簽數") & "") + Val(mydt2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myrow("決標日期") = Format(Val(mydt2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myrow("決標金額") = Format(Val(mydt2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                            myrow("動支金額") = Format(Val(mydt2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            ' 暫付日期 holds 累計分配數 less 標餘款 and 會簽數. For example, 10000, 500 and 6000
                            ' give 3,500 here, and 6,500 under 簽證金額.
                            myrow("暫付日期") = Format(Val(mydt2.Rows(0)("累計分配數") & "") - Val(mydt2.Rows(0)("標餘款") & "") - Val(mydt2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myrow("暫付金額") = Format(Val(mydt2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                            myrow("實支日期") = Format(Val(mydt2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                            ' Only this figure comes from mydt11, the True variant of the query.
                            myrow("實支金額") = Format(Val(mydt11.Rows(0)("實支數") & ""), "#,##0;(#,##0);""")
                            ' The balance is 會簽數 less 實支數 and 暫付數, all from mydt2. For example,
                            ' 6000 − 4000 − 1000 gives 1,000.
                            myrow("動支餘額") = Format(Val(mydt2.Rows(0)("會簽數") & "") - Val(mydt2.Rows(0)("實支數") & "") - Val(mydt2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                            '做完之后加入一列資料
                            newdt.Rows.Add(myrow)

                            '截至合計的資料
                            mydt2 = ReportFun.GetPayGroupDT(Nothing, tmpEDate, Nothing, atoi(intDefYear), Nothing, atoi(strMyYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                                        Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked,
                                        Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(tmpEDate)), -1, Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                            ' The cumulative query just above passes no start date and -1 for the
                            ' start month, so its figures run up to the window end rather than
                            ' covering only the window. Its 實支金額 is taken from mydt2 and ends with
                            ' a space.
                            myrow = newdt.NewRow
                            myrow("DataGroupNo") = Format(tmpGroupNo, "00#")
                            ' DataNo i + 2 places the cumulative row directly after the subtotal
                            ' at i + 1.
                            myrow("DataNo") = i + 2

                            myrow("DataDate") = "中華民國" & tmpCDate.Split("/")(0) & "年" & tmpCDate.Split("/")(1) & "月" & tmpCDate.Split("/")(2) & "日" & "  至 " & tmpEDate.Split("/")(0) & "年" & tmpEDate.Split("/")(1) & "月" & tmpEDate.Split("/")(2) & "日"
                            myrow("增減調整數") = Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                            myrow("全年預算數") = Val(mydt.Rows(k)("預算金額").split(";")(0))
                            myrow("全年簽證數") = mydt.Rows(k)("會簽數")
                            myrow("全年可用數") = Val(myrow("全年預算數") & "") + Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                            myrow("保留標餘款") = mydt.Rows(k)("標餘款")
                            myrow("剩餘可用數") = myrow("全年可用數") - myrow("全年簽證數") - myrow("保留標餘款")
                            myrow("預算來源") = strMyBgtSourceName
                            myrow("承辦業務") = strMyBizName
                            myrow("支出性質") = strMyAccKindName
                            myrow("計畫名稱") = strMyPlanName
                            myrow("計畫名稱1") = strMyPlanName1
                            myrow("計畫名稱2") = strMyPlanName2
                            myrow("計畫名稱3") = strMyPlanName3

                            myrow("用途別科目") = strMyOulName
                            myrow("預算單位") = strMyBgtDepName
                            If Year(CDate(tmpCDate)) = Year(CDate(tmpEDate)) And Month(CDate(tmpCDate)) = Month(CDate(tmpEDate)) And Day(CDate(tmpCDate)) = 1 And Day(CDate(tmpEDate)) = Date.DaysInMonth(Year(CDate(tmpEDate)), Month(CDate(tmpEDate))) Then
                                myrow("摘要") = "        截至本月止累計數 " '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                            Else
                                myrow("摘要") = "        截至本期間止累計數 " '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                            End If
                            myrow("動支編號") = Format(Val(mydt2.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                            myrow("簽證金額") = Format(Val(mydt2.Rows(0)("會簽數") & "") + Val(mydt2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myrow("決標日期") = Format(Val(mydt2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myrow("決標金額") = Format(Val(mydt2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                            myrow("動支金額") = Format(Val(mydt2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myrow("暫付日期") = Format(Val(mydt2.Rows(0)("累計分配數") & "") - Val(mydt2.Rows(0)("標餘款") & "") - Val(mydt2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myrow("暫付金額") = Format(Val(mydt2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                            myrow("實支日期") = Format(Val(mydt2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                            myrow("實支金額") = Format(Val(mydt2.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                            myrow("動支餘額") = Format(Val(mydt2.Rows(0)("會簽數") & "") - Val(mydt2.Rows(0)("實支數") & "") - Val(mydt2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                            '做完之后加入一列資料
                            newdt.Rows.Add(myrow)
                        End If
                    Next
                Else
                    ' A group with no detail rows in this window still takes a group number and
                    ' gets the period and cumulative rows, numbered 1 and 2. This way each group
                    ' row appears in the report.
                    myrow = newdt.NewRow
                    tmpGroupNo = tmpGroupNo + 1

                    ' Here the period query has True in that boolean slot, so every period figure
                    ' comes from the variant that supplied only 實支金額 in the subtotal after detail
                    ' rows.
                    mydt1 = ReportFun.GetPayGroupDT(Nothing, tmpEDate, tmpCDate, atoi(intDefYear), Nothing, atoi(strMyYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                                        Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked,
                                        Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(tmpEDate)), Month(CDate(tmpCDate)), Nothing, True, True, True, True, True, 1,
                                        Nothing, 3, 0, True, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                    myrow = newdt.NewRow

                    myrow("DataGroupNo") = Format(tmpGroupNo, "00#")
                    myrow("DataNo") = 1
                    myrow("DataDate") = "中華民國" & tmpCDate.Split("/")(0) & "年" & tmpCDate.Split("/")(1) & "月" & tmpCDate.Split("/")(2) & "日" & "  至 " & tmpEDate.Split("/")(0) & "年" & tmpEDate.Split("/")(1) & "月" & tmpEDate.Split("/")(2) & "日"
                    myrow("增減調整數") = Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                    myrow("全年預算數") = Val(mydt.Rows(k)("預算金額").split(";")(0))
                    myrow("全年簽證數") = mydt.Rows(k)("會簽數")
                    myrow("全年可用數") = Val(myrow("全年預算數") & "") + Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                    myrow("保留標餘款") = mydt.Rows(k)("標餘款")
                    myrow("剩餘可用數") = myrow("全年可用數") - myrow("全年簽證數") - myrow("保留標餘款")
                    myrow("預算來源") = strMyBgtSourceName
                    myrow("承辦業務") = strMyBizName
                    myrow("支出性質") = strMyAccKindName
                    myrow("計畫名稱") = strMyPlanName
                    myrow("計畫名稱1") = strMyPlanName1
                    myrow("計畫名稱2") = strMyPlanName2
                    myrow("計畫名稱3") = strMyPlanName3

                    myrow("用途別科目") = strMyOulName
                    myrow("預算單位") = strMyBgtDepName

                    If Year(CDate(tmpCDate)) = Year(CDate(tmpEDate)) And Month(CDate(tmpCDate)) = Month(CDate(tmpEDate)) And Day(CDate(tmpCDate)) = 1 And Day(CDate(tmpEDate)) = Date.DaysInMonth(Year(CDate(tmpEDate)), Month(CDate(tmpEDate))) Then
                        myrow("摘要") = "        本月( " & mTmpMonth & "月 )合計" '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                    Else
                        myrow("摘要") = "        本期間合計" '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                    End If

                    ' Same mapping of totals onto ledger columns as the subtotal after detail
                    ' rows.
                    myrow("動支編號") = Format(mydt1.Rows(0)("累計分配數"), "#,##0;(#,##0);""")
                    myrow("簽證金額") = Format(Val(mydt1.Rows(0)("會簽數") & "") + Val(mydt1.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myrow("決標日期") = Format(Val(mydt1.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myrow("決標金額") = Format(Val(mydt1.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                    myrow("動支金額") = Format(Val(mydt1.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myrow("暫付日期") = Format(Val(mydt1.Rows(0)("累計分配數") & "") - Val(mydt1.Rows(0)("標餘款") & "") - Val(mydt1.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myrow("暫付金額") = Format(Val(mydt1.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                    myrow("實支日期") = Format(Val(mydt1.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                    myrow("實支金額") = Format(Val(mydt1.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                    myrow("動支餘額") = Format(Val(mydt1.Rows(0)("會簽數") & "") - Val(mydt1.Rows(0)("實支數") & "") - Val(mydt1.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                    newdt.Rows.Add(myrow)

                    ' The cumulative query for an empty group passes no start date, -1 for the
                    ' start month and False in the boolean slot, the same as the cumulative query
                    ' after detail rows.
                    mydt1 = ReportFun.GetPayGroupDT(Nothing, tmpEDate, Nothing, atoi(intDefYear), Nothing, atoi(strMyYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text),
                                        Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked,
                                        Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(tmpEDate)), -1, Nothing, True, True, True, True, True, 1,
                                        Nothing, 3, 0, False, "0", "-1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                    myrow = newdt.NewRow

                    myrow("DataGroupNo") = Format(tmpGroupNo, "00#")
                    myrow("DataNo") = 2
                    myrow("DataDate") = "中華民國" & tmpCDate.Split("/")(0) & "年" & tmpCDate.Split("/")(1) & "月" & tmpCDate.Split("/")(2) & "日" & "  至 " & tmpEDate.Split("/")(0) & "年" & tmpEDate.Split("/")(1) & "月" & tmpEDate.Split("/")(2) & "日"
                    myrow("增減調整數") = Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                    myrow("全年預算數") = Val(mydt.Rows(k)("預算金額").split(";")(0))
                    myrow("全年簽證數") = mydt.Rows(k)("會簽數")
                    myrow("全年可用數") = Val(myrow("全年預算數") & "") + Val(mydt.Rows(k)("預算金額").split(";")(1)) + Val(mydt.Rows(k)("預算金額").split(";")(2))
                    myrow("保留標餘款") = mydt.Rows(k)("標餘款")
                    myrow("剩餘可用數") = myrow("全年可用數") - myrow("全年簽證數") - myrow("保留標餘款")

                    myrow("預算來源") = strMyBgtSourceName
                    myrow("承辦業務") = strMyBizName
                    myrow("支出性質") = strMyAccKindName
                    myrow("計畫名稱") = strMyPlanName
                    myrow("計畫名稱1") = strMyPlanName1
                    myrow("計畫名稱2") = strMyPlanName2
                    myrow("計畫名稱3") = strMyPlanName3

                    myrow("用途別科目") = strMyOulName
                    myrow("預算單位") = strMyBgtDepName

                    If Year(CDate(tmpCDate)) = Year(CDate(tmpEDate)) And Month(CDate(tmpCDate)) = Month(CDate(tmpEDate)) And Day(CDate(tmpCDate)) = 1 And Day(CDate(tmpEDate)) = Date.DaysInMonth(Year(CDate(tmpEDate)), Month(CDate(tmpEDate))) Then
                        myrow("摘要") = "        截至本月止累計數 " '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                    Else
                        myrow("摘要") = "        截至本期間止累計數 " '加入1月的判斷在加入時要加入版本的時候就要判斷隱藏資料
                    End If

                    myrow("動支編號") = Format(Val(mydt1.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                    myrow("簽證金額") = Format(Val(mydt1.Rows(0)("會簽數") & "") + Val(mydt1.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myrow("決標日期") = Format(Val(mydt1.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myrow("決標金額") = Format(Val(mydt1.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                    myrow("動支金額") = Format(Val(mydt1.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myrow("暫付日期") = Format(Val(mydt1.Rows(0)("累計分配數") & "") - Val(mydt1.Rows(0)("標餘款") & "") - Val(mydt1.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myrow("暫付金額") = Format(Val(mydt1.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                    myrow("實支日期") = Format(Val(mydt1.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                    myrow("實支金額") = Format(Val(mydt1.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                    myrow("動支餘額") = Format(Val(mydt1.Rows(0)("會簽數") & "") - Val(mydt1.Rows(0)("實支數") & "") - Val(mydt1.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                    newdt.Rows.Add(myrow)

                End If
                ' Drops the view reference. The next group sets RowFilter on the same DefaultView
                ' again before reading it.
                newdr = Nothing
            Next
        Next
        '***********************************************************
        '****************將資料集返回控件給報表打印******************
        '***********************************************************
            ' tmpGroupField tells the report which column groups the rows.
            tmpGroupField = "DataGroupNo"
            ' mydt10 is repointed at the built table, and that same object is disposed and then
            ' returned, so the caller receives newdt.
            mydt10 = newdt
            mydt10.Dispose()
            Return mydt10

        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace, and the
            ' Finally still runs.
            Throw
        Finally
            ' Closes MyConn whether the build finished or threw.
            ToolsFun.MsDbFun.CloseConn(MyConn)
        End Try

    End Function
#End Region

End Class
