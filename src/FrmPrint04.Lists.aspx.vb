' Fills the business, plan, outlay-item and year drop-downs from database queries and checks that
' a selection ties the request to the user's own unit. When strModFlag is "2", the plan and
' previous-year outlay queries get no department filter, and the business list uses DDLBgtDep.
' Otherwise the business list uses strDefDepNo and the other queries use DDLBgtDep. LoadOulData
' reads DDLPlan's value, so the plan list must be loaded before the outlay list. CheckAllInputData
' returns "OK" or a message to show the user.
Imports System.DateTime
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT

Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page

#Region "功能相關：連結資料庫的方法"

    Private Sub LoadBizData()

        ' The two branches differ only in the department passed to the business query.
        If strModFlag = "2" Then
            SetItems(DDLBiz, BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", _
                                                        intDefYear, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        Else
            SetItems(DDLBiz, BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", _
                                                        intDefYear, strDefDepNo, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        End If

    End Sub
    Private Sub LoadPlanData()

        ' Adds 1911 to the ROC year to get a Gregorian year. The day is capped at that month's
        ' length; for example, intDefYear 112 on 29 February gives DaysInMonth(2023, 2) = 28, so
        ' the date is "2023/2/28".
        Dim dtApplDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Math.Min(Date.Today.Day, Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))

        If strModFlag = "2" Then
            SetItems(DDLPlan, GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, dtApplDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)

        Else
            SetItems(DDLPlan, GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, Nothing, dtApplDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)

        End If
        ' Runs after DDLPlan has been refilled.
        GetProviesPlan()
    End Sub

    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        ' "B" lists only previous-year items. "A" lists only this plan's outlay items. Any other
        ' plan lists both, with the previous-year items appended last.
        Select Case DDLPlan.SelectedValue
            Case "B" '以前年度
                ' The list is cleared so that LoadPreviousOul sees zero items and adds its blank
                ' first entry.
                DDLOul.Items.Clear()
                LoadPreviousOul()

            Case "A" '歷年度滾存數
                Dim IntVerCode As Integer = 0
                Dim strPlanCode As String = ""

                If DDLPlan.SelectedValue <> "" Then
                    Dim strArray() As String
                    ' Plan values take the form "version:plan". Any value that does not split into
                    ' exactly two parts falls back to version 0 and an empty plan code. For
                    ' example, "A" splits into one part, so this branch always queries with 0 and
                    ' "".
                    strArray = DDLPlan.SelectedValue.Split(":"c)
                    If UBound(strArray) = 1 Then
                        IntVerCode = Val(strArray(0))
                        strPlanCode = strArray(1)
                    Else
                        IntVerCode = 0
                        strPlanCode = ""
                    End If
                End If

                Dim dtApplDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Math.Min(Date.Today.Day, Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))

                SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, " & _
                                     "A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                                    IntVerCode, Nothing, strPlanCode, Nothing, dtApplDate, Nothing, ":", True, Nothing, Nothing, Nothing, True), "......", Nothing, False, False)

                ' Preselects the outlay item the caller passes. The lookup key uses intDefYear as
                ' its version when the plan gives none; for example, version 0, year 112 and code
                ' "X" look up "112:X".
                If parOulCode <> Nothing Then
                    DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(IntVerCode = 0, intDefYear & ":" & parOulCode, IntVerCode & ":" & parOulCode), False)
                End If

            Case Else
                Dim IntVerCode As Integer = 0
                Dim strPlanCode As String = ""

                If DDLPlan.SelectedValue <> "" Then
                    Dim strArray() As String
                    strArray = DDLPlan.SelectedValue.Split(":"c)
                    If UBound(strArray) = 1 Then
                        IntVerCode = Val(strArray(0))
                        strPlanCode = strArray(1)
                    Else
                        IntVerCode = 0
                        strPlanCode = ""
                    End If
                End If

                Dim dtApplDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Math.Min(Date.Today.Day, Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))

                SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, " & _
                                     "A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                                    IntVerCode, Nothing, strPlanCode, Nothing, dtApplDate, Nothing, ":", True, Nothing, Nothing, Nothing, True), "......", Nothing, False, False)

                If parOulCode <> Nothing Then
                    DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(IntVerCode = 0, intDefYear & ":" & parOulCode, IntVerCode & ":" & parOulCode), False)
                End If
                ' Previous-year items are appended after the current plan's items, so both sets
                ' appear in one list.
                LoadPreviousOul()
        End Select

    End Sub

    '以前年度科目
    Private Sub LoadPreviousOul()
        Dim dtbYear As DataTable
        Dim ii As Integer
        Dim msgStr As String = " A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "
        If strModFlag = "2" Then
            dtbYear = MsDbFun.GetDbTable(GetLastOulCodeSQL(0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, msgStr, Nothing, 2, False, ":"))
        Else
            dtbYear = MsDbFun.GetDbTable(GetLastOulCodeSQL(0, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing, 0, Nothing, msgStr, Nothing, 2, False, ":"))
        End If
        ' Adds the empty-value "......" entry only when the list is still empty, so it is not
        ' duplicated after SetItems has run.
        If DDLOul.Items.Count = 0 Then
            AddItem(DDLOul.Items, "", "......", -1)
        End If
        For ii = 0 To dtbYear.Rows.Count - 1
            AddItem(DDLOul.Items, dtbYear.Rows(ii).Item(0), dtbYear.Rows(ii).Item(1), -1)
        Next

    End Sub

    Private Sub LoadYearData()

        ' Fills the list only once, so repeated calls never duplicate the year. Its only item is
        ' intDefYear.
        If DDLAcmYear.Items.Count = 0 Then
            Dim objListItem As New ListItem
            objListItem.Value = intDefYear
            objListItem.Text = intDefYear
            DDLAcmYear.Items.Add(objListItem)

        End If

    End Sub

    Private Function CheckAllInputData() As String

        ' This rule applies only when strModFlag is not "2", and only when neither the budget unit
        ' nor the working unit is the user's own unit. In that case, a business must be selected
        ' and it must belong to strDefDepNo in codCtrlDepBiz.
        If strModFlag <> "2" Then
            If Trim(DDLBgtDep.SelectedValue) <> Trim(strDefDepNo) AndAlso _
                Trim(DDLWorkDep.SelectedValue) <> Trim(strDefDepNo) Then
                If DDLBiz.SelectedValue <> "" Then

                    ' A value such as "3:ABC" gives version 3 and business "ABC". Single quotes
                    ' are doubled before being placed in the SQL text.
                    Dim strSQL As String = " Select Distinct dpzDepCode From codCtrlDepBiz Where " & _
                                           "codCodeVer =" & CInt(Val(DDLBiz.SelectedValue.Split(":"c)(0))) & " And dpzBizCode ='" & _
                                           Replace(DDLBiz.SelectedValue.Split(":"c)(1), "'", "''") & "' And dpzDepCode ='" & Replace(strDefDepNo, "'", "''") & "' "
                    Dim strDepCode As String = MsDbFun.GetDbVal(strSQL)
                    ' A missing row may come back as Nothing, which is treated the same as an
                    ' empty result.
                    If If(strDepCode, "") = "" Then
                        Return "因為經費單位、執行單位皆未選取，因此控帳業務別，選擇本組室的業務。"
                    End If
                Else
                    Return "經費單位、執行單位、控帳業務別，其中一項必須選擇本組室。"

                End If
            End If
        End If

        Return "OK"

    End Function

#End Region

End Class
