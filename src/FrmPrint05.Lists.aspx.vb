' Fills the outlay and year drop-downs of a print page and checks its filters before printing.
' LoadOulData branches on DDLPlan: "B" lists only previous-year outlays, while "A" and other
' values query outlays for the code version and name parsed from "version:name". Other values
' match the name as a prefix and then append the previous-year rows through LoadPreviousOul. The
' page fields strModFlag, intDefYear and strDefDepNo steer the queries and checks.
' CheckAllInputData returns "OK" or a message to show the user.
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT

Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Select Case DDLPlan.SelectedValue
            Case "B" '未編列預算
                DDLOul.Items.Clear()
                LoadPreviousOul()
                Exit Sub
            Case "A" '已編列預算
                Dim CodeVer As Integer = 0
                Dim AcmName As String = ""
                Dim strAsOfDate As String
                Dim ss() As String
                ' A value such as "113:ABC" gives CodeVer 113 and AcmName "ABC"; a value without
                ' exactly one colon leaves both at 0 and "".
                If DDLPlan.SelectedValue <> "" Then
                    ss = DDLPlan.SelectedValue.Split(":"c)
                    If UBound(ss) = 1 Then
                        CodeVer = CInt(Val(ss(0)))
                        AcmName = ss(1)
                    Else
                        CodeVer = 0
                        AcmName = ""
                    End If
                End If
                ' The day is clamped to the target month's length, so on 29 February with a
                ' non-leap target year the date ends in "/2/28".
                strAsOfDate = (intDefYear + 1911) & "/" & DateTime.Today.Month & "/" & Math.Min(DateTime.Today.Day, DateTime.DaysInMonth(intDefYear + 1911, DateTime.Today.Month))
                WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", CodeVer, Nothing, AcmName, Nothing, strAsOfDate, Nothing, ":", True, Nothing, Nothing, Nothing, True), "......", Nothing, False, False)
                If parOulCode <> Nothing Then
                    ' Item values have the form "version:code", so with CodeVer 0 the key is built
                    ' from intDefYear; for example, code "X1" with intDefYear 113 gives "113:X1".
                    DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(CodeVer = 0, intDefYear & ":" & parOulCode, CodeVer & ":" & parOulCode), False)
                End If
            Case Else
                Dim CodeVer As Integer = 0
                Dim AcmName As String = ""
                Dim strAsOfDate As String
                If DDLPlan.SelectedValue <> "" Then
                    Dim ss() As String
                    ss = DDLPlan.SelectedValue.Split(":"c)
                    If UBound(ss) = 1 Then
                        CodeVer = CInt(Val(ss(0)))
                        AcmName = ss(1)
                    Else
                        CodeVer = 0
                        AcmName = ""
                    End If
                End If
                strAsOfDate = (intDefYear + 1911) & "/" & DateTime.Today.Month & "/" & Math.Min(DateTime.Today.Day, DateTime.DaysInMonth(intDefYear + 1911, DateTime.Today.Month))
                ' Appends a "%" wildcard to the name, unlike branch "A", which passes the name
                ' exactly.
                WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", CodeVer, Nothing, AcmName & "%", Nothing, strAsOfDate, Nothing, ":", True, Nothing, Nothing, Nothing, True), "......", Nothing, False, False)
                If parOulCode <> Nothing Then
                    DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(CodeVer = 0, intDefYear & ":" & parOulCode, CodeVer & ":" & parOulCode), False)
                End If
                ' Previous-year rows are added after the current-year items and do not replace
                ' them.
                LoadPreviousOul()
        End Select
    End Sub

    Private Sub LoadPreviousOul()
        Dim StrSql, StrField As String
        Dim DTab As DataTable
        Dim intCntRecord As Integer

        StrField = " A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "

        ' In mode "2" the query ignores the budget department; otherwise it is limited to
        ' DDLBgtDep's value.
        If strModFlag = "2" Then '當模式為3 只取疑似錯誤的資料
            StrSql = GetLastOulCodeSQL(0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, StrField, Nothing, 2, False, ":")
            DTab = MsDbFun.GetDbTable(StrSql)
        Else '列印經費單位預算設定資料表
            StrSql = GetLastOulCodeSQL(0, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing, 0, Nothing, StrField, Nothing, 2, False, ":")
            DTab = MsDbFun.GetDbTable(StrSql)
        End If
        ' The placeholder is added only to an empty list, which is the case after branch "B"
        ' clears it.
        If DDLOul.Items.Count = 0 Then
            WebDDListFun.AddItem(DDLOul.Items, "", "......", -1)
        End If

        ' These item values are bare outlay codes without the "version:" prefix used by
        ' current-year items.
        For intCntRecord = 0 To DTab.Rows.Count - 1
            WebDDListFun.AddItem(DDLOul.Items, CStr(DTab.Rows(intCntRecord).Item(0)), CStr(DTab.Rows(intCntRecord).Item(1)), -1)
        Next
    End Sub

    Private Sub LoadYearData()
        ' Runs once; later calls leave the single year item untouched.
        If DDLAcmYear.Items.Count <> 0 Then Exit Sub
        Dim ListItem1 As New ListItem

        ListItem1.Value = CStr(intDefYear)
        ListItem1.Text = CStr(intDefYear)

        DDLAcmYear.Items.Add(ListItem1)
    End Sub

    Private Function CheckAllInputData() As String

        If strModFlag = "2" Then '當模式為3 只取疑似錯誤的資料 不檢查
            Return "OK"
        End If

        ' The business check applies only when neither the budget unit nor the executing unit is
        ' the default department.
        If Trim(DDLBgtDep.SelectedValue) <> Trim(strDefDepNo) AndAlso Trim(DDLWorkDep.SelectedValue) <> Trim(strDefDepNo) Then
            If DDLBiz.SelectedValue <> "" Then
                Dim strDepNos, StrSql As String

                StrSql = " Select Distinct dpzDepCode" & _
                         " From codCtrlDepBiz" & _
                         " Where codCodeVer =" & Val(DDLBiz.SelectedValue.Split(":"c)(0)) & _
                         " And dpzBizCode ='" & Replace(DDLBiz.SelectedValue.Split(":"c)(1), "'", "''") & "'" & _
                         " And dpzDepCode ='" & Replace(strDefDepNo & "", "'", "''") & "' "
                ' Appending "" makes a missing value count as empty, meaning the selected business
                ' is not linked to the default department.
                strDepNos = CStr(MsDbFun.GetDbVal(StrSql))
                If (strDepNos & "") = "" Then
                    Return "因為經費單位、執行單位皆未選取，因此控帳業務別，選擇本組室的業務。"
                End If
            Else
                Return "經費單位、執行單位、控帳業務別，其中一項必須選擇本組室。"
            End If
        End If

        Return "OK"
    End Function

End Class
