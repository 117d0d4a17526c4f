' Builds the rows of a budget report as a DataTable. For each group row from
' ReportFun.GetPayGroupDT, it filters the detail rows from ReportFun.GetPayBookDT, turns each into
' a print row, then adds a period total row and a cumulative total row. A print row carries the
' group's header amounts, formatted money cells and running balances. When CBMonthly is checked
' the date range is cut into one pass per month; otherwise one pass covers the whole range. Group
' display names are looked up once per group row and kept in page-level variables that every print
' row of that group copies. Detail rows are compared with the row before them by composite keys,
' so repeated entry amounts print once and the balance shows only on the last row of each entry.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ
Imports ToolsFun
Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns myDesigneDT. Its rows are grouped by DataGroupNo, a running group number, and
    ''' numbered inside a group by DataNo. Detail rows take DataNo 0 to n-1 and the two total rows
    ''' take n and n+1, or 1 and 2 when a group has no detail rows. The filter controls are read
    ''' directly. TBBDate and TBEDate must hold year/month/day text, because both are split on "/"
    ''' and passed to CDate.
    ''' </summary>
    Private Function ShowRpt01() As DataTable

        ' strSubKey, lastDR and dblAdjustMoney are declared once for the whole method and are
        ' never reset per group. A row can therefore see the values left by the row before it,
        ' even across a group boundary. strMasterKey, by contrast, is cleared at the start of each
        ' group.
        Dim strMasterKey As String
        Dim strSubKey As String
        Dim lastDR As DataRow
        Dim dblAdjustMoney As Double
        Dim RowCnt As Integer
        ' DataID only ever grows, in both branches below. Group numbers therefore stay distinct
        ' across all months of a monthly run. DataNo is reused as the loop counter over the
        ' filtered detail rows.
        Dim DataNo As Integer = 0
        Dim DataID As Integer = 0
        Dim ColCnt As Integer

        Dim SumBgtMoney As Double
        Dim strSumAdjustMemo As String

        Dim returnDT As DataTable

        ' The result table. Columns are added without a type, so each cell holds a string.
        ' Arithmetic on these cells, such as 剩餘可用數 below, relies on Visual Basic's late-bound
        ' conversion from string to number. The columns are the group key codes, the header
        ' amounts from the group row, the resolved display names, and the detail cells. Several
        ' detail cells hold two values joined by a line feed.
        Dim myDesigneDT As New DataTable
        myDesigneDT.Columns.Add("AllID")
        myDesigneDT.Columns.Add("DataDate")
        myDesigneDT.Columns.Add("acvOutlayYear")
        myDesigneDT.Columns.Add("acvBgtSourceCode")
        myDesigneDT.Columns.Add("acvAccKind")
        myDesigneDT.Columns.Add("acmBgtUnitNo")
        myDesigneDT.Columns.Add("acvBizCode")
        myDesigneDT.Columns.Add("plnPlanCode")
        myDesigneDT.Columns.Add("oulOutlayCode")
        myDesigneDT.Columns.Add("DataGroupNo")
        myDesigneDT.Columns.Add("DataNo")
        myDesigneDT.Columns.Add("全年預算數")
        myDesigneDT.Columns.Add("增減調整數")
        myDesigneDT.Columns.Add("全年可用數")
        myDesigneDT.Columns.Add("全年簽證數")
        myDesigneDT.Columns.Add("保留標餘款")
        myDesigneDT.Columns.Add("剩餘可用數")
        myDesigneDT.Columns.Add("預算來源")
        myDesigneDT.Columns.Add("承辦業務")
        myDesigneDT.Columns.Add("支出性質")
        myDesigneDT.Columns.Add("計畫名稱")
        myDesigneDT.Columns.Add("用途別科目")
        myDesigneDT.Columns.Add("預算單位")
        myDesigneDT.Columns.Add("執行單位")
        myDesigneDT.Columns.Add("acmMonth")
        myDesigneDT.Columns.Add("acmDay")
        myDesigneDT.Columns.Add("摘要")
        myDesigneDT.Columns.Add("動支編號")
        myDesigneDT.Columns.Add("簽證金額")
        myDesigneDT.Columns.Add("決標日期")
        myDesigneDT.Columns.Add("決標金額")
        myDesigneDT.Columns.Add("動支金額")
        myDesigneDT.Columns.Add("暫付日期")
        myDesigneDT.Columns.Add("暫付金額")
        myDesigneDT.Columns.Add("實支日期")
        myDesigneDT.Columns.Add("實支金額")
        myDesigneDT.Columns.Add("動支餘額")
        myDesigneDT.Columns.Add("計畫名稱1")
        myDesigneDT.Columns.Add("計畫名稱2")
        myDesigneDT.Columns.Add("計畫名稱3")

        Dim myDesigneDR As DataRow

        Dim intBMand As Integer
        Dim intEMand As Integer

        ' Picks the range of months to walk. Monthly mode runs from the month of the start date to
        ' the month of the end date. Otherwise both bounds are the end date's month, so the loop
        ' below runs exactly once.
        If CBMonthly.Checked Then
            intBMand = Month(CDate(TBBDate.Text))
            intEMand = Month(CDate(TBEDate.Text))
        Else
            intBMand = Month(CDate(TBEDate.Text))
            intEMand = Month(CDate(TBEDate.Text))
        End If
        Dim strBDate As String
        Dim strEDate As String
        Dim ym As Integer
        Dim myDT As DataTable
        Dim myCheckDT As DataTable

        ' The connection is opened before any query and closed in the Finally block, whether the
        ' build returns or throws.
        Dim oDbConn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        oDbConn.Open()
        Try

        ' One pass per month ym. Each pass sets strBDate and strEDate, re-runs both queries for
        ' that window, and emits the groups with their total rows. In non-monthly mode the single
        ' pass uses the typed range unchanged.
        For ym = intBMand To intEMand
            If CBMonthly.Checked Then
                ' Only the first month starts at the typed start date. An empty TBBDate leaves
                ' strBDate as Nothing.
                If ym = intBMand Then

                    If TBBDate.Text <> "" Then
                        strBDate = TBBDate.Text
                    Else
                        strBDate = Nothing
                    End If
                Else
                    ' Later months start on day 1 of month ym, keeping the year part of the typed
                    ' start date as text.
                    strBDate = TBBDate.Text.Split("/")(0) & "/" & ym & "/1"
                End If
                If ym = intEMand Then
                    strEDate = TBEDate.Text
                Else
                    ' Months other than the last end on their final day, which DaysInMonth takes
                    ' from the leading year part of the end date. Example: start 112/3/15 and end
                    ' 112/5/20 give the windows 112/3/15–112/3/31, 112/4/1–112/4/30 and
                    ' 112/5/1–112/5/20.
                    strEDate = TBEDate.Text.Split("/")(0) & "/" & ym & "/" & System.DateTime.DaysInMonth(CInt(TBEDate.Text.Split("/")(0)), ym)
                End If
            Else
                ' Without monthly mode the window is the typed range itself, however many months
                ' it spans.
                strBDate = TBBDate.Text
                strEDate = TBEDate.Text
            End If

            ' Fetches the group rows up to strEDate, grouped by the field named in TBGroupFiled
            ' with "群" appended. Each group row supplies the key columns tested below, plus 預算金額,
            ' 會簽數 and 標餘款 for the header amounts. Code filters come from the page fields
            ' tmpBizCode, tmpPlanCode and tmpOulCode. The row count is capped by Val of TBMaxRec.
            myCheckDT = ReportFun.GetPayGroupDT(TBGroupFiled.Value & "群", strEDate, Nothing, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(tmpYear), _
                                                 DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue, _
                                                 tmpBizCode, tmpPlanCode, tmpOulCode, _
                                                 Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                 Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                 CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                 Nothing, strPlanLevel, strOulLevel, 1, Nothing, Nothing, -1, -1, _
                                                 Nothing, True, True, True, True, True, IIf(CBShowLevel.Checked, 1, 0), Nothing, _
                                                 3, CInt(Val(TBMaxRec.Text)), False, IIf(CBAccNo.Checked, "1", "0"), "-1", Nothing, Nothing, _
                                                 Nothing, False, Nothing, Nothing, "1")

            ' Fetches every detail row for the window strBDate to strEDate in one query, with
            ' codes taken from the dropdowns. Each group later narrows this one table through a
            ' RowFilter instead of querying again.
            myDT = ReportFun.GetPayBookDT(Nothing, strEDate, strBDate, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(tmpYear), _
                                                 DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue, _
                                                 DDLBiz.SelectedValue, DDLPlan.SelectedValue, DDLOul.SelectedValue, _
                                                 Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                 Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                 CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                 ", * ", Nothing, Nothing, -1, -1, Nothing, IIf(CBAccNo.Checked, "1", "0"), -1, Nothing, Nothing, False, Nothing)

            Dim strWordNo As String

            ' Each group row yields one DataGroupNo block of print rows.
            For RowCnt = 0 To myCheckDT.Rows.Count - 1

                strWordNo = ""

                ' Builds a DataView filter from the group row's non-empty key columns, in the
                ' order the columns appear in myCheckDT. It also resolves their display names
                ' through MsDbFun.GetDbVal. A key column the group query did not return is neither
                ' filtered on nor renamed, and its page-level variables keep their earlier values.
                For ColCnt = 0 To (myCheckDT.Columns.Count - 1)
                    Select Case myCheckDT.Columns(ColCnt).ColumnName
                        Case "acvOutlayYear"
                            ' Appending "" turns DBNull into an empty string, so a null key counts
                            ' as empty here and throughout.
                            If myCheckDT.Rows(RowCnt)("acvOutlayYear") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acvOutlayYear = " & myCheckDT.Rows(RowCnt)("acvOutlayYear")
                                strMyOulYear = CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear"))
                            Else
                                strMyOulYear = CStr(0)
                            End If
                        Case "acvBgtSourceCode"
                            If myCheckDT.Rows(RowCnt)("acvBgtSourceCode") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acvBgtSourceCode = " & myCheckDT.Rows(RowCnt)("acvBgtSourceCode")
                                strMyBgtSourceName = MsDbFun.GetDbVal(BasicData.GetBgtSourceSql(" Select orgName ", Nothing, CStr(myCheckDT.Rows(RowCnt)("acvBgtSourceCode")), Nothing, 1, Nothing, Nothing, Nothing, 1))
                                strMyBgtSource = CStr(myCheckDT.Rows(RowCnt)("acvBgtSourceCode"))
                            Else
                                ' An empty key means the group is not split on this column. The
                                ' name shows 全部, and the empty code goes unchanged to the total
                                ' queries.
                                strMyBgtSourceName = "全部"
                                strMyBgtSource = ""
                            End If
                        Case "acvAccKind"
                            If myCheckDT.Rows(RowCnt)("acvAccKind") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acvAccKind = " & myCheckDT.Rows(RowCnt)("acvAccKind")
                                strMyAccKindName = MsDbFun.GetDbVal(BasicData.GetAccKindSql(" Select accKindName ", CStr(myCheckDT.Rows(RowCnt)("acvAccKind")), Nothing, Nothing, Nothing, 1))
                                strMyAccKind = CStr(myCheckDT.Rows(RowCnt)("acvAccKind"))
                            Else
                                strMyAccKindName = "全部"
                                strMyAccKind = ""
                            End If
                        Case "acmWorkUnitNo"
                            If myCheckDT.Rows(RowCnt)("acmWorkUnitNo") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acmWorkUnitNo = " & myCheckDT.Rows(RowCnt)("acmWorkUnitNo")
                                strMyWorkDepName = MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", CStr(myCheckDT.Rows(RowCnt)("acmWorkUnitNo")), Nothing, Nothing, 0, False, Nothing, 1))
                                strMyWorkUnitNo = CStr(myCheckDT.Rows(RowCnt)("acmWorkUnitNo"))
                            Else
                                strMyWorkDepName = "全部"
                                strMyWorkUnitNo = ""
                            End If
                        Case "acmBgtUnitNo"
                            If myCheckDT.Rows(RowCnt)("acmBgtUnitNo") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                ' IsNull in a RowFilter expression takes acmWorkUnitNo when
                                ' acmBgtUnitNo is null. Detail rows with no budget unit therefore
                                ' match on their work unit.
                                strWordNo &= " IsNull(acmBgtUnitNo, acmWorkUnitNo) = " & myCheckDT.Rows(RowCnt)("acmBgtUnitNo")
                                If myCheckDT.Rows(RowCnt)("acmBgtUnitNo") & "" = "" Then
                                    strMyBgtDepName = MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", CStr(myCheckDT.Rows(RowCnt)("acmWorkUnitNo")), Nothing, Nothing, 0, False, Nothing, 1))
                                Else
                                    strMyBgtDepName = MsDbFun.GetDbVal(BasicData.GetDepSql(" Select dptName ", CStr(myCheckDT.Rows(RowCnt)("acmBgtUnitNo")), Nothing, Nothing, 0, False, Nothing, 1))
                                End If
                                strMyBgtUnitNo = CStr(myCheckDT.Rows(RowCnt)("acmBgtUnitNo"))
                            Else
                                strMyBgtDepName = "全部"
                                strMyBgtUnitNo = ""
                            End If
                        Case "acvBizCode"
                            If myCheckDT.Rows(RowCnt)("acvBizCode") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acvBizCode = " & myCheckDT.Rows(RowCnt)("acvBizCode")
                                ' The business name is looked up for the group's outlay year.
                                ' strMyYear is set here too, and the total queries later use it as
                                ' the year.
                                strMyBizName = MsDbFun.GetDbVal(BasicData.GetBizNameSql(" Select BizName ", CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear")), CStr(myCheckDT.Rows(RowCnt)("acvBizCode")), Nothing, Nothing, Nothing, Nothing, 1))
                                strMyBizCode = CStr(myCheckDT.Rows(RowCnt)("acvBizCode"))
                                strMyYear = CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear"))
                            Else
                                strMyBizName = "全部"
                                strMyBizCode = ""
                            End If
                        Case "plnPlanCode"
                            If myCheckDT.Rows(RowCnt)("plnPlanCode") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                ' Plan codes match by prefix. A group on plan "A01" takes detail
                                ' rows whose acvPlanCode starts with "A01", so sub-plans are
                                ' included.
                                strWordNo &= " acvPlanCode Like '" & myCheckDT.Rows(RowCnt)("plnPlanCode") & "%'"

                                ' The condition keeps plans whose code is a prefix of the group's
                                ' plan code, that is, the plan and the plans above it in the code
                                ' hierarchy. Single quotes in the code are doubled so they survive
                                ' inside the SQL literal.
                                Dim myResult As DataTable = BasicDataDT.GetPlanDT("", myCheckDT.Rows(RowCnt)("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(myCheckDT.Rows(RowCnt)("plnPlanCode") & "", "'", "''") & "' Like A.plnPlanCode + '%' ", Nothing, Nothing, "codPlanCode")

                                strMyPlanName = ""
                                strMyPlanName1 = ""
                                strMyPlanName2 = ""
                                strMyPlanName3 = ""
                                ' Plans from years before intDefYear get their year in brackets.
                                ' Example: with intDefYear 112, a year-111 plan reads "(111)"
                                ' followed by its name.
                                If myCheckDT.Rows(RowCnt)("acvOutlayYear") < intDefYear Then
                                    strMyPlanName &= "(" & myCheckDT.Rows(RowCnt)("acvOutlayYear") & ")"
                                End If

                                ' The returned plan rows are spread over four columns in the order
                                ' GetPlanDT returns them. The first is appended to 計畫名稱 and the
                                ' next three fill 計畫名稱1 to 計畫名稱3. Rows past the fourth are
                                ' ignored.
                                For iCnt As Integer = 0 To myResult.Rows.Count - 1
                                    Select Case iCnt
                                        Case 0
                                            strMyPlanName &= myResult.Rows(iCnt)("plnPlanName")
                                        Case 1
                                            strMyPlanName1 = myResult.Rows(iCnt)("plnPlanName")
                                        Case 2
                                            strMyPlanName2 = myResult.Rows(iCnt)("plnPlanName")
                                        Case 3
                                            strMyPlanName3 = myResult.Rows(iCnt)("plnPlanName")
                                    End Select
                                Next iCnt

                                strMyYear = CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear"))
                                strMyPlanCode = CStr(myCheckDT.Rows(RowCnt)("plnPlanCode"))
                            Else
                                strMyPlanName = "全部"
                                strMyPlanCode = ""
                            End If
                        Case "oulOutlayCode"
                            If myCheckDT.Rows(RowCnt)("oulOutlayCode") & "" <> "" Then
                                If strWordNo <> "" Then
                                    strWordNo &= " And "
                                End If
                                strWordNo &= " acvOutlayCode Like '" & myCheckDT.Rows(RowCnt)("oulOutlayCode") & "%'"
                                ' The expense-item name is looked up per outlay year, like the
                                ' business and plan names.
                                strMyOulName = MsDbFun.GetDbVal(BasicData.GetOutlaySql(" select oulOutlayName ", CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear")), CStr(myCheckDT.Rows(RowCnt)("oulOutlayCode")), Nothing, 1, Nothing, Nothing, " 1", "codOutlayCode"))
                                strMyOulCode = CStr(myCheckDT.Rows(RowCnt)("oulOutlayCode"))
                                strMyYear = CStr(myCheckDT.Rows(RowCnt)("acvOutlayYear"))
                            Else
                                strMyOulName = "全部"
                                strMyOulCode = ""
                            End If
                        Case Else
                    End Select
                Next

                If strWordNo <> "" Then
                    strWordNo &= " And "
                End If
                ' A month ceiling is always appended, even when no key column added a term.
                ' Example: year 112, business 5, plan "A01", end date in April give "
                ' acvOutlayYear = 112 And  acvBizCode = 5 And  acvPlanCode Like 'A01%' And
                ' acmMonth <= 4".
                strWordNo &= "  acmMonth <= " & Month(CDate(strEDate))

                ' Setting the filter on DefaultView changes the same view that mView refers to
                ' below. Counts and rows read through either name therefore see only this group's
                ' detail rows.
                myDT.DefaultView.RowFilter = strWordNo
                SumBgtMoney = 0
                ' strLastKey, tmpIdx and strMasterKey start empty for each group, so the first
                ' detail row of a group always begins a new entry.
                Dim strLastKey As String = ""

                Dim tmpIdx As Integer = -1
                strMasterKey = ""

                Dim mView As DataView = myDT.DefaultView
                ' A group with no matching detail rows skips to the Else branch, which still emits
                ' the two total rows.
                If (myDT.DefaultView.Count > 0) Then
                    ' Example of the group number: DataID 7 is written as "007" and DataID 12 as
                    ' "012".
                    DataID = DataID + 1
                    For DataNo = 0 To myDT.DefaultView.Count - 1

                        myDesigneDR = myDesigneDT.NewRow

                        ' Copies into each detail row only those group key columns that the group
                        ' query returned.
                        For ColCnt = 0 To (myCheckDT.Columns.Count - 1)
                            Select Case myCheckDT.Columns(ColCnt).ColumnName
                                Case "acvOutlayYear"
                                    myDesigneDR("acvOutlayYear") = myCheckDT.Rows(RowCnt)("acvOutlayYear")
                                Case "acvBgtSourceCode"
                                    myDesigneDR("acvBgtSourceCode") = myCheckDT.Rows(RowCnt)("acvBgtSourceCode")
                                Case "acvAccKind"
                                    myDesigneDR("acvAccKind") = myCheckDT.Rows(RowCnt)("acvAccKind")
                                Case "acmBgtUnitNo"
                                    myDesigneDR("acmBgtUnitNo") = myCheckDT.Rows(RowCnt)("acmBgtUnitNo")
                                Case "acvBizCode"
                                    myDesigneDR("acvBizCode") = myCheckDT.Rows(RowCnt)("acvBizCode")
                                Case "plnPlanCode"
                                    myDesigneDR("plnPlanCode") = myCheckDT.Rows(RowCnt)("plnPlanCode")
                                Case "oulOutlayCode"
                                    myDesigneDR("oulOutlayCode") = myCheckDT.Rows(RowCnt)("oulOutlayCode")
                                Case Else
                            End Select
                        Next

                        ' Joins five raw detail keys with ":". Null parts become empty, for
                        ' example "15:1:::".
                        Dim structAllID As String = mView(DataNo)("acmNo") & ":" & mView(DataNo)("acvNo") & ":" & _
                                                     mView(DataNo)("acmNo1") & ":" & mView(DataNo)("acvNo1") & ":" & _
                                                     mView(DataNo)("acmNo2")

                        myDesigneDR("AllID") = structAllID
                        myDesigneDR("DataGroupNo") = Format(DataID, "00#")
                        myDesigneDR("DataNo") = DataNo
                        ' Example: strBDate 112/4/1 and strEDate 112/4/30 give "中華民國112年4月1日  至
                        ' 112年4月30日".
                        myDesigneDR("DataDate") = "中華民國" & strBDate.Split("/")(0) & "年" & strBDate.Split("/")(1) & "月" & strBDate.Split("/")(2) & "日  至 " & strEDate.Split("/")(0) & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日"
                        ' 預算金額 is a ";"-separated text. Part 0 is 全年預算數, parts 1 and 2 together
                        ' are 增減調整數, and all three together are 全年可用數. Example: "1000;200;-50"
                        ' gives 1000, 150 and 1150.
                        myDesigneDR("增減調整數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                        myDesigneDR("全年預算數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(0))
                        myDesigneDR("全年簽證數") = myCheckDT.Rows(RowCnt)("會簽數")
                        myDesigneDR("全年可用數") = Val(myDesigneDR("全年預算數") & "") + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                        myDesigneDR("保留標餘款") = myCheckDT.Rows(RowCnt)("標餘款")
                        ' With 全年可用數 1150, 會簽數 600 and 標餘款 100, 剩餘可用數 is 450. The cells are
                        ' strings, so the subtraction is late-bound.
                        myDesigneDR("剩餘可用數") = myDesigneDR("全年可用數") - myDesigneDR("全年簽證數") - myDesigneDR("保留標餘款")
                        myDesigneDR("預算來源") = strMyBgtSourceName
                        myDesigneDR("承辦業務") = strMyBizName
                        myDesigneDR("支出性質") = strMyAccKindName
                        myDesigneDR("計畫名稱") = strMyPlanName
                        myDesigneDR("計畫名稱1") = strMyPlanName1
                        myDesigneDR("計畫名稱2") = strMyPlanName2
                        myDesigneDR("計畫名稱3") = strMyPlanName3
                        myDesigneDR("用途別科目") = strMyOulName
                        myDesigneDR("預算單位") = strMyBgtDepName

                        myDesigneDR("執行單位") = strMyWorkDepName
                        myDesigneDR("acmMonth") = mView(DataNo)("acmMonth")
                        myDesigneDR("acmDay") = mView(DataNo)("acmDay")

                        ' The summary joins 結轉, the handler in parentheses, and the memo text that
                        ' ReportsClass.GetMasterMemo builds from the entry and payment numbers.
                        ' Missing numbers pass through Val as 0.
                        myDesigneDR("摘要") = mView(DataNo)("結轉") & "(" & mView(DataNo)("承辦人") & ")" & _
                                              ReportsClass.GetMasterMemo(mView(DataNo)("acmYear"), mView(DataNo)("acmNoPrv"), _
                                                            Val(mView(DataNo)("acmNo1") & ""), _
                                                            Val(mView(DataNo)("acmNo2") & ""), _
                                                            Val(mView(DataNo)("acpPayYear") & ""), _
                                                            Val(mView(DataNo)("acpPayNo") & ""), _
                                                            Val(mView(DataNo)("acpPayNo1") & ""), Nothing)
                        myDesigneDR("動支編號") = mView(DataNo)("動支編號")
                        myDesigneDR("決標日期") = BaseBiz.WDateToCDate(mView(DataNo)("決標日期") & "")
                        Dim strImpawn As String = ""
                        ' 暫付日期 is converted only when it is non-empty and IsDate accepts it.
                        ' Otherwise the cell is empty. The line feed and full-width space always
                        ' give the cell a second line.
                        If mView(DataNo)("暫付日期") & "" <> "" Then
                            If IsDate(mView(DataNo)("暫付日期")) Then
                                strImpawn = BaseBiz.WDateToCDate(mView(DataNo)("暫付日期") & "")
                            Else
                                strImpawn = ""
                            End If
                        Else
                            strImpawn = ""
                        End If
                        myDesigneDR("暫付日期") = strImpawn & vbLf & "　"

                        ' Positive amounts format with thousands separators and negative ones in
                        ' brackets. Example: 1234567 gives "1,234,567" and -1500 gives "(1,500)".
                        ' 實支日期 shows the date above the formatted 繳回款 amount.
                        Dim strPIDMoney As String = Format(Val(mView(DataNo)("繳回款") & ""), "#,##0;(#,##0);""")
                        myDesigneDR("實支日期") = BaseBiz.WDateToCDate(mView(DataNo)("實支日期") & "") & vbLf & strPIDMoney

                        strPIDMoney = mView(DataNo)("繳回號") & ""
                        ' 實支金額 shows the paid amount above 繳回號.
                        myDesigneDR("實支金額") = Format(Val(mView(DataNo)("實支金額") & ""), "#,##0;(#,##0);""") & vbLf & strPIDMoney

                        ' Compares the master key year:acmNo:acvNo:acmNo1:acvNo1 with the row
                        ' before. Each part goes through Val, so "07" and "7" are equal. Only
                        ' consecutive rows can match, so the grouping follows the view's row
                        ' order, which is the table's own order because no Sort is set.
                        If strMasterKey = Val(mView(DataNo)("acmYear") & "") & ":" & _
                                Val(mView(DataNo)("acmNo") & "") & ":" & Val(mView(DataNo)("acvNo") & "") & ":" & _
                                Val(mView(DataNo)("acmNo1") & "") & ":" & Val(mView(DataNo)("acvNo1") & "") Then

                            ' On the second row of a master entry, tmpIdx remembers the index of
                            ' the last row already added, normally the entry's first row. It stays
                            ' fixed for the rest of the entry so later rows can be removed back to
                            ' it.
                            If tmpIdx < 0 Then tmpIdx = myDesigneDT.Rows.Count - 1

                            ' Repeat rows of a master entry leave 簽證金額 and 暫付金額 blank, so the
                            ' signed amount prints once per entry.
                            myDesigneDR("簽證金額") = DBNull.Value
                            myDesigneDR("暫付金額") = ""

                            ' Within a master entry, a repeated sub key acmNo2:acvNo2 also blanks
                            ' 動支金額 and 決標金額. dblAdjustMoney then keeps the value from the earlier
                            ' row.
                            If strSubKey = Val(mView(DataNo)("acmNo2") & "") & ":" & Val(mView(DataNo)("acvNo2") & "") Then
                                myDesigneDR("動支金額") = DBNull.Value
                                myDesigneDR("決標金額") = ""
                            Else
                                myDesigneDR("動支金額") = Format(Val(mView(DataNo)("動支金額") & ""), "#,##0;(#,##0);""") & vbLf

                                strSumAdjustMemo = ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, mView(DataNo)("acmYear"), mView(DataNo)("acmNo"), mView(DataNo)("acvNo"), _
                                                                               Val(mView(DataNo)("acmNo1") & ""), Val(mView(DataNo)("acvNo1") & ""), _
                                                                               Val(mView(DataNo)("acmNo2") & ""), Val(mView(DataNo)("acvNo2") & ""), _
                                                                               0, 0, 0, 0, 0, True, Nothing, Nothing)

                                ' Commas are removed before Val, because Val stops at the first
                                ' comma. Val("1,234") is 1, while Val("1234") is 1234.
                                dblAdjustMoney = Val(Replace(strSumAdjustMemo, ",", ""))

                                ' dblAdjustMoney is 動支金額 less its adjustments. Example: 動支金額 5000
                                ' with adjustments "1,000" gives 4000.
                                dblAdjustMoney = Val(mView(DataNo)("動支金額") & "") - dblAdjustMoney

                                ' 決標金額, net of the adjustment text, and the vendor on its second
                                ' line are filled only for rows whose acmNo2 is above 0.
                                If Val(mView(DataNo)("acmNo2") & "") > 0 Then
                                    myDesigneDR("決標金額") = Format(Val(mView(DataNo)("決標金額") & "") - Val(strSumAdjustMemo & ""), "#,##0;(#,##0);""") & vbLf & mView(DataNo)("廠商")
                                End If

                                strSubKey = Val(mView(DataNo)("acmNo2") & "") & ":" & Val(mView(DataNo)("acvNo2") & "")
                            End If

                        Else
                            ' A new master entry clears tmpIdx and starts a new sub key.
                            tmpIdx = -1

                            strSubKey = Val(mView(DataNo)("acmNo2") & "") & ":" & Val(mView(DataNo)("acvNo2") & "")

                            ' This adjustment sum covers the whole master entry: the sub-entry
                            ' numbers are passed as 0 and the boolean is False. It becomes the
                            ' second line of 簽證金額, under the signed amount.
                            strSumAdjustMemo = Format(ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, mView(DataNo)("acmYear"), mView(DataNo)("acmNo"), mView(DataNo)("acvNo"), _
                                                                                  Val(mView(DataNo)("acmNo1") & ""), Val(mView(DataNo)("acvNo1") & ""), _
                                                                                  0, 0, 0, 0, 0, 0, 0, False, Nothing, Nothing), "#,##0;(#,##0);""")

                            myDesigneDR("簽證金額") = Trim(Format(Val(mView(DataNo)("簽證金額") & ""), "#,##0;(#,##0);""")) & vbLf & strSumAdjustMemo

                            strSumAdjustMemo = Format(ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, mView(DataNo)("acmYear"), mView(DataNo)("acmNo"), mView(DataNo)("acvNo"), _
                                                                                  Val(mView(DataNo)("acmNo1") & ""), Val(mView(DataNo)("acvNo1") & ""), _
                                                                                  Val(mView(DataNo)("acmNo2") & ""), Val(mView(DataNo)("acvNo2") & ""), _
                                                                                  0, 0, 0, 0, 0, True, Nothing, Nothing), "#,##0;(#,##0);""")

                            myDesigneDR("動支金額") = Format(Val(mView(DataNo)("動支金額") & ""), "#,##0;(#,##0);""") & vbLf

                            ' The unformatted adjustment sum for this sub-entry feeds both
                            ' dblAdjustMoney and 決標金額.
                            strSumAdjustMemo = ReportFun.GetSumAdjustMoney(TBEDate.Text, Nothing, mView(DataNo)("acmYear"), mView(DataNo)("acmNo"), mView(DataNo)("acvNo"), _
                                                                           Val(mView(DataNo)("acmNo1") & ""), Val(mView(DataNo)("acvNo1") & ""), _
                                                                           Val(mView(DataNo)("acmNo2") & ""), Val(mView(DataNo)("acvNo2") & ""), _
                                                                           0, 0, 0, 0, 0, True, Nothing, Nothing)

                            dblAdjustMoney = Val(Replace(strSumAdjustMemo, ",", ""))

                            dblAdjustMoney = Val(mView(DataNo)("動支金額") & "") - dblAdjustMoney

                            '決標數
                            If Val(mView(DataNo)("acmNo2") & "") > 0 Then
                                myDesigneDR("決標金額") = Format(Val(mView(DataNo)("決標金額") & "") - Val(strSumAdjustMemo & ""), "#,##0;(#,##0);""") & vbLf & mView(DataNo)("廠商")
                            End If

                            ' The first row of a master entry shows 標餘款 on a second line of 決標日期.
                            strSumAdjustMemo = Format(Val(mView(DataNo)("標餘款") & ""), "#,##0;(#,##0);""")

                            myDesigneDR("決標日期") = myDesigneDR("決標日期") & vbLf & strSumAdjustMemo

                            ' Stored only for new master entries. Rows of the same entry keep
                            ' comparing against this value.
                            strMasterKey = Val(mView(DataNo)("acmYear") & "") & ":" & Val(mView(DataNo)("acmNo") & "") & ":" & Val(mView(DataNo)("acvNo") & "") & ":" & Val(mView(DataNo)("acmNo1") & "") & ":" & Val(mView(DataNo)("acvNo1") & "")

                        End If

                        ' 轉正數 is negated before formatting. Example: 300 shows as "(300)" on the
                        ' second line of 暫付金額.
                        Dim strMoneySumMemo As String = Format(Val(mView(DataNo)("轉正數") & "") * (-1), "#,##0;(#,##0);""")

                        myDesigneDR("暫付金額") = Format(Val(mView(DataNo)("暫付金額") & ""), "#,##0;(#,##0);""")
                        myDesigneDR("暫付金額") &= vbLf & strMoneySumMemo

                        ' The full key adds acmNo2:acvNo2 to the master key. Consecutive rows with
                        ' the same full key form one run for the running balance.
                        If strLastKey = Val(mView(DataNo)("acmYear") & "") & ":" & Val(mView(DataNo)("acmNo") & "") & ":" & Val(mView(DataNo)("acvNo") & "") & ":" & Val(mView(DataNo)("acmNo1") & "") & ":" & Val(mView(DataNo)("acvNo1") & "") & _
                                ":" & Val(mView(DataNo)("acmNo2") & "") & ":" & Val(mView(DataNo)("acvNo2") & "") Then

                            ' Only rows whose acvMoney_Kind is 11 or above add acvMoney to the
                            ' run's total. Other kinds leave it unchanged.
                            If mView(DataNo)("acvMoney_Kind") >= 11 Then
                                SumBgtMoney = SumBgtMoney + Val(mView(DataNo)("acvMoney") & "")
                            End If

                            ' The balance of the earlier row in the run is cleared, so only the
                            ' latest row of a run shows 動支餘額.
                            If lastDR IsNot Nothing Then
                                lastDR("動支餘額") = ""
                            End If
                            lastDR = myDesigneDR
                        Else
                            ' A new run restarts SumBgtMoney from this row, or at 0 when its money
                            ' kind is below 11.
                            lastDR = myDesigneDR
                            If mView(DataNo)("acvMoney_Kind") >= 11 Then
                                SumBgtMoney = Val(mView(DataNo)("acvMoney") & "")
                            Else
                                SumBgtMoney = 0
                            End If
                            strLastKey = Val(mView(DataNo)("acmYear") & "") & ":" & Val(mView(DataNo)("acmNo") & "") & ":" & Val(mView(DataNo)("acvNo") & "") & ":" & Val(mView(DataNo)("acmNo1") & "") & ":" & Val(mView(DataNo)("acvNo1") & "") & _
                                           ":" & Val(mView(DataNo)("acmNo2") & "") & ":" & Val(mView(DataNo)("acvNo2") & "")
                        End If

                        '剩餘數
                        myDesigneDR("動支餘額") = Format(Val(dblAdjustMoney) - SumBgtMoney, "#,##0;(#,##0);""")

                        ' Rows without 結轉 are always kept. Rows with 結轉 are kept when their
                        ' balance is non-zero. A zero balance either removes rows of the entry or
                        ' falls to the start-date test below.
                        If mView(DataNo)("結轉") & "" = "" Then
                            myDesigneDT.Rows.Add(myDesigneDR)
                        Else
                            If (Val(dblAdjustMoney) - SumBgtMoney) = 0 Then
                                ' tmpIdx above -1 means this row repeats a master entry. Every row
                                ' added after tmpIdx is then removed, and this row is not added,
                                ' which leaves the row at tmpIdx in place.
                                If tmpIdx > -1 Then

                                    ' Walks downward so removing a row does not shift the indexes
                                    ' still to visit. Rows added in this call are in the Added
                                    ' state, and Delete on such a row drops it from the table.
                                    ' Example: tmpIdx 9 with rows 10 and 11 added removes 11, then
                                    ' 10.
                                    For delCnt As Integer = myDesigneDT.Rows.Count - 1 To tmpIdx + 1 Step -1

                                        myDesigneDT.Rows(delCnt).Delete()

                                    Next delCnt

                                Else
                                    ' The start date is tested by its text. If it ends in "/01/01",
                                    ' "/1/1", "/1/01" or "/01/1", the row is added. "112/1/1"
                                    ' matches, but "112/1/15" and "112/11/1" do not. Otherwise the
                                    ' row is kept only when the source 動支餘額 is above 0.
                                    If strBDate.EndsWith("/01/01") OrElse strBDate.EndsWith("/1/1") OrElse strBDate.EndsWith("/1/01") OrElse strBDate.EndsWith("/01/1") Then
                                        myDesigneDT.Rows.Add(myDesigneDR)
                                    Else
                                        If Val(mView(DataNo)("動支餘額") & "") > 0 Then
                                            myDesigneDT.Rows.Add(myDesigneDR)
                                        End If

                                    End If
                                End If
                            Else
                                myDesigneDT.Rows.Add(myDesigneDR)
                            End If

                        End If

                        ' After the last detail row of a group, two total rows follow. The first
                        ' covers the window from strBDate to strEDate. The second is cumulative up
                        ' to strEDate.
                        If DataNo = myDT.DefaultView.Count - 1 Then
                            ' The two period queries differ only in one boolean argument, and the
                            ' second is used only for 實支數. Both pass DDLOul.SelectedValue as the
                            ' expense item, or the group's strMyOulCode when none is selected.
                            Dim tmpMonthYearMoneyDT As DataTable = ReportFun.GetPayGroupDT(Nothing, strEDate, strBDate, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(strMyYear), _
                                                     strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), _
                                                     Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                     Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                     CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(strEDate)), Month(CDate(strBDate)), _
                                                     Nothing, True, True, True, True, True, 1, Nothing, _
                                                     3, 0, False, "0", "-1", Nothing, Nothing, _
                                                     Nothing, False, Nothing, Nothing, "1")

                            Dim tmpMonthYearPayMoneyDT As DataTable = ReportFun.GetPayGroupDT(Nothing, strEDate, strBDate, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(strMyYear), _
                                                     strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), _
                                                     Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                     Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                     CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(strEDate)), Month(CDate(strBDate)), _
                                                     Nothing, True, True, True, True, True, 1, Nothing, _
                                                     3, 0, True, "0", "-1", Nothing, Nothing, _
                                                     Nothing, False, Nothing, Nothing, "1")

                            ' The period total takes DataNo n, right after the n detail rows 0 to
                            ' n-1, and repeats the group header fields.
                            myDesigneDR = myDesigneDT.NewRow
                            myDesigneDR("DataGroupNo") = Format(DataID, "00#")
                            myDesigneDR("DataNo") = DataNo + 1
                            myDesigneDR("DataDate") = "中華民國" & strBDate.Split("/")(0) & "年" & strBDate.Split("/")(1) & "月" & strBDate.Split("/")(2) & "日  至 " & strEDate.Split("/")(0) & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日"
                            myDesigneDR("增減調整數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                            myDesigneDR("全年預算數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(0))
                            myDesigneDR("全年簽證數") = myCheckDT.Rows(RowCnt)("會簽數")
                            myDesigneDR("全年可用數") = Val(myDesigneDR("全年預算數") & "") + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                            myDesigneDR("保留標餘款") = myCheckDT.Rows(RowCnt)("標餘款")
                            myDesigneDR("剩餘可用數") = myDesigneDR("全年可用數") - myDesigneDR("全年簽證數") - myDesigneDR("保留標餘款")
                            myDesigneDR("預算來源") = strMyBgtSourceName
                            myDesigneDR("承辦業務") = strMyBizName
                            myDesigneDR("支出性質") = strMyAccKindName
                            myDesigneDR("計畫名稱") = strMyPlanName
                            myDesigneDR("計畫名稱1") = strMyPlanName1
                            myDesigneDR("計畫名稱2") = strMyPlanName2
                            myDesigneDR("計畫名稱3") = strMyPlanName3
                            myDesigneDR("用途別科目") = strMyOulName
                            myDesigneDR("預算單位") = strMyBgtDepName
                            ' The month label is used only when the window is one whole calendar
                            ' month. Example: 112/4/1–112/4/30 gives "本月( 4月 )合計", while
                            ' 112/3/15–112/3/31 gives "本期間合計".
                            If (Year(CDate(strBDate)) = Year(CDate(strEDate)) And Month(CDate(strBDate)) = Month(CDate(strEDate)) And Day(CDate(strBDate)) = 1 And Day(CDate(strEDate)) = System.DateTime.DaysInMonth(Year(CDate(strEDate)), Month(CDate(strEDate)))) Then
                                myDesigneDR("摘要") = "        本月( " & ym & "月 )合計"
                            Else
                                myDesigneDR("摘要") = "        本期間合計"
                            End If
                            ' In total rows the detail columns carry totals. 動支編號 holds 累計分配數,
                            ' 簽證金額 holds 會簽數 plus 標餘款, 決標日期 holds 標餘款, and 動支金額 holds 會簽數. 暫付日期
                            ' holds 累計分配數 less 標餘款 and 會簽數, and 實支日期 holds 繳回款.
                            myDesigneDR("動支編號") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("簽證金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") + Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("決標日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            ' 決標金額 takes 決標數 and 暫付金額 takes 暫付數, both from the first period query.
                            myDesigneDR("決標金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("動支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("暫付日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("暫付金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("實支日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("實支金額") = Format(Val(tmpMonthYearPayMoneyDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""")
                            ' 動支餘額 is 會簽數 less 實支數 and 暫付數, all from the first query, while 實支金額
                            ' above comes from the second. Example: 9000, 5000 and 1000 give
                            ' 3,000.
                            myDesigneDR("動支餘額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                            myDesigneDT.Rows.Add(myDesigneDR)

                            ' The cumulative query passes no start date and -1 as the start month.
                            ' Its sums therefore run from the beginning up to strEDate.
                            tmpMonthYearMoneyDT = ReportFun.GetPayGroupDT(Nothing, strEDate, Nothing, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(strMyYear), _
                                                     strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), _
                                                     Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                     Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                     CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(strEDate)), -1, _
                                                     Nothing, True, True, True, True, True, 1, Nothing, _
                                                     3, 0, False, "0", "-1", Nothing, Nothing, _
                                                     Nothing, False, Nothing, Nothing, "1")
                            myDesigneDR = myDesigneDT.NewRow
                            myDesigneDR("DataGroupNo") = Format(DataID, "00#")
                            ' The cumulative row takes DataNo n+1, the last number in the group.
                            myDesigneDR("DataNo") = DataNo + 2
                            myDesigneDR("DataDate") = "中華民國" & strBDate.Split("/")(0) & "年" & strBDate.Split("/")(1) & "月" & strBDate.Split("/")(2) & "日  至 " & strEDate.Split("/")(0) & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日"
                            myDesigneDR("增減調整數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                            myDesigneDR("全年預算數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(0))
                            myDesigneDR("全年簽證數") = myCheckDT.Rows(RowCnt)("會簽數")
                            myDesigneDR("全年可用數") = Val(myDesigneDR("全年預算數") & "") + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                            myDesigneDR("保留標餘款") = myCheckDT.Rows(RowCnt)("標餘款")
                            myDesigneDR("剩餘可用數") = myDesigneDR("全年可用數") - myDesigneDR("全年簽證數") - myDesigneDR("保留標餘款")
                            myDesigneDR("預算來源") = strMyBgtSourceName
                            myDesigneDR("承辦業務") = strMyBizName
                            myDesigneDR("支出性質") = strMyAccKindName
                            myDesigneDR("計畫名稱") = strMyPlanName
                            myDesigneDR("計畫名稱1") = strMyPlanName1
                            myDesigneDR("計畫名稱2") = strMyPlanName2
                            myDesigneDR("計畫名稱3") = strMyPlanName3
                            myDesigneDR("用途別科目") = strMyOulName
                            myDesigneDR("預算單位") = strMyBgtDepName
                            ' The cumulative label uses the same whole-month test as the period
                            ' label.
                            If (Year(CDate(strBDate)) = Year(CDate(strEDate)) And Month(CDate(strBDate)) = Month(CDate(strEDate)) And Day(CDate(strBDate)) = 1 And Day(CDate(strEDate)) = System.DateTime.DaysInMonth(Year(CDate(strEDate)), Month(CDate(strEDate)))) Then
                                myDesigneDR("摘要") = "        截至本月止累計數 "
                            Else
                                myDesigneDR("摘要") = "        截至本期間止累計數 "
                            End If

                            myDesigneDR("動支編號") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("簽證金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") + Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("決標日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("決標金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("動支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("暫付日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("暫付金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                            myDesigneDR("實支日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                            ' In the cumulative row every column comes from one query, and 實支金額
                            ' ends with a trailing space.
                            myDesigneDR("實支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                            myDesigneDR("動支餘額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                            myDesigneDT.Rows.Add(myDesigneDR)
                        End If

                    Next DataNo
                Else
                    ' A group with no detail rows still gets a new group number and the two total
                    ' rows.
                    myDesigneDR = myDesigneDT.NewRow
                    DataID = DataID + 1
                    ' In this branch a single period query, with the boolean set to True, feeds
                    ' every column of the period row. The detail branch instead takes only 實支數
                    ' from the True query. The codes come from the page-level variables the key
                    ' loop just set.
                    Dim tmpMonthYearMoneyDT As DataTable = ReportFun.GetPayGroupDT(Nothing, strEDate, strBDate, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(strMyYear), _
                                                     strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), _
                                                     Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                     Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                     CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(strEDate)), Month(CDate(strBDate)), _
                                                     Nothing, True, True, True, True, True, 1, Nothing, _
                                                     3, 0, True, "0", "-1", Nothing, Nothing, _
                                                     Nothing, False, Nothing, Nothing, "1")
                    myDesigneDR = myDesigneDT.NewRow
                    myDesigneDR("DataGroupNo") = Format(DataID, "00#")
                    ' With no detail rows, the totals are numbered 1 and 2.
                    myDesigneDR("DataNo") = 1
                    myDesigneDR("DataDate") = "中華民國" & strBDate.Split("/")(0) & "年" & strBDate.Split("/")(1) & "月" & strBDate.Split("/")(2) & "日  至 " & strEDate.Split("/")(0) & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日"
                    myDesigneDR("增減調整數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                    myDesigneDR("全年預算數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(0))
                    myDesigneDR("全年簽證數") = myCheckDT.Rows(RowCnt)("會簽數")
                    myDesigneDR("全年可用數") = Val(myDesigneDR("全年預算數") & "") + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                    myDesigneDR("保留標餘款") = myCheckDT.Rows(RowCnt)("標餘款")
                    myDesigneDR("剩餘可用數") = myDesigneDR("全年可用數") - myDesigneDR("全年簽證數") - myDesigneDR("保留標餘款")
                    myDesigneDR("預算來源") = strMyBgtSourceName
                    myDesigneDR("承辦業務") = strMyBizName
                    myDesigneDR("支出性質") = strMyAccKindName
                    myDesigneDR("計畫名稱") = strMyPlanName
                    myDesigneDR("計畫名稱1") = strMyPlanName1
                    myDesigneDR("計畫名稱2") = strMyPlanName2
                    myDesigneDR("計畫名稱3") = strMyPlanName3
                    myDesigneDR("用途別科目") = strMyOulName
                    myDesigneDR("預算單位") = strMyBgtDepName
                    If (Year(CDate(strBDate)) = Year(CDate(strEDate)) And Month(CDate(strBDate)) = Month(CDate(strEDate)) And Day(CDate(strBDate)) = 1 And Day(CDate(strEDate)) = System.DateTime.DaysInMonth(Year(CDate(strEDate)), Month(CDate(strEDate)))) Then
                        ' Uses the same whole-month test as the detail branch to pick between the
                        ' month label and the period label.
                        myDesigneDR("摘要") = "        本月( " & ym & "月 )合計"
                    Else
                        myDesigneDR("摘要") = "        本期間合計"
                    End If

                    myDesigneDR("動支編號") = Format(tmpMonthYearMoneyDT.Rows(0)("累計分配數"), "#,##0;(#,##0);""")
                    myDesigneDR("簽證金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") + Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("決標日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("決標金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("動支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("暫付日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("暫付金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("實支日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("實支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                    myDesigneDR("動支餘額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                    myDesigneDT.Rows.Add(myDesigneDR)

                    ' Cumulative totals for the empty group. The arguments match the cumulative
                    ' query in the detail branch.
                    tmpMonthYearMoneyDT = ReportFun.GetPayGroupDT(Nothing, strEDate, Nothing, StrFun.atoi(intDefYear), Nothing, StrFun.atoi(strMyYear), _
                                                     strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), _
                                                     Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), _
                                                     Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                     CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, _
                                                     Nothing, Nothing, Nothing, 1, Nothing, Nothing, Month(CDate(strEDate)), -1, _
                                                     Nothing, True, True, True, True, True, 1, Nothing, _
                                                     3, 0, False, "0", "-1", Nothing, Nothing, _
                                                     Nothing, False, Nothing, Nothing, "1")
                    myDesigneDR = myDesigneDT.NewRow
                    myDesigneDR("DataGroupNo") = Format(DataID, "00#")
                    myDesigneDR("DataNo") = 2
                    myDesigneDR("DataDate") = "中華民國" & strBDate.Split("/")(0) & "年" & strBDate.Split("/")(1) & "月" & strBDate.Split("/")(2) & "日  至 " & strEDate.Split("/")(0) & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日"
                    myDesigneDR("增減調整數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                    myDesigneDR("全年預算數") = Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(0))
                    myDesigneDR("全年簽證數") = myCheckDT.Rows(RowCnt)("會簽數")
                    myDesigneDR("全年可用數") = Val(myDesigneDR("全年預算數") & "") + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(1)) + Val(myCheckDT.Rows(RowCnt)("預算金額").split(";")(2))
                    myDesigneDR("保留標餘款") = myCheckDT.Rows(RowCnt)("標餘款")
                    myDesigneDR("剩餘可用數") = myDesigneDR("全年可用數") - myDesigneDR("全年簽證數") - myDesigneDR("保留標餘款")
                    myDesigneDR("預算來源") = strMyBgtSourceName
                    myDesigneDR("承辦業務") = strMyBizName
                    myDesigneDR("支出性質") = strMyAccKindName
                    myDesigneDR("計畫名稱") = strMyPlanName
                    myDesigneDR("計畫名稱1") = strMyPlanName1
                    myDesigneDR("計畫名稱2") = strMyPlanName2
                    myDesigneDR("計畫名稱3") = strMyPlanName3
                    myDesigneDR("用途別科目") = strMyOulName
                    myDesigneDR("預算單位") = strMyBgtDepName
                    If (Year(CDate(strBDate)) = Year(CDate(strEDate)) And Month(CDate(strBDate)) = Month(CDate(strEDate)) And Day(CDate(strBDate)) = 1 And Day(CDate(strEDate)) = System.DateTime.DaysInMonth(Year(CDate(strEDate)), Month(CDate(strEDate)))) Then
                        myDesigneDR("摘要") = "        截至本月止累計數 "
                    Else
                        myDesigneDR("摘要") = "        截至本期間止累計數 "
                    End If

                    myDesigneDR("動支編號") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("簽證金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") + Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("決標日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("決標金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("動支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("暫付日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("累計分配數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("標餘款") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("暫付金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("實支日期") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                    myDesigneDR("實支金額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                    myDesigneDR("動支餘額") = Format(Val(tmpMonthYearMoneyDT.Rows(0)("會簽數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("實支數") & "") - Val(tmpMonthYearMoneyDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                    myDesigneDT.Rows.Add(myDesigneDR)

                End If
                mView = Nothing
            Next
        Next

            ' tmpGroupField is set to DataGroupNo, the column that numbers each group in the
            ' result.
            tmpGroupField = "DataGroupNo"
            returnDT = myDesigneDT
            returnDT.Dispose()
            Return returnDT
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace, after
            ' the Finally block closes the connection.
            Throw

        Finally
            ' Runs on success and on failure, so the connection opened before the loop is always
            ' handed to MsDbFun.CloseConn.
            MsDbFun.CloseConn(oDbConn)
        End Try

    End Function
End Class
