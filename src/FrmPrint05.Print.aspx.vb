Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.CookieFun
Imports ToolsFun.StrFun
Imports ToolsFun
Imports ToolsFun.ChtMoneyFun
Imports ExcelHelper
Imports ExcelHelper.ShowExcelObj

Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on print. CheckAllInputData gates the request. The dropdowns then fill tmpYear,
    ''' tmpPlanCode, tmpOulCode and tmpBizCode, and a WHERE fragment and a payment list are built.
    ''' strRptFlag picks the ShowRpt call, and ShowExcel outputs the table it returns. For a flag
    ''' with no branch here, tb stays Nothing and the Rows access raises an error, which the general
    ''' Catch shows.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim ErrMsg As String
        Dim strMsg As String
        Dim tb As DataTable

        ' CheckAllInputData returns the literal "OK" on success. Any other string is shown as the
        ' message and nothing is printed.
        ErrMsg = CheckAllInputData()
        If ErrMsg <> "OK" Then
            Show(ErrMsg)
            Exit Sub
        End If

        ' Errors from here on are shown as messages. A ThreadAbortException is excluded by the
        ' When filter, so it passes on uncaught.
        Try
        '決算檢核
        Dim AuditKind As Integer = -1
        ' The begin date may end up blank and is then left blank. The end date always goes through
        ' CDate, so a blank or invalid end date raises an error that the general Catch shows.
        TBBDate.Text = StrToDate(TBBDate.Text, 1)
        If TBBDate.Text <> "" Then
            TBBDate.Text = GetDateStr(CDate(TBBDate.Text), True)
        End If
        TBEDate.Text = StrToDate(TBEDate.Text, 31)
        TBEDate.Text = GetDateStr(CDate(TBEDate.Text), True)

        Dim i, j As Integer
        Dim strPayment As String
        Dim strWhere As String
        ' Plan "A" filters acmBgtKind '0' with AuditKind 0, and plan "B" filters acmBgtKind '1'
        ' with AuditKind 1. Any other value is "year:planCode". For example, "112:A01" gives
        ' tmpYear "112" and tmpPlanCode "A01", and AuditKind stays -1.
        If DDLPlan.SelectedValue = "A" Then
            strWhere = " IsNull(M.acmBgtKind ,'0') ='0' "
            AuditKind = 0
        ElseIf DDLPlan.SelectedValue = "B" Then
            strWhere = " IsNull(M.acmBgtKind ,'0') ='1' "
            AuditKind = 1
        ElseIf DDLPlan.SelectedValue <> "" Then
            tmpYear = DDLPlan.SelectedValue.Split(":")(0)
            tmpPlanCode = DDLPlan.SelectedValue.Split(CChar(":"))(1)
        End If

        ' A value with a colon is a current-year outlay "version:code". Under plan "A" its version
        ' becomes tmpYear. A value without a colon comes from LoadPreviousOul as a bare code, so
        ' the year is 0. With no plan chosen, it also switches the filter to earlier-year data
        ' (AuditKind 1).
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then

                If DDLPlan.SelectedValue = "" Then
                End If
                If AuditKind = 0 Then
                    tmpYear = DDLOul.SelectedValue.Split(":")(0)
                Else
                    If DDLPlan.SelectedValue = "" Then
                        tmpYear = 0
                    End If
                End If
                ' For example, "112:5010" gives tmpOulCode "5010", and under plan "A" tmpYear
                ' "112".
                tmpOulCode = DDLOul.SelectedValue.Split(CChar(":"))(1)
            Else
                If DDLPlan.SelectedValue = "" Then
                    strWhere = " IsNull(M.acmBgtKind ,'0') ='1' "
                    AuditKind = 1
                End If

                tmpYear = 0
                tmpOulCode = DDLOul.SelectedValue
            End If
        End If

        ' The business item's version replaces tmpYear only under plan "A". Its code part is
        ' always taken, so the value must contain a colon.
        If DDLBiz.SelectedValue <> "" Then

            If AuditKind = 0 Then
                tmpYear = DDLBiz.SelectedValue.Split(":")(0)
            End If
            tmpBizCode = DDLBiz.SelectedValue.Split(CChar(":"))(1)
        End If


        '計畫級數
        For i = 0 To CBLPlanLevel.Items.Count - 1
            ' Checked values are joined with " ,". If strPlanLevel starts empty, checked items 2
            ' and 3 give "2 ,3".
            If CBLPlanLevel.Items(i).Selected = True Then
                If Trim(strPlanLevel) <> "" Then
                    strPlanLevel += " ,"
                End If
                strPlanLevel += CBLPlanLevel.Items(i).Value
            End If
        Next
        '機關級數
        For i = 0 To CBLOulLevel.Items.Count - 1
            ' Same joining as the plan levels, into strOulLevel.
            If CBLOulLevel.Items(i).Selected = True Then
                If Trim(strOulLevel) <> "" Then
                    strOulLevel += " ,"
                End If
                strOulLevel += CBLOulLevel.Items(i).Value
            End If
        Next
        '顯示類別
        If CBPlanKind.Checked Or CBOulKind.Checked Then
            ' If either kind box is checked, "門" must be in the group string. The loop stops when
            ' it finds it, and appends it on the last character otherwise. An empty group string
            ' skips the loop, so nothing is appended.
            For j = 1 To TBGroupFiled.Value.Length
                If Mid(TBGroupFiled.Value, j, 1) = "門" Then
                    Exit For
                Else
                    If j = TBGroupFiled.Value.Length Then
                        TBGroupFiled.Value += "門"
                    End If
                End If
            Next
        End If

        ' DDLVisa "0" adds "10,11" and "1" adds "1". DDLPay "0" adds "60,70" and "1" adds "6,7".
        ' Other values add nothing. With both set to "0" the result is "10,11, 60,70".
        strPayment = ""
        Select Case DDLVisa.SelectedValue
            Case "0"
                If strPayment <> "" Then
                    strPayment += ", "
                End If
                strPayment += "10,11"
            Case "1"
                If strPayment <> "" Then
                    strPayment += ", "
                End If
                strPayment += "1"
        End Select
        Select Case DDLPay.SelectedValue
            Case "0"
                If strPayment <> "" Then
                    strPayment += ", "
                End If
                strPayment += "60,70"
            Case "1"
                If strPayment <> "" Then
                    strPayment += ", "
                End If
                strPayment += "6,7"
        End Select


        Dim ShowWhere As String = ""
        Dim strPlanCode As String = ""
        ' Each selected plan other than "A" or "B" adds a prefix match, and the matches are joined
        ' by Or. "112:A01" gives "( EV.acvPlanCode Like 'A01%' AND EV.acvOutlayYear= 112 )".
        ' Quotes are doubled inside the literal.
        For Each tmpLi As ListItem In DDLPlan.Items
            If tmpLi.Selected = True Then
                If tmpLi.Value = "A" Then
                ElseIf tmpLi.Value = "B" Then
                Else

                    If strPlanCode <> Nothing Then
                        strPlanCode += " Or "
                    End If

                    If tmpLi.Value.IndexOf(":") >= 0 Then
                        strPlanCode += "( EV.acvPlanCode Like '" & tmpLi.Value.Split(CChar(":"))(1).Replace("'", "''") & "%' AND EV.acvOutlayYear= " & Val(tmpLi.Value.Split(CChar(":"))(0)) & " )"
                    Else
                        strPlanCode += " EV.acvPlanCode Like '" & tmpLi.Value.Replace("'", "''") & "%' "
                    End If

                End If
            End If
        Next

        ' The Or group is parenthesised so it stays intact when ANDed after the acmBgtKind
        ' condition.
        If strPlanCode <> Nothing Then

            strPlanCode = " ( " + strPlanCode + ") "
            If strWhere <> Nothing Then
                strWhere += " And " + strPlanCode
            Else
                strWhere += strPlanCode
            End If
        End If

        ' Reports 1, 2 and 60 also get the plan filter in ShowWhere, with the EV columns renamed
        ' to the B.bgt columns.
        If strRptFlag = "1" Then
            If strPlanCode <> Nothing Then
                ShowWhere += " And " + strPlanCode.Replace("EV.acvPlanCode", "B.bgtPlanCode").Replace("EV.acvOutlayYear", "B.bgtOutlayYear")
            End If
            '動支資料明細表
            tb = ReportsClass.ShowRpt01(TBGroupFiled.Value, TBEDate.Text, TBBDate.Text, StrFun.atoi(DDLAcmYear.SelectedValue), _
                                                   Nothing, StrFun.atoi(tmpYear), DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, _
                                                   DDLWorkDep.SelectedValue, tmpBizCode, Nothing, tmpOulCode, _
                                                   Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                   CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, strPlanLevel, strOulLevel, 1, _
                                                   Nothing, Nothing, -1, -1, strWhere, True, True, True, True, True, _
                                                   IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, Val(TBMaxRec.Text), False, _
                                                   Me.CBMonthly.Checked, CBDownLoad.Checked, IIf(Me.CBAccNo.Checked, "1", "0"), AuditKind, False, IIf(Me.CBOrderFlag.Checked, "1", "0"), IIf(Me.CBOrderFlag.Checked, "動支資料明細表", "預算控制備查簿"), strPayment, IIf(Me.CBMemoType.Checked, "1", "0"), ShowWhere)

            ' tmpGroupField names the grouping column that ShowExcel receives. Only reports 1 and
            ' 100 set it here.
            tmpGroupField = "DataGroupNo"
        ElseIf strRptFlag = "2" OrElse strRptFlag = "60" Then
            '付款控制
            If strPlanCode <> Nothing Then
                ShowWhere += " And " + strPlanCode.Replace("EV.acvPlanCode", "B.bgtPlanCode").Replace("EV.acvOutlayYear", "B.bgtOutlayYear")
            End If

            Dim tmpAcmYear As String
            tb = ReportsClass.ShowRpt02(TBGroupFiled.Value, TBEDate.Text, Nothing, StrFun.atoi(intDefYear), CStr(tmpYear), StrFun.atoi(tmpYear), DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, _
                                                       DDLWorkDep.SelectedValue, tmpBizCode, Nothing, tmpOulCode, _
                                                       Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                       CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, strPlanLevel, strOulLevel, 2, _
                                                       tmpAcmYear, Nothing, -1, -1, strWhere, True, True, True, True, True, _
                                                       IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, Val(TBMaxRec.Text), True, _
                                                       IIf(CBAccNo.Checked, "1", "0"), AuditKind, False, strPayment, ShowWhere, Me.ddltsbIsAudit.SelectedValue)


        ElseIf strRptFlag = "100" Then
            '動支資料明細表(不含轉列預算)

            tb = ReportsClass.ShowRpt100(TBGroupFiled.Value, TBEDate.Text, TBBDate.Text, StrFun.atoi(DDLAcmYear.SelectedValue), _
                                                   Nothing, StrFun.atoi(tmpYear), DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, _
                                                   DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, tmpOulCode, _
                                                   Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                   CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, strPlanLevel, strOulLevel, 1, _
                                                   Nothing, Nothing, -1, -1, strWhere, True, True, True, True, True, _
                                                   IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, Val(TBMaxRec.Text), False, _
                                                   Me.CBMonthly.Checked, CBDownLoad.Checked, IIf(Me.CBAccNo.Checked, "1", "0"), AuditKind, False, IIf(Me.CBOrderFlag.Checked, "1", "0"), IIf(Me.CBOrderFlag.Checked, "動支資料明細表", "預算控制備查簿"), strPayment)
            tmpGroupField = "DataGroupNo"
        ElseIf strRptFlag = "101" Then
            '動支資料明細表-工讀人員薪資(不含轉列預算)

            tb = ReportsClass.ShowRpt100(TBGroupFiled.Value, TBEDate.Text, TBBDate.Text, StrFun.atoi(DDLAcmYear.SelectedValue), _
                                                   Nothing, StrFun.atoi(tmpYear), DDLBgtSource.SelectedValue, DDLAccKind.SelectedValue, DDLBgtDep.SelectedValue, _
                                                   DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, tmpOulCode, _
                                                   Trim(TBStaffName.Text), Trim(TBMemo.Text), Trim(TBPayName.Text), Trim(TBacmWordNum.Text), Trim(TBCaseNo.Text), _
                                                   CBBidMoney.Checked, CBBidLeft.Checked, CBOffSetLeft.Checked, CBCloseLeft.Checked, Nothing, strPlanLevel, strOulLevel, 1, _
                                                   Nothing, Nothing, -1, -1, strWhere, True, True, True, True, True, _
                                                   IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, Val(TBMaxRec.Text), False, _
                                                   Me.CBMonthly.Checked, CBDownLoad.Checked, IIf(Me.CBAccNo.Checked, "1", "0"), AuditKind, False, IIf(Me.CBOrderFlag.Checked, "1", "0"), IIf(Me.CBOrderFlag.Checked, "動支資料明細表", "預算控制備查簿"), strPayment)
        End If

        ' An empty result gets one blank row, so ShowExcel always receives at least one row.
        If tb.Rows.Count = 0 Then
            Dim newrow As DataRow
            newrow = tb.NewRow()
            tb.Rows.Add(newrow)
        End If

        '加入Excel 呈現
        If CBDownLoad.Checked = True Then
            ' Format with "0#" pads the flag to two digits: "1" gives "Report01" and "100" gives
            ' "Report100". Val(strRptFlag) = 2 matches flag "2" only, not "60". With "辦" in the
            ' group string it uses the "Report02-1" file name instead.
            If Val(strRptFlag) = 2 Then
                If TBGroupFiled.Value.IndexOf("辦") >= 0 Then

                    ShowExcel(tb, "Report02-1" & strrptName & ".xls", tmpGroupField, True)
                Else

                    ShowExcel(tb, "Report" & Format(Val(strRptFlag), "0#") & strrptName & ".xls", , True, strMsg)
                End If
            Else
                ShowExcel(tb, "Report" & Format(Val(strRptFlag), "0#") & strrptName & ".xls", tmpGroupField, True, strMsg)
            End If
        Else
            If Val(strRptFlag) = 2 And TBGroupFiled.Value.IndexOf("辦") >= 0 Then

                ShowExcel(tb, "Report02-1" & strrptName & ".xls", tmpGroupField, False)
            Else

                ShowExcel(tb, "Report" & Format(Val(strRptFlag), "0#") & strrptName & ".xls", tmpGroupField, False, strMsg)
            End If
        End If

        Catch ex As SqlException
            ' SQL Server error 208 is an invalid object name. When the message names an object
            ' starting with "_T", a notice to print again is added.
            If ex.Number = 208 AndAlso ex.Message.IndexOf("'_T") > 0 Then
                Show(ex.Message & vbCrLf & "統計期間資料以被更動，請重新列印。")
            Else
                Show(ex.Message)
            End If
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' LoadPlanData calls this after binding DDLPlan, so these earlier-year plans follow the bound
    ''' plans. Their values use the same ":" separator that BtnPrint_Click splits on.
    ''' </summary>
    Private Sub GetProviesPlan()
        Dim tb As DataTable
        Dim i As Integer
        '設定計畫
        If strModFlag = "2" Then
            tb = GetDbTable(GetLastPlanCodeSQL(0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, 2, False, ":"))
        Else
            tb = GetDbTable(GetLastPlanCodeSQL(0, Me.DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, 2, False, ":"))
        End If
        For i = 0 To tb.Rows.Count - 1
            AddItem(Me.DDLPlan.Items, tb.Rows(i).Item(0), tb.Rows(i).Item(1))
        Next

        ' Reports 1, 2 and 60 get the "A" and "B" entries that BtnPrint_Click and LoadOulData test
        ' for. Inserting them at index 1 and 2 keeps the list's first item on top, and the insert
        ' needs that item to exist.
        If strRptFlag = "1" Or strRptFlag = "2" OrElse strRptFlag = "60" Then
            Dim li As New ListItem
            li.Value = "A"
            li.Text = "全部(本年度)"
            Me.DDLPlan.Items.Insert(1, li)
            li = New ListItem
            li.Value = "B"
            li.Text = "全部(以前年度)"
            Me.DDLPlan.Items.Insert(2, li)
        End If
    End Sub
End Class
