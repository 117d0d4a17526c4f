' Builds a budget report from the page's filter controls and sends it to ShowExcelObj.ShowExcel,
' either as a download or as an HTML view. BtnPrint_Click validates the input, normalises the
' dates, then decodes the plan, unit and business drop-downs into the shared fields tmpYear,
' tmpPlanCode, tmpOulCode and tmpBizCode. Later drop-downs can overwrite the year set by earlier
' ones, so their order matters. strRptFlag then picks one ReportsClass query. Two identical
' helpers render a DataTable through an ExcelRpt template, and GetProviesPlan fills DDLPlan,
' including the A and B entries that BtnPrint_Click tests for.
Imports ExcelHelper
Imports ToolsFun
Imports System.Web.UI.WebControls

Partial Class FrmPrint04
    Inherits System.Web.UI.Page


#Region "列印預算控制卡"

    ''' <summary>
    ''' Runs the whole print path in one Try. SQL errors and other errors are shown as page messages
    ''' instead of failing the request.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' CheckAllInputData returns "OK" or a message; any other value is shown to the user and
        ' nothing is queried.
        Dim checkStr As String = CheckAllInputData()
        If checkStr <> "OK" Then
            WebMsgFun.Show(checkStr) : Exit Sub
        End If

        Dim secondTitle As String

        Dim mydt As DataTable
        Dim excelTitle As String
        Dim strMainWhere As String
        Dim ItemsIndex As Integer
        ' Stays -1 unless plan "A" (0) or "B" (1) is chosen, or a bare unit code forces 1; every
        ' report call receives it.
        Dim tmpPlanKind As Integer = -1         'A:全部 B:以前年度

        Try
        '查詢起迄日期
        TBBDate.Text = WebDateFun.StrToDate(TBBDate.Text, 1)
        ' The begin date is formatted only when StrToDate returns a non-empty string, while the
        ' end date below is always formatted.
        If TBBDate.Text <> "" Then TBBDate.Text = WebDateFun.GetDateStr(TBBDate.Text, True, False)
        TBEDate.Text = WebDateFun.StrToDate(TBEDate.Text, 31) '處理日期字串
        TBEDate.Text = WebDateFun.GetDateStr(TBEDate.Text, True, False)

        ' "A" and "B" are the entries GetProviesPlan inserts; any other non-empty value is
        ' "year:code", e.g. "110:P01" gives tmpYear 110 and tmpPlanCode "P01".
        If DDLPlan.SelectedValue = "A" Then
            ' IsNull maps a null acmBgtKind to '0', so rows with no kind fall into the "A"
            ' selection.
            strMainWhere = " IsNull(M.acmBgtKind ,'0') ='0' "
            tmpPlanKind = 0
        ElseIf DDLPlan.SelectedValue = "B" Then
            strMainWhere = " IsNull(M.acmBgtKind ,'0') ='1' "
            tmpPlanKind = 1
        Else
            If DDLPlan.SelectedValue <> "" Then
                tmpYear = CInt(DDLPlan.SelectedValue.Split(":")(0))
                tmpPlanCode = DDLPlan.SelectedValue.Split(":")(1)
            End If
        End If


        ' A colon after the first character means "year:code". The year is taken only under plan
        ' kind 0, and is reset to 0 when no plan is chosen. A value without a colon, or with one
        ' at index 0, is used whole as the unit code.
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                If DDLPlan.SelectedValue = "" Then
                End If
                If tmpPlanKind = 0 Then
                    tmpYear = CInt(DDLOul.SelectedValue.Split(":")(0))
                Else
                    If DDLPlan.SelectedValue = "" Then
                        tmpYear = 0
                    End If
                End If
                tmpOulCode = DDLOul.SelectedValue.Split(":")(1)
            Else
                If DDLPlan.SelectedValue = "" Then
                    ' With no plan chosen, a bare unit code switches the filter to kind '1' as if
                    ' "B" had been picked.
                    strMainWhere = " IsNull(M.acmBgtKind ,'0') ='1' "
                    tmpPlanKind = 1
                End If
                tmpYear = 0
                tmpOulCode = DDLOul.SelectedValue
            End If
        End If

        ' The year is overwritten only under plan kind 0, so with "A" selected the business year
        ' wins over the unit year.
        If DDLBiz.SelectedValue <> "" Then
            If tmpPlanKind = 0 Then
                tmpYear = CInt(DDLBiz.SelectedValue.Split(":")(0))
            End If
            tmpBizCode = DDLBiz.SelectedValue.Split(":")(1)
        End If

        'Get Plan 建表階層
        For ItemsIndex = 0 To CBLPlanLevel.Items.Count - 1
            ' Selected values are joined with " ,", e.g. items "1" and "3" give "1 ,3"; the text
            ' is appended to whatever strPlanLevel already holds.
            If CBLPlanLevel.Items(ItemsIndex).Selected = True Then
                If Trim(strPlanLevel) <> "" Then strPlanLevel += " ,"
                strPlanLevel += CBLPlanLevel.Items(ItemsIndex).Value
            End If
        Next ItemsIndex

        'Get Oul 建表階層
        For ItemsIndex = 0 To CBLOulLevel.Items.Count - 1
            ' Joined with the same " ," separator as the plan levels.
            If CBLOulLevel.Items(ItemsIndex).Selected = True Then
                If Trim(strOulLevel) <> "" Then strOulLevel += " ,"
                strOulLevel += CBLOulLevel.Items(ItemsIndex).Value
            End If
        Next ItemsIndex

        'Detail 群組
        If CBPlanKind.Checked Or CBOulKind.Checked Then
            ' Appends "門" to the group string unless it is already present, e.g. "辦" becomes "辦門".
            ' An empty string makes the loop run zero times, so nothing is appended.
            For i As Integer = 1 To TBGroupFiled.Value.Length
                If Mid(TBGroupFiled.Value, i, 1) = "門" Then Exit For
                If i = TBGroupFiled.Value.Length Then
                    TBGroupFiled.Value += "門"
                End If
            Next
        End If

        ' Each report flag calls its own ReportsClass method; "100" and "101" both use ShowRpt100.
        If strRptFlag = "1" Then
            mydt = ReportsClass.ShowRpt01(
                TBGroupFiled.Value, _
                TBEDate.Text, _
                TBBDate.Text, _
                ToolsFun.StrFun.atoi(DDLAcmYear.SelectedValue), _
                Nothing, _
                ToolsFun.StrFun.atoi(tmpYear), _
                DDLBgtSource.SelectedValue, _
                DDLAccKind.SelectedValue, _
                DDLBgtDep.SelectedValue, _
                DDLWorkDep.SelectedValue, _
                tmpBizCode, _
                tmpPlanCode, _
                tmpOulCode, _
                Trim(TBStaffName.Text), _
                Trim(TBMemo.Text), _
                Trim(TBPayName.Text), _
                Trim(TBacmWordNum.Text), _
                Trim(TBCaseNo.Text), _
                CBBidMoney.Checked, _
                CBBidLeft.Checked, _
                CBOffSetLeft.Checked, _
                CBCloseLeft.Checked, _
                Nothing, _
                strPlanLevel, _
                strOulLevel, _
                1, _
                Nothing, _
                Nothing, _
                -1, _
                -1, _
                strMainWhere, _
                True, True, True, True, True, _
                IIf(CBShowLevel.Checked, 1, 0), _
                Nothing, _
                3, _
                Val(TBMaxRec.Text), False, _
                IIf(CBMonthly.Checked, True, False), _
                IIf(CBDownLoad.Checked, True, False), _
                IIf(CBAccNo.Checked, "1", "0"), _
                tmpPlanKind, _
                CBReload.Checked, _
                IIf(CBOrderFlag.Checked, "1", "0"), _
                IIf(CBOrderFlag.Checked, "動支資料明細表", "預算控制備查簿"), _
                Nothing, _
                "0", _
                Nothing)
            ' tmpGroupField is set only for flags "1" and "100"; for "2" and "101" it keeps its
            ' previous value.
            tmpGroupField = "DataGroupNo"
        ElseIf strRptFlag = "2" Then
            ' Report 2 takes intDefYear as its year argument and passes tmpYear both raw and
            ' through atoi, with the begin date left out.
            mydt = ReportsClass.ShowRpt02(TBGroupFiled.Value, _
            TBEDate.Text, _
            Nothing, _
            ToolsFun.StrFun.atoi(intDefYear), _
            tmpYear, _
            ToolsFun.StrFun.atoi(tmpYear), _
            DDLBgtSource.SelectedValue, _
            DDLAccKind.SelectedValue, _
            DDLBgtDep.SelectedValue, _
            DDLWorkDep.SelectedValue, _
            tmpBizCode, _
            tmpPlanCode, _
            tmpOulCode, _
            Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
            CBBidMoney.Checked, CBBidLeft.Checked, _
            CBOffSetLeft.Checked, CBCloseLeft.Checked, _
            Nothing, _
            strPlanLevel, _
            strOulLevel, _
            2, _
            secondTitle, Nothing, _
            -1, _
            -1, _
            strMainWhere, _
            True, True, True, True, True, _
            IIf(CBShowLevel.Checked, 1, 0), _
            Nothing, _
            3, _
            Val(TBMaxRec.Text), _
            True, _
            IIf(CBAccNo.Checked, "1", "0"), _
            tmpPlanKind, _
            CBReload.Checked, _
            Nothing, _
            Nothing, _
            "1")

        ElseIf strRptFlag = "100" Then
            ' ParentPage is assigned only before report 100, not before report 101.
            ReportsClass.ParentPage = Me
            mydt = ReportsClass.ShowRpt100(
                TBGroupFiled.Value, _
                TBEDate.Text, _
                TBBDate.Text, _
                ToolsFun.StrFun.atoi(DDLAcmYear.SelectedValue), _
                Nothing, _
                ToolsFun.StrFun.atoi(tmpYear), _
                DDLBgtSource.SelectedValue, _
                DDLAccKind.SelectedValue, _
                DDLBgtDep.SelectedValue, _
                DDLWorkDep.SelectedValue, _
                tmpBizCode, _
                tmpPlanCode, _
                tmpOulCode, _
                Trim(TBStaffName.Text), _
                Trim(TBMemo.Text), _
                Trim(TBPayName.Text), _
                Trim(TBacmWordNum.Text), _
                Trim(TBCaseNo.Text), _
                CBBidMoney.Checked, _
                CBBidLeft.Checked, _
                CBOffSetLeft.Checked, _
                CBCloseLeft.Checked, _
                Nothing, _
                strPlanLevel, _
                strOulLevel, _
                1, _
                Nothing, _
                Nothing, _
                -1, _
                -1, _
                strMainWhere, _
                True, True, True, True, True, _
                IIf(CBShowLevel.Checked, 1, 0), _
                Nothing, _
                3, _
                Val(TBMaxRec.Text), False, _
                IIf(CBMonthly.Checked, True, False), _
                IIf(CBDownLoad.Checked, True, False), _
                IIf(CBAccNo.Checked, "1", "0"), _
                tmpPlanKind, _
                CBReload.Checked, _
                "1", _
                "動支資料明細表", _
                Nothing)
            tmpGroupField = "DataGroupNo"
        ElseIf strRptFlag = "101" Then
            ' Differs from flag "100" only in that CBOrderFlag picks the order flag and title, as
            ' in report 1.
            mydt = ReportsClass.ShowRpt100(
                TBGroupFiled.Value, _
                TBEDate.Text, _
                TBBDate.Text, _
                ToolsFun.StrFun.atoi(DDLAcmYear.SelectedValue), _
                Nothing, _
                ToolsFun.StrFun.atoi(tmpYear), _
                DDLBgtSource.SelectedValue, _
                DDLAccKind.SelectedValue, _
                DDLBgtDep.SelectedValue, _
                DDLWorkDep.SelectedValue, _
                tmpBizCode, _
                tmpPlanCode, _
                tmpOulCode, _
                Trim(TBStaffName.Text), _
                Trim(TBMemo.Text), _
                Trim(TBPayName.Text), _
                Trim(TBacmWordNum.Text), _
                Trim(TBCaseNo.Text), _
                CBBidMoney.Checked, _
                CBBidLeft.Checked, _
                CBOffSetLeft.Checked, _
                CBCloseLeft.Checked, _
                Nothing, _
                strPlanLevel, _
                strOulLevel, _
                1, _
                Nothing, _
                Nothing, _
                -1, _
                -1, _
                strMainWhere, _
                True, True, True, True, True, _
                IIf(CBShowLevel.Checked, 1, 0), _
                Nothing, _
                3, _
                Val(TBMaxRec.Text), False, _
                IIf(CBMonthly.Checked, True, False), _
                IIf(CBDownLoad.Checked, True, False), _
                IIf(CBAccNo.Checked, "1", "0"), _
                tmpPlanKind, _
                CBReload.Checked, _
                IIf(CBOrderFlag.Checked, "1", "0"), _
                IIf(CBOrderFlag.Checked, "動支資料明細表", "預算控制備查簿"), _
                Nothing)
        End If

        ' An empty result gets one blank row, so ShowExcel always receives at least one row.
        If mydt.Rows.Count = 0 Then '無資料
            Dim row As DataRow = mydt.NewRow
            mydt.Rows.Add(row)
        End If

        If CBDownLoad.Checked Then
            If Val(strRptFlag) = 2 Then
                ' A group string containing "辦" switches report 2 to the Report02-1.xls template,
                ' grouped by tmpGroupField.
                If TBGroupFiled.Value.IndexOf("辦") >= 0 Then
                    ShowExcelObj.ShowExcel(mydt, "Report02-1.xls", tmpGroupField, True, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
                Else
                    ' Format(Val("2"), "0#") yields "02", giving Report02.xls; flag "100" yields
                    ' "Report100.xls".
                    ShowExcelObj.ShowExcel(mydt, "Report" & Format(Val(strRptFlag), "0#") & ".xls", _
                        Nothing, True, excelTitle, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
                End If
            Else
                ' Holds a padded copy of 動支編號 so that a text sort gives numeric order.
                mydt.Columns.Add("SortField")

                For Each dr As DataRow In mydt.Rows
                    Dim value As String = dr("動支編號").ToString
                    Dim values As String() = value.Split("-"c)
                    ' Only five-part numbers are padded, e.g. "A-1-22-3-4" becomes
                    ' "A-001-022-003-004"; other values are copied unchanged. A non-numeric part
                    ' throws FormatException, which the general Catch shows.
                    If values.Length = 5 Then
                        value = String.Format("{0}-{1}-{2}-{3}-{4}", values(0), Int32.Parse(values(1)).ToString("000"), Int32.Parse(values(2)).ToString("000"), Int32.Parse(values(3)).ToString("000"), Int32.Parse(values(4)).ToString("000"))
                    End If
                    dr("SortField") = value
                Next
                ' ToTable returns a sorted copy that replaces mydt; the SortField column stays in
                ' the exported table.
                mydt.DefaultView.Sort = "SortField"
                mydt = mydt.DefaultView.ToTable()
                ShowExcelObj.ShowExcel(mydt, "Report" & Format(Val(strRptFlag), "0#") & ".xls", tmpGroupField, True, excelTitle, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            End If
        Else '檢視報表
            ' The view path makes the same template choice as the download path, but passes False
            ' as the download flag.
            If Val(strRptFlag) = 2 And TBGroupFiled.Value.IndexOf("辦") >= 0 Then
                ShowExcelObj.ShowExcel(mydt, "Report02-1.xls", tmpGroupField, False, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            Else
                ShowExcelObj.ShowExcel(mydt, "Report" & Format(Val(strRptFlag), "0#") & ".xls", _
                    tmpGroupField, False, excelTitle, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            End If
        End If

        Catch Sqlerr As SqlClient.SqlException
            ' SQL Server error 208 is "invalid object name". When the name contains "'_T", a note
            ' is added that the period data was changed and the report should be printed again.
            If Sqlerr.Number = 208 AndAlso Sqlerr.Message.IndexOf("'_T") > 0 Then
                WebMsgFun.Show(Sqlerr.Message() & vbNewLine & "統計期間資料以被更動，請重新列印。")
            Else
                WebMsgFun.Show(Sqlerr.Message)
            End If
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            WebMsgFun.Show(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Renders parObjDT through an ExcelRpt template into the report folder. parDownLoadFlag picks
    ''' the Excel template and output, or the HTML template and "HTML" output.
    ''' </summary>
    Private Sub showExcel(ByVal parObjDT As DataTable, ByVal parRptName As String, Optional ByVal parGroupField As String = Nothing, Optional ByVal parDownLoadFlag As Boolean = True, Optional ByVal parSortField As String = Nothing)
        Dim localExcel As New ExcelRpt
        Dim filePath As String = System.Configuration.ConfigurationSettings.AppSettings("ReportPath")

        ' Appending "" makes both Nothing and an empty setting fall back to a TempReport folder
        ' beside the page.
        If filePath & "" = "" Then
            filePath = Server.MapPath("./") & "TempReport\"
        Else
            filePath = Server.MapPath(filePath)
        End If

        If System.IO.Directory.Exists(filePath) = False Then
            System.IO.Directory.CreateDirectory(filePath)
        End If
        ' Guarantees a trailing backslash, because OutputFilePath is used as a folder prefix.
        If Right(Trim(filePath), 1) <> "\" Then
            filePath = Trim(filePath) & "\"
        End If

        With localExcel
            If parDownLoadFlag Then     '匯出Excel
                .OpenExcel(Server.MapPath("./") & "Templates\Excel\" & parRptName)
                .OutputFilePath = filePath
                ' VB compares a string with Nothing as an empty string, so "" also leaves
                ' DataGroupField unset.
                If parGroupField <> Nothing Then .DataGroupField = parGroupField
                .DataTableToExcel(parObjDT, 1, parSortField)
                ' The Excel branch removes sheet 2 only when it exists, while the HTML branch
                ' below removes it unconditionally.
                If .WorkSheetCount >= 2 Then .DeleteWorkSheet(2)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile()
            Else     '檢視報表及匯出(純HTML)
                ' HTML templates carry an "Html" prefix, e.g. "Report01.xls" opens
                ' Templates\Html\HtmlReport01.xls.
                .OpenExcel(Server.MapPath("./") & "Templates\Html\Html" & parRptName)
                .OutputFilePath = filePath
                If parGroupField <> Nothing Then .DataGroupField = parGroupField
                .DataTableToExcel(parObjDT, 1, parSortField)
                .DeleteWorkSheet(2)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile("HTML")
            End If
        End With

        localExcel = Nothing
    End Sub


    ''' <summary>
    ''' Follows exactly the same steps as showExcel: resolve and create the folder, open the
    ''' template, fill it, drop sheet 2, and output.
    ''' </summary>
    Private Sub showExcelV1(ByVal parObjDT As DataTable, ByVal parRptName As String, Optional ByVal parGroupField As String = Nothing, Optional ByVal parDownLoadFlag As Boolean = True, Optional ByVal parSortField As String = Nothing)
        Dim localExcel As New ExcelRpt
        Dim filePath As String = System.Configuration.ConfigurationSettings.AppSettings("ReportPath")

        If filePath & "" = "" Then
            filePath = Server.MapPath("./") & "TempReport\"
        Else
            filePath = Server.MapPath(filePath)
        End If

        If System.IO.Directory.Exists(filePath) = False Then
            System.IO.Directory.CreateDirectory(filePath)
        End If
        If Right(Trim(filePath), 1) <> "\" Then
            filePath = Trim(filePath) & "\"
        End If

        With localExcel
            If parDownLoadFlag Then     '匯出Excel
                .OpenExcel(Server.MapPath("./") & "Templates\Excel\" & parRptName)
                .OutputFilePath = filePath
                If parGroupField <> Nothing Then .DataGroupField = parGroupField
                .DataTableToExcel(parObjDT, 1, parSortField)
                If .WorkSheetCount >= 2 Then .DeleteWorkSheet(2)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile()
            Else     '檢視報表及匯出(純HTML)
                .OpenExcel(Server.MapPath("./") & "Templates\Html\Html" & parRptName)
                .OutputFilePath = filePath
                If parGroupField <> Nothing Then .DataGroupField = parGroupField
                .DataTableToExcel(parObjDT, 1, parSortField)
                .DeleteWorkSheet(2)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile("HTML")
            End If
        End With

        localExcel = Nothing
    End Sub

#End Region


#Region "Controls 初值預設設定程序"

    '取得計畫
    Private Sub GetProviesPlan()
        Dim mySql As String
        Dim mydt As DataTable
        Dim i As Integer
        ' Flag "2" builds the plan list without a department filter; otherwise
        ' DDLBgtDep.SelectedValue restricts it.
        If strModFlag = "2" Then
            mySql = GetLastPlanCodeSQL(0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, _
                                          Nothing, Nothing, Nothing, 2, False, ":")
            mydt = ToolsFun.MsDbFun.GetDbTable(mySql)
        Else
            mySql = GetLastPlanCodeSQL(0, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing, 0, _
                                           Nothing, Nothing, Nothing, 2, False, ":")
            mydt = ToolsFun.MsDbFun.GetDbTable(mySql)
        End If
        For i = 0 To mydt.Rows.Count - 1
            ' Each row's first two columns go to AddItem, in order.
            ToolsFun.WebDDListFun.AddItem(DDLPlan.Items, mydt.Rows(i)(0), mydt.Rows(i)(1), -1)
        Next
        ' Reports 1 and 2 get "A" and "B" at positions 1 and 2, matching the branches in
        ' BtnPrint_Click. Insert at index 1 requires DDLPlan to already hold at least one item.
        If strRptFlag = "1" Or strRptFlag = "2" Then
            Dim mylitem As New ListItem
            mylitem.Value = "A"
            mylitem.Text = "全部(本年度)"
            DDLPlan.Items.Insert(1, mylitem)
            mylitem = New ListItem
            mylitem.Value = "B"
            mylitem.Text = "全部(以前年度)"
            DDLPlan.Items.Insert(2, mylitem)
        End If
    End Sub

    Private Sub GetProviesOul()   '預算科目

    End Sub

#End Region


End Class
