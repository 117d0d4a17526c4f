' Builds a budget-control report page: the user picks a year, departments, funding source, account
' kind, business, plan, outlay, levels and dates, and the page produces one of several Excel or
' HTML reports. Page_Load checks the session and the menu's rights, then parses the menu's mode
' string into page fields such as strRptFlag, strModFlag and strGroupValue. On the first load it
' fills the dropdowns in a fixed order (business, then plan, then outlay), because each list reads
' the selection made before it. On every load it sets the ShowFlag styles. BtnPrint_Click
' validates through CheckAllInputData, turns the "year:code" dropdown values into the tmp fields,
' sends strRptFlag to a ReportsClass builder and passes the resulting table to ExcelHelper.
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports DB.Base.BIZ
Imports ToolsFun
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' ASP.NET creates a new page instance for every request, so none of these fields survive between
''' postbacks; Page_Load re-reads the session and the menu mode each time to rebuild them before any
''' event handler runs.
''' </summary>
Public Class FrmPrint01
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Menu-mode "mod" value; "2" widens the team, department and plan lists to all entries, and
    ''' lets CheckAllInputData skip the own-department check.
    ''' </summary>
    Dim strModFlag As String
    ''' <summary>
    ''' Menu-mode "RptFlag" value that chooses the report branch and the visible controls;
    ''' BtnPrint_Click passes it to CDbl unless it is "1", so any other value must be numeric.
    ''' </summary>
    Dim strRptFlag As String
    ''' <summary>
    ''' Session default year; Page_Load compares Date.Today.Year - 1911 with it and adds 1911 before
    ''' calling Date APIs, so it is held 1911 below the calendar year.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    Dim BindFlag As Boolean = False
    Dim strAddYear As String
    Dim strAddNo As String

    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String
    Public strShowPath As String
    Dim strRptKind As String
    ''' <summary>
    ''' Grouping column name passed to ShowExcel; ShowRpt01 sets it to "DataGroupNo" before
    ''' returning, and BtnPrint_Click passes whatever value it holds at export time.
    ''' </summary>
    Private tmpGroupField As String
    ''' <summary>
    ''' Menu-mode "FieldStr" text; each character chooses a ShowFlag column in Page_Load, and the
    ''' whole string is sent to the report builders (with "群" appended for report type 1).
    ''' </summary>
    Private strGroupValue As String
    ''' <summary>
    ''' Twelve inline style strings, indices 0 to 11, reset to "Display:None" on every load and
    ''' switched to "Display:Black" by the group characters and the report flag.
    ''' </summary>
    Public ShowFlag(11) As String
    ''' <summary>
    ''' Menu-mode "DataLevel"; "1" ticks CBShowLevel on the first load.
    ''' </summary>
    Dim strDataLevel As String
    ''' <summary>
    ''' Year part of the last "year:code" dropdown value parsed; plan, outlay and business
    ''' selections overwrite it in that order, so the last non-empty one wins.
    ''' </summary>
    Dim tmpOulYear As String
    Dim tmpOulCode As String
    Dim tmpPlanCode As String
    Dim tmpBizCode As String
    ''' <summary>
    ''' The strMy* fields hold the current group's names and codes inside ShowRpt01; they are
    ''' rewritten for each PayBook row and copied into every output row of that group.
    ''' </summary>
    Dim strMyOulName As String
    Dim strMyPlanName As String
    ''' <summary>
    ''' strMyPlanName1 to 3 are assigned only when the plan lookup returns that many rows; otherwise
    ''' they keep the value they held before.
    ''' </summary>
    Dim strMyPlanName1 As String
    Dim strMyPlanName2 As String
    Dim strMyPlanName3 As String
    Dim strMyBizName As String
    Dim strMyBgtDepName As String
    Dim strMyWorkDepName As String
    Dim strMyBgtSourceName As String
    Dim strMyAccKindName As String
    Dim strMyYear As String
    Dim strMyOulCode As String
    Dim strMyPlanCode As String
    Dim strMyBizCode As String
    Dim strMyBgtUnitNo As String
    Dim strMyWorkUnitNo As String
    Dim strMyAccKind As String
    Dim strMyBgtSource As String
    Dim strMyOulYear As String
    Dim strMyTeamNo As String
    Dim dblMyTotalPay As Double
    Dim dblMyTotalKeep As Double
    Dim dblMyTotalAll As Double
    Dim dblMyTotalReturn As Double

    ''' <summary>
    ''' Comma-joined values of the ticked plan levels, built in BtnPrint_Click with " ," between
    ''' entries, e.g. "2 ,4"; it stays Nothing when nothing is ticked.
    ''' </summary>
    Dim strPlanLevel As String
    Dim strOulLevel As String

    ''' <summary>
    ''' Runs on every request: it checks the session and menu rights, parses the mode string, fills
    ''' controls only on the first load, and then sets ShowFlag and the tmp plan and outlay codes on
    ''' every load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此加入使用者程式碼以初始化網頁
        Dim MnuNo As String
        Dim i As Integer
        Dim intMaxIdx As Integer
        Dim strOulCode As String = Nothing
        Dim strBizCode As String = Nothing
        ' The session check runs first, so the copies below are taken only after it has had its
        ' chance to act.
        CheckSession(Me, Session("Default_UserName"), 1)
        ' Session values are late-bound Objects; if a key is missing, its Nothing converts to 0
        ' for the Integer fields and to Nothing for the String fields.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        'Check MenuID
        MnuNo = Request.QueryString("MenuID") '取得MenuID  
        ' For a String, "= Nothing" is also true for "", so an empty MenuID goes to the same
        ' denial branch as a missing one.
        If Not MnuNo = Nothing Then
            ' A SortedList returns Nothing for an absent key, and appending "" turns that into "",
            ' so an unknown menu gives an empty PK_MnuNo and the request is ended.
            Dim Dr As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(MnuNo, Nothing)
            If Dr("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' The first load reads every key, including the level checkboxes and the
                ' OulCode/BizCode preselections. A postback reads only the keys that printing
                ' needs, because the checkbox states and dropdown selections come back with the
                ' posted form.
                If Not IsPostBack Then
                    ' mnuMode is a query-like string of key=value pairs joined by "&", e.g.
                    ' "RptFlag=1&FieldStr=來預&PlanLevel=2,3". Keys are compared in lower case, so
                    ' their case does not matter. A recognised key must contain "=", or index (1)
                    ' is out of range.
                    Dim ObjArr() As String = Split(Dr("mnuMode") & "", "&")
                    intMaxIdx = UBound(ObjArr)
                    Dim i1 As Integer
                    For i = 0 To intMaxIdx
                        Dim ParamName As String = LCase(Split(ObjArr(i), "=")(0))
                        If ParamName = LCase("FieldStr") Then
                            strGroupValue = Split(ObjArr(i), "=")(1)
                        ElseIf ParamName = LCase("PlanLevel") Then
                            If Split(ObjArr(i), "=")(1) & "" <> "" Then
                                ' PlanLevel lists level numbers; item index is level minus 2, so
                                ' "2,3" ticks items 0 and 1, and a level below 2 or beyond the
                                ' list gives an out-of-range index.
                                Dim DataGroupNo() As String = Split(ObjArr(i), "=")(1).Split(",")
                                Dim UpIndex As Integer = UBound(DataGroupNo)
                                For i1 = 0 To UpIndex
                                    Me.CBLPlanLevel.Items(CDbl(DataGroupNo(i1)) - 2).Selected = True
                                Next i1
                            End If
                        ElseIf ParamName = LCase("OulLevel") Then
                            If Split(ObjArr(i), "=")(1) & "" <> "" Then
                                ' OulLevel uses an offset of 1, so level "1" ticks the first item
                                ' of CBLOulLevel.
                                Dim DataGroupNo() As String = Split(ObjArr(i), "=")(1).Split(",")
                                Dim UpIndex As Integer = UBound(DataGroupNo)
                                For i1 = 0 To UpIndex
                                    CBLOulLevel.Items(CDbl(DataGroupNo(i1)) - 1).Selected = True
                                Next i1
                            End If
                        ElseIf ParamName = LCase("PlanKind") Then
                        ElseIf ParamName = LCase("OulKind") Then
                        ElseIf ParamName = LCase("RptFlag") Then
                            strRptFlag = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("RptKind") Then
                            strRptKind = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("mod") Then
                            strModFlag = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("OulCode") Then
                            ' strOulCode and strBizCode are locals; they are used only on this
                            ' first load to preselect the outlay and business lists further down.
                            strOulCode = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("BizCode") Then
                            strBizCode = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("DataLevel") Then
                            strDataLevel = Split(ObjArr(i), "=")(1) & ""
                        End If
                    Next i
                Else
                    ' On a postback the same pairs are re-parsed, because the fields below are
                    ' empty in the new page instance and BtnPrint_Click needs them.
                    Dim ObjArr() As String = Split(Dr("mnuMode") & "", "&")
                    intMaxIdx = UBound(ObjArr)
                    For i = 0 To intMaxIdx
                        Dim ParamName As String = LCase(Split(ObjArr(i), "=")(0))
                        If ParamName = LCase("FieldStr") Then
                            strGroupValue = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("RptFlag") Then
                            strRptFlag = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("RptKind") Then
                            strRptKind = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("mod") Then
                            strModFlag = Split(ObjArr(i), "=")(1) & ""
                        ElseIf ParamName = LCase("DataLevel") Then
                            strDataLevel = Split(ObjArr(i), "=")(1) & ""
                        End If
                    Next
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        If Not IsPostBack Then
            ' Builds a calendar-year date string for the first day of the current month in the
            ' default year and converts it with WDateToCDate; e.g. intDefYear 112 in March gives
            ' "2023/3/1" before conversion.
            Me.TBBDate.Text = WDateToCDate((intDefYear + 1911).ToString & "/" & Date.Today.Month.ToString & "/1")
            ' If the default year is earlier than the current year, the end date is that year's 31
            ' December, written directly on the default-year scale ("112/12/31"). Otherwise it is
            ' the last day of the current month, e.g. March gives "2023/3/31" before conversion.
            If Date.Today.Year - 1911 > intDefYear Then
                Me.TBEDate.Text = intDefYear & "/" & "12/31"
            Else
                Me.TBEDate.Text = WDateToCDate((intDefYear + 1911).ToString & "/" & Date.Today.Month.ToString & "/" & Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))
            End If

            ' The year list holds only the default year, so DDLAcmYear always posts intDefYear.
            LoadYearData()
            ' With mod "2" the team and budget-department lists include every entry with a
            ' "......" entry. Otherwise they are filtered to the session team and department, and
            ' the team list gets no "......" text.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(Me.DDLTeamName, GetTeamDT(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, False)
                WebDDListFun.SetItems(Me.DDLBgtDep, GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            Else
                WebDDListFun.SetItems(Me.DDLTeamName, GetTeamDT(Nothing, strDefTeamNo, Nothing, Nothing, Nothing, Nothing), Nothing, Nothing, False, False)
                WebDDListFun.SetItems(Me.DDLBgtDep, GetDepDT(Nothing, strDefDepNo, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            End If
            WebDDListFun.SetItems(Me.DDLWorkDep, GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(Me.DDLAccKind, GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(Me.DDLBgtSource, GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            If strModFlag <> "2" Then
                ' For report flags 3 to 9 the budget department is left at its first item. Every
                ' other flag preselects the user's own department, which CheckAllInputData then
                ' accepts.
                If strRptFlag = "3" Or strRptFlag = "4" Or strRptFlag = "8" Or strRptFlag = "9" Or strRptFlag = "5" Or _
                   strRptFlag = "6" Or strRptFlag = "7" Then
                Else
                    Me.DDLBgtDep.SelectedIndex = WebDDListFun.FindIdx(Me.DDLBgtDep.Items, strDefDepNo, False)
                End If
            End If
            ' The order matters: LoadPlanData filters by DDLBgtDep.SelectedValue, which is chosen
            ' just above, and LoadOulData reads DDLPlan.SelectedValue, so it must run after
            ' LoadPlanData.
            LoadBizData(strBizCode)
            Call LoadPlanData()
            Call LoadOulData(strOulCode)
            CBMonthly.Visible = False
            ' Start-date visibility decides the date logic later: CheckAllInputData forces a
            ' hidden start date to 1 January of the end year, and checks a visible one against the
            ' end date.
            If strRptFlag = "5" Then
                TBBDate.Visible = True
            Else
                TBBDate.Visible = False
            End If
            CBShowLevel.Checked = IIf(strDataLevel = "1", True, False)
            ' Plan and outlay are fixed after the first load; browsers do not post disabled
            ' fields, so their selections are restored from view state.
            Me.DDLPlan.Enabled = False
            Me.DDLOul.Enabled = False
        End If
        ' intMaxIdx is 11 here, the upper bound of ShowFlag, and is reused by the report-flag
        ' loops below.
        intMaxIdx = UBound(ShowFlag)
        For i = 0 To intMaxIdx
            ShowFlag(i) = "Display:None"
        Next
        ' Each character of the trimmed FieldStr reveals one column, and unknown characters are
        ' ignored; e.g. "來預計" shows indices 2, 4 and 8. Indices 10 and 11 are set only by the
        ' report flag.
        For i = 1 To Trim(strGroupValue & "").Length
            Select Case Mid(Trim(strGroupValue & ""), i, 1)
                Case "來"
                    ShowFlag(2) = "Display:Black"
                Case "門"
                    ShowFlag(3) = "Display:Black"
                Case "預"
                    ShowFlag(4) = "Display:Black"
                Case "申"
                    ShowFlag(5) = "Display:Black"
                Case "承"
                    ShowFlag(6) = "Display:Black"
                Case "計"
                    ShowFlag(8) = "Display:Black"
                Case "用"
                    ShowFlag(9) = "Display:Black"
            End Select
        Next
        ' Report flags adjust the controls: "1" and 101–103 show the monthly checkbox. 101–103
        ' also show the start date. The 200-series and "2" reveal columns 10 and/or 11. Flags 3,
        ' 5, 6 and 7 hide the monthly checkbox; its Visible state is otherwise restored from view
        ' state on postbacks.
        Select Case strRptFlag
            Case "1"
                CBMonthly.Visible = True
            Case "2"
                ShowFlag(11) = "Display:Black"
            Case "3"
                CBMonthly.Visible = False
            Case "4"
            Case "5"
                CBMonthly.Visible = False
            Case "6"
                CBMonthly.Visible = False
            Case "7"
                CBMonthly.Visible = False
            Case "201"
                ' The loop sets only ShowFlag(10); 201–207 and 209–212 also show index 11, while
                ' 208 shows only index 10.
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                ShowFlag(11) = "Display:Black"
            Case "202", "203", "204"
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                ShowFlag(11) = "Display:Black"
            Case "205", "206", "207"
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                ShowFlag(11) = "Display:Black"
            Case "208"
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
            Case "209"
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                ShowFlag(11) = "Display:Black"
            Case "210", "211", "212"
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                ShowFlag(11) = "Display:Black"
            ' These flags let the user enter a start date and split the output by month, which
            ' feeds the ranges ShowRpt01 and CheckAllInputData use.
            Case "101", "102", "103"
                TBBDate.Visible = True
                For i = 0 To intMaxIdx
                    If i = 10 Then ShowFlag(i) = "Display:Black"
                Next
                CBMonthly.Visible = True
                ShowFlag(11) = "Display:Black"
        End Select
        ' Plan values have the form "year:code"; e.g. "112:A01" gives tmpOulYear "112" and
        ' tmpPlanCode "A01". An outlay selection then overrides the year with its own prefix.
        If Me.DDLPlan.SelectedValue <> "" Then
            tmpOulYear = Me.DDLPlan.SelectedValue.Split(":")(0)
            tmpPlanCode = Me.DDLPlan.SelectedValue.Split(":")(1)
        End If
        If Me.DDLOul.SelectedValue <> "" Then
            tmpOulYear = Me.DDLOul.SelectedValue.Split(":")(0)
            tmpOulCode = Me.DDLOul.SelectedValue.Split(":")(1)
        End If
    End Sub

    ''' <summary>
    ''' Fills the plan list from GetDepPlanDT (all departments with mod "2", otherwise the selected
    ''' budget department), then lets GetProviesPlan append earlier-year plans and the flag-specific
    ''' "A"/"B" entries.
    ''' </summary>
    Private Sub LoadPlanData()
        If strModFlag = "2" Then
            WebDDListFun.SetItems(Me.DDLPlan, GetDepPlanDT(Nothing, 0, Nothing, Nothing, Date.Today.Date, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
        Else
            WebDDListFun.SetItems(Me.DDLPlan, GetDepPlanDT(Nothing, 0, Me.DDLBgtDep.SelectedValue, Nothing, Date.Today.Date, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
        End If
        Call GetProviesPlan()
    End Sub

    ''' <summary>
    ''' Refills the outlay list for the selected plan and optionally preselects parOulCode. The list
    ''' values come out as "version:outlayCode" and the texts as "code   name".
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim tmpPlanYear As Integer = 0
        Dim tmpPlanCode As String = ""
        If Me.DDLPlan.SelectedValue <> "" Then
            ' A value that does not split into exactly two parts, such as the special "A" or "B"
            ' plan items, falls back to year 0 and an empty plan code.
            Dim tmpCode As String() = Me.DDLPlan.SelectedValue.Split(":")
            If UBound(tmpCode) = 1 Then
                tmpPlanYear = Val(tmpCode(0))
                tmpPlanCode = tmpCode(1)
            Else
                tmpPlanYear = 0
                tmpPlanCode = ""
            End If
        End If
        WebDDListFun.SetItems(Me.DDLOul, GetDepPlanOutlayDT( _
                    " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                    tmpPlanYear, Nothing, tmpPlanCode, Nothing, Date.Today.Date, Nothing, ":", True, Nothing, Nothing, Nothing, True), "......", Nothing, False, False)
        ' A String compared with "<> Nothing" is also false for "", so an empty code skips the
        ' preselection.
        If parOulCode <> Nothing Then
            ' The key must match the "version:code" list values; with no plan year the default
            ' year is used, e.g. year 0, intDefYear 112 and code "Z9" look up "112:Z9".
            Me.DDLOul.SelectedIndex = WebDDListFun.FindIdx(Me.DDLOul.Items, IIf(tmpPlanYear = 0, intDefYear & ":" & parOulCode, tmpPlanYear & ":" & parOulCode), False)
        End If
    End Sub

    ''' <summary>
    ''' Appends to DDLPlan the plans reached by visas booked in the work year against outlays of
    ''' earlier years, using GetLastPlanCodeSQL with GetFlag 2 and, unless mod is "2", the selected
    ''' budget department.
    ''' </summary>
    Private Sub GetProviesPlan()
        Dim tmpPlan As DataTable
        Dim i As Integer
        If strModFlag = "2" Then
            tmpPlan = GetDBTable(GetLastPlanCodeSQL(0, , , , , , , , , , 2, , ":"))
        Else
            tmpPlan = GetDBTable(GetLastPlanCodeSQL(0, Me.DDLBgtDep.SelectedValue, , , , , , , , , 2, , ":"))
        End If
        ' Each result row gives its first column (the "version:code" value) and its second column
        ' (the labelled name) to AddItem.
        For i = 0 To tmpPlan.Rows.Count - 1
            WebDDListFun.AddItem(Me.DDLPlan.Items, tmpPlan.Rows(i)(0), tmpPlan.Rows(i)(1), -1)
        Next
        ' Report types 1 and 2 get two whole-set choices, "A" for the current budget kind and "B"
        ' for earlier years, inserted at positions 1 and 2 right after the list's first item.
        ' BtnPrint_Click maps them to an acmBgtKind filter instead of a plan code.
        If strRptFlag = "1" Or strRptFlag = "2" Then
            Dim li0 As New ListItem
            li0.Value = "A"
            li0.Text = "全部(本年度)"
            Me.DDLPlan.Items.Insert(1, li0)
            Dim li As New ListItem
            li.Value = "B"
            li.Text = "全部(以前年度)"
            Me.DDLPlan.Items.Insert(2, li)
        End If
    End Sub

    ''' <summary>
    ''' Builds, but does not run, a SELECT of plan codes reached through visa rows (actVisa joined
    ''' to actMain) for one work year, with optional filters on date, code, level, department and
    ''' outlay. GetFlag selects whether leaf plans only (1), any plan (0) or plans whose child also
    ''' matches (2) are returned.
    ''' </summary>
    Public Overloads Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, _
                                               Optional ByVal DepCode As String = Nothing, _
                                               Optional ByVal TeamKind As String = Nothing, _
                                               Optional ByVal OutlayCode As String = Nothing, _
                                               Optional ByVal LevelStr As String = Nothing, _
                                               Optional ByVal DateStr As String = Nothing, _
                                               Optional ByVal oulYear As Integer = 0, _
                                               Optional ByVal Code As String = Nothing, _
                                               Optional ByVal SelectField As String = Nothing, _
                                               Optional ByVal Filter As String = Nothing, _
                                               Optional ByVal GetFlag As Integer = 1, _
                                               Optional ByVal FullNameFlag As Boolean = False, _
                                               Optional ByVal JoinCodeFlag As String = ":") As String

        Dim SelectString As String

        ' A SelectField that does not start with "," replaces the whole select list. One that
        ' starts with "," is appended after the default Code/Name columns further down.
        If (Not SelectField = Nothing) AndAlso Not SelectField.StartsWith(",") Then
            SelectString = "SELECT " & SelectField
        Else
            ' With a join flag, Code becomes version, flag and plan code, e.g. version 112 and
            ' plan "A01" with ":" give "112:A01", and Name reads "A01 (112年度)" followed by the
            ' plan name.
            If Not JoinCodeFlag = "" Then
                SelectString = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SelectString = "SELECT DISTINCT "
            End If
            ' With FullNameFlag the name is prefixed by the parent plan's name (alias C) and '－'
            ' when a parent one level up exists.
            If FullNameFlag = True Then SelectString += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name " Else SelectString += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            If Not SelectField = Nothing Then SelectString += SelectField
        End If
        ' Only visas whose main record year is later than the visa's outlay year are counted. A
        ' plan row A matches when the visa's outlay year is 0 or equals A's version, and the
        ' visa's plan code is empty or starts with A's code, so every ancestor of the visa's plan
        ' matches.
        SelectString += " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        ' B pairs each plan with any deeper plan whose code extends A's code by at least one
        ' character. The level terms appended here land inside B's ON clause, so they affect only
        ' which A rows find a child; the WHERE repeats the same test.
        If GetFlag > 0 Then
            SelectString += " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If Not LevelStr = Nothing Then
                ' A LevelStr for which atoi gives a nonzero number means "that level or deeper",
                ' e.g. "3" gives "A.plnLevel >=3". Otherwise the text is inserted verbatim after
                ' A.plnLevel, so it must be a complete comparison such as "IN (2,3)".
                If atoi(LevelStr) <> 0 Then
                    SelectString += " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    SelectString += " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        ' C is the direct parent: same version, a shorter code that prefixes A's code, and a level
        ' exactly one less.
        If FullNameFlag Then SelectString += " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        Dim WhereString As String = ""
        ' When Code or OutlayCode carries the join flag, its atoi value, if nonzero, replaces
        ' oulYear; Code takes precedence over OutlayCode.
        If Not JoinCodeFlag = "" Then
            Dim tmpOulYear As Integer = 0
            If Not Code = Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then
                tmpOulYear = atoi(Code)
            ElseIf Not OutlayCode = Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then
                tmpOulYear = atoi(OutlayCode)
            End If
            If tmpOulYear <> 0 Then oulYear = tmpOulYear
        End If
        ' A zero WorkYear is derived from DateStr through GetWorkCYear.
        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(DateStr, 0)
        End If
        WhereString = " W.acmYear=" & WorkYear
        ' DateStr is either one date or "start,end". Start is read with StrToDate(...,1) and end
        ' with StrToDate(...,31), and a plan passes if it was created by the end and either has no
        ' stop flag or stops after the start.
        If Not DateStr = Nothing Then
            Dim RealDateStr As String
            Dim RealDateEnd As String
            If Not DateStr.IndexOf(",") < 0 Then
                Dim TmpDate() As String
                TmpDate = DateStr.Split(",")
                RealDateStr = StrToDate(TmpDate(0), 1)
                RealDateEnd = StrToDate(TmpDate(1), 31)
            Else
                RealDateStr = StrToDate(DateStr, 1)
                RealDateEnd = StrToDate(DateStr, 31)
            End If
            WhereString += "  AND (ISNULL( A.plnCreateDate,'')<='" & RealDateEnd & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & RealDateStr & "') "
        End If
        If Not Code = Nothing Then
            ' With the flag present, only the part after it is matched, e.g. "112:A0%" tests
            ' A.plnPlanCode LIKE 'A0%'. Single quotes are doubled before insertion.
            If Not JoinCodeFlag = Nothing AndAlso Not Code = Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then WhereString += " AND A.plnPlanCode Like '" & Replace(Code.Split(JoinCodeFlag)(1), "'", "''") & "' " Else WhereString += " AND A.plnPlanCode Like '" & Replace(Code, "'", "''") & "' "
        End If
        If Not LevelStr = Nothing Then
            If atoi(LevelStr) <> 0 Then
                WhereString += " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                WhereString += " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If Not DepCode = Nothing Then
            ' The department test uses the budget unit and falls back to the work unit when the
            ' budget unit is empty.
            WhereString += " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & Replace(DepCode, "'", "''") & "')"
        End If
        If Not OutlayCode = Nothing Then
            ' Visas with an empty outlay code pass the outlay filter as well as those whose code
            ' matches the pattern.
            If Not JoinCodeFlag = Nothing AndAlso Not OutlayCode = Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then WhereString += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode.Split(JoinCodeFlag)(1), "'", "''") & "')" Else WhereString += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode, "'", "''") & "')"
        End If
        ' Filter is appended as raw SQL after " AND ".
        If Not Filter = Nothing Then WhereString += " AND " & Filter
        ' WhereString always holds at least the acmYear test by this point, so the WHERE (...)
        ' form is the one produced.
        If Not WhereString = Nothing Then
            SelectString += " WHERE (" & WhereString & ")"
        Else
            SelectString += " WHERE 1=1 "
        End If
        ' GetFlag 2 appends an OR that repeats the conditions with " A." renamed to " B.", so a
        ' plan also qualifies through a child; e.g. " AND A.plnLevel >=3" becomes " AND B.plnLevel
        ' >=3". W. and M. terms are copied unchanged.
        If GetFlag = 2 Then
            SelectString += " OR (" & WhereString.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' GetFlag 1 keeps only plans without a matching child; with FullNameFlag a plan that
            ' has a parent is kept even if it has children.
            If FullNameFlag Then
                SelectString += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SelectString += " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return SelectString
    End Function

    ''' <summary>
    ''' Writes a script block to the response that opens OpenReport.aspx in a resizable window named
    ''' parFrameName, with parPath passed as the _src query value. Response.Write during an event
    ''' handler puts the block ahead of the rendered page markup.
    ''' </summary>
    Public Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing) '開啟報表檔案於新視窗中 加入於OpenExcel

        Dim PopStr As String = "<script>window.open('OpenReport.aspx?_src=" & parPath & "', '" & parFrameName & "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>"
        Response.Write(PopStr)
    End Function

    ''' <summary>
    ''' Returns "OK" or the message to show. As a side effect, when the start date is hidden it
    ''' rewrites TBBDate, and the report calls in BtnPrint_Click read that new value.
    ''' </summary>
    Private Function CheckAllInputData() As String
        If strModFlag <> "2" Then
            ' Outside mod "2", a user whose department is neither the budget nor the work
            ' department must pick a business that codCtrlDepBiz links to their department. E.g.
            ' user dep "D1", budget dep "D2", work dep blank and business "112:B5" query version
            ' 112, business B5 and department D1, and a missing row rejects the request.
            If Not Trim(Me.DDLBgtDep.SelectedValue) = Trim(strDefDepNo) AndAlso Not Trim(Me.DDLWorkDep.SelectedValue) = Trim(strDefDepNo) Then
                If Me.DDLBiz.SelectedValue <> "" Then
                    Dim tmpSQL As String = " Select Distinct dpzDepCode From codCtrlDepBiz Where codCodeVer =" & Val(Me.DDLBiz.SelectedValue.Split(":")(0)) & " And dpzBizCode ='" & Replace(Me.DDLBiz.SelectedValue.Split(":")(1), "'", "''") & "' And dpzDepCode ='" & Replace(strDefDepNo, "'", "''") & "' "
                    Dim strDepCode As String = GetDBVal(tmpSQL)
                    If (strDepCode & "") = "" Then
                        Return "因為經費單位、執行單位皆位選取，因此控帳業務別，選擇本組室的業務。"
                    End If
                Else
                    Return "經費單位、執行單位、控帳業務別，其中一項必須選擇本組室。"
                End If
            End If
        End If
        If Not Me.TBBDate.Visible Then
            ' A hidden start date becomes 1 January of the end date's year, e.g. TBEDate
            ' "112/05/31" gives TBBDate "112/01/01".
            Me.TBBDate.Text = Me.TBEDate.Text.Split("/")(0) & "/01/01"
        Else
            ' StrToDate is called with 1 and 31, the same pair GetLastPlanCodeSQL uses for range
            ' starts and ends, and the request is rejected when the end falls before the start.
            Dim dtStartDate As Date = StrToDate(Me.TBBDate.Text, 1)
            Dim dtEndDate As Date = StrToDate(Me.TBEDate.Text, 31)
            If dtEndDate < dtStartDate Then
                Return "起始日期不得大於結束日期。"
            End If
            dtStartDate = Nothing : dtEndDate = Nothing
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Validates the input, derives the filter codes, then calls the builder chosen by strRptFlag.
    ''' Report 8 writes its own workbook and exits; every other branch falls through to a shared
    ''' ShowExcel export.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim StrRetuen As String
        Dim i As Integer
        Dim ShowRpt As DataTable
        Dim FileName As String
        Dim ShowName As String
        Dim tmpStr As String
        Dim ShowWHERE As String
        ' Validation must come first because it may rewrite TBBDate, which most report builders
        ' receive.
        StrRetuen = Me.CheckAllInputData
        If StrRetuen <> "OK" Then
            WebMsgFun.Show(StrRetuen)
            Exit Sub
        End If
        ' The special plan entries become an acmBgtKind filter, with a missing kind treated as
        ' '0'. Any other value leaves ShowWHERE Nothing and splits the plan, outlay and business
        ' "year:code" values; the last non-empty one of those three sets tmpOulYear.
        If Me.DDLPlan.SelectedValue = "A" Then
            ShowWHERE = " IsNull(M.acmBgtKind ,'0') ='0' "
        ElseIf Me.DDLPlan.SelectedValue = "B" Then
            ShowWHERE = " IsNull(M.acmBgtKind ,'0') ='1' "
        Else
            If Me.DDLPlan.SelectedValue <> "" Then
                tmpOulYear = Me.DDLPlan.SelectedValue.Split(":")(0)
                tmpPlanCode = Me.DDLPlan.SelectedValue.Split(":")(1)
            End If
            If Me.DDLOul.SelectedValue <> "" Then
                tmpOulYear = Me.DDLOul.SelectedValue.Split(":")(0)
                tmpOulCode = Me.DDLOul.SelectedValue.Split(":")(1)
            End If
            If Me.DDLBiz.SelectedValue <> "" Then
                tmpOulYear = Me.DDLBiz.SelectedValue.Split(":")(0)
                tmpBizCode = Me.DDLBiz.SelectedValue.Split(":")(1)
            End If
        End If
        'strPlanLevel
        For i = 0 To Me.CBLPlanLevel.Items.Count - 1
            If Me.CBLPlanLevel.Items(i).Selected Then
                If Not Trim(strPlanLevel) = "" Then
                    strPlanLevel += " ,"
                End If
                strPlanLevel += Me.CBLPlanLevel.Items(i).Value
            End If
        Next
        'strOulLevel
        For i = 0 To Me.CBLOulLevel.Items.Count - 1
            If Me.CBLOulLevel.Items(i).Selected Then
                If Not Trim(strOulLevel) = "" Then
                    strOulLevel += " ,"
                End If
                strOulLevel += Me.CBLOulLevel.Items(i).Value
            End If
        Next
        ' Types "1" and 101–109 (both bounds exclusive) use ShowRpt01 with the group string plus
        ' "群" and the monthly and download choices, and are grouped by "DataGroupNo" in the
        ' export. OrElse skips CDbl when the flag is "1".
        If strRptFlag = "1" OrElse (CDbl(strRptFlag) > 100 And CDbl(strRptFlag) < 110) Then
            ShowRpt = ReportsClass.ShowRpt01(strGroupValue & "群", TBEDate.Text, TBBDate.Text, _
                                atoi(DDLAcmYear.SelectedValue), Nothing, atoi(intDefYear), _
                                DDLBgtSource.SelectedValue, _
                                DDLAccKind.SelectedValue, _
                                DDLBgtDep.SelectedValue, _
                                DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, tmpOulCode, Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                False, False, False, False, Nothing, strPlanLevel, strOulLevel, 1, Nothing, Nothing, -1, -1, ShowWHERE, True, True, True, True, True, _
                                IIf(Me.CBShowLevel.Checked, 1, 0), Nothing, 3, Val(Me.TBMaxRec.Text), False, _
                                IIf(Me.CBMonthly.Checked, True, False), IIf(Me.CBDownLoad.Checked, True, False), "0", "-1", False, "0", "預算控制備查簿", Nothing, "0", Nothing)
            ShowName = "Report01.xls"
            FileName = "DataGroupNo"
        ElseIf CDbl(strRptFlag) > 200 And CDbl(strRptFlag) < 220 Or strRptFlag = "2" Then
            ShowRpt = ReportsClass.ShowRpt02(strGroupValue, TBEDate.Text, Nothing, intDefYear, Nothing, _
                                tmpOulYear, Nothing, Nothing, DDLBgtDep.SelectedValue, Nothing, Nothing, _
                                tmpPlanCode, tmpOulCode, Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, Nothing, strPlanLevel, strOulLevel, 2, tmpStr, Nothing, _
                                -1, -1, ShowWHERE, True, True, True, True, True, 1, Nothing, 3, Val(Me.TBMaxRec.Text), True, "0", "-1", False, Nothing, Nothing, "1")
            ShowName = "Report02.xls"
            FileName = "DataGroupNo"
        ElseIf strRptFlag = "3" Then
            ' Type 3 uses the fixed group string "預" and leaves FileName unset; Format(Val("3"),
            ' "0#") gives "03", so ShowName is "Report03.xls".
            ShowRpt = ReportsClass.ShowRpt03("預", TBEDate.Text, TBBDate.Text, _
                                             intDefYear, Nothing, atoi(tmpOulYear), _
                                             DDLBgtSource.SelectedValue, _
                                             DDLAccKind.SelectedValue, _
                                             DDLBgtDep.SelectedValue, _
                                             DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, _
                                             tmpOulCode, Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                             Nothing, Nothing, Nothing, 2, tmpStr, Nothing, -1, -1, Nothing, True, True, True, True, True, 1, Nothing, 3, 0)

            ShowName = "Report" & Format(Val(strRptFlag), "0#") & ".xls"
        ElseIf strRptFlag = "4" Then
            ' Type 4 always reports outlays of the default year.
            tmpOulYear = intDefYear
            ShowRpt = ReportsClass.ShowRpt04("門工用計流群項", TBEDate.Text, Nothing, _
                                             intDefYear, Nothing, tmpOulYear, _
                                             DDLBgtSource.SelectedValue, _
                                             DDLAccKind.SelectedValue, _
                                             DDLBgtDep.SelectedValue, Nothing, _
                                             DDLBiz.SelectedValue, tmpPlanCode, _
                                             tmpOulCode, Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                             ",(CASE WHEN CP.plnPlanCode<>'' THEN ISNULL(( Select  top 1 plnAliasNo From codPlanCode PN Where NULLIF(plnAliasNo,'') IS NOT NULL AND PN.codCodeVer=acvOutlayYear And CPA.plnPlanCode LIKE PN.plnPlanCode+'%' ORDER BY PN.plnPlanCode DESC),'') ELSE '' END) As plnAliasNo ", _
                                             strPlanLevel, strOulLevel, 2, tmpStr, Nothing, -1, -1, Nothing, False, False, False, False, False, 1, Nothing, 3, Val(Me.TBMaxRec.Text), False, "0", 0)
            ShowName = "Report" & Format(Val(strRptFlag), "0#") & ".xls"
            FileName = "DataGroupNo"
        ElseIf strRptFlag = "5" Then
            ShowWHERE = ""
            ' Type 5 drops any earlier filter and replaces it with fixed outlay-code prefixes,
            ' non-prepaid rows and money kinds above 10; it passes the raw plan dropdown value
            ' instead of the split code.
            ShowWHERE = " ( EV.acvOutlayCode LIKE '0437%'  Or  EV.acvOutlayCode LIKE '0476%' ) And IsNulL(EV.acvPrePayFlag,'0')='0' " & " And acvMoney_Kind > 10  "
            ShowRpt = ReportsClass.ShowRpt05(Nothing, TBEDate.Text, TBBDate.Text, _
                                intDefYear, Nothing, intDefYear, Nothing, _
                                Nothing, Nothing, Nothing, Nothing, Me.DDLPlan.SelectedValue, _
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, ", * ", Nothing, Nothing, -1, -1, ShowWHERE)
            ShowName = "Report05.xls"
            FileName = ""
        ElseIf strRptFlag = "6" Then
            Try
                ' Type 6 shows a message instead of exporting when the result is empty. Any
                ' exception from the builder is shown as its message, and the handler then
                ' returns.
                ShowRpt = ReportsClass.ShowRpt06(Nothing, TBEDate.Text, TBBDate.Text, intDefYear, Nothing, intDefYear, Nothing, Nothing, DDLBgtDep.SelectedValue, Nothing, Nothing, Me.DDLPlan.SelectedValue, "0251", Nothing, Nothing, Nothing, Nothing, Nothing, False, False, False, False, ", * ", Nothing, Nothing, -1, -1, Nothing)
                If ShowRpt.Rows.Count > 0 Then FileName = "DataNo" Else WebMsgFun.Show("無資料可列印。") : Return
            Catch ex As Exception
                WebMsgFun.Show(ex.Message) : Return
            End Try
            ShowName = "Report06.xls"
        ElseIf strRptFlag = "7" Then
            ShowRpt = ReportsClass.ShowRpt071(intDefYear, Me.TBBDate.Text, Me.TBEDate.Text, Nothing, 0)
            ShowName = "Report07.xls"
            FileName = "DataNo"
        ElseIf strRptFlag = "8" Then
            Dim ShowRpt08 As SortedList
            ShowRpt08 = ReportsClass.ShowRpt08(intDefYear, DDLBgtDep.SelectedValue, Me.TBBDate.Text, Me.TBEDate.Text, DDLWorkDep.SelectedValue, tmpOulYear, tmpOulCode)
            Dim ExcHelper As New ExcelHelper.ExcelRpt
            With ExcHelper
                If CBDownLoad.Checked Then
                    .OpenExcel(Server.MapPath("./") & "Templates\Excel\Report08.xls")
                Else
                    .OpenExcel(Server.MapPath("./") & "Templates\Excel\HTMLReport08.xls")
                End If
                ' The output folder is the ReportPath app setting mapped to a server path, or
                ' TempReport under the page folder when the setting is empty. It is created if
                ' missing and given a trailing backslash before being handed to the helper.
                Dim TmpPath As String = System.Configuration.ConfigurationSettings.AppSettings("ReportPath")
                If (TmpPath & "") = "" Then
                    TmpPath = Server.MapPath("./") & "TempReport\"
                Else
                    TmpPath = Server.MapPath(TmpPath)
                End If
                If Not IO.Directory.Exists(TmpPath) Then
                    IO.Directory.CreateDirectory(TmpPath)
                End If
                If Not Right(Trim(TmpPath), 1) = "\" Then TmpPath = Trim(TmpPath) & "\"
                .OutputFilePath = TmpPath
                Dim ReportTable2 As DataTable = ShowRpt08("objDT1")
                ' An empty second table gets one blank row so that sheet 2 has data to copy onto
                ' sheet 1.
                If ReportTable2.Rows.Count = 0 Then
                    Dim tRow As DataRow = ReportTable2.NewRow
                    ReportTable2.Rows.Add(tRow)
                End If
                .DataTableToExcel(ShowRpt08("objDT"), 1, Nothing)
                .DataTableToExcel(ReportTable2, 2, Nothing)
                .CopyWorkSheetData(2, 1, False, False)
                .DeleteWorkSheet(2)
                .IsDownloadFile = CBDownLoad.Checked
                If CBDownLoad.Checked Then .OutputExcelFile() Else .OutputExcelFile("HTML")
            End With
            ExcHelper = Nothing
            Exit Sub
        ElseIf strRptFlag = "9" Then
            ' Type 9 runs on a connection opened here and handed to the builder; Finally closes it
            ' even when the builder throws.
            Dim CurDBConn As SqlConnection
            CurDBConn = NewConn(Nothing, Nothing)
            CurDBConn.Open()
            Try
                ShowRpt = ReportsClass.ShowRpt09(intDefYear, Nothing, Me.TBBDate.Text, Me.TBEDate.Text, Nothing, 0, Nothing, CurDBConn)
            Finally
                CloseConn(CurDBConn)
            End Try
            ShowName = "Report09.xls"
            FileName = "DataNo"
        End If
        ' An empty result gets one blank row before export.
        If ShowRpt.Rows.Count = 0 Then
            Dim NewRow As DataRow
            NewRow = ShowRpt.NewRow
            ShowRpt.Rows.Add(NewRow)
        End If
        ' Each pair of branches passes the same arguments; only the fourth argument differs with
        ' CBDownLoad, True for a download and False otherwise.
        If Me.CBDownLoad.Checked Then
            If CDbl(strRptFlag) > 200 And CDbl(strRptFlag) < 220 Then
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, True, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            ElseIf CDbl(strRptFlag) > 100 And CDbl(strRptFlag) < 110 Then
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, True, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            Else
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, True, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            End If
        Else
            If CDbl(strRptFlag) > 200 And CDbl(strRptFlag) < 220 Then
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, False, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            ElseIf CDbl(strRptFlag) > 100 And CDbl(strRptFlag) < 110 Then
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, False, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            Else
                ExcelHelper.ShowExcelObj.ShowExcel(ShowRpt, ShowName, tmpGroupField, False, FileName, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The year list is rebuilt with a single entry whose value and text are the default year.
    ''' </summary>
    Private Sub LoadYearData()
        DDLAcmYear.Items.Clear()
        Dim ListItem1 As New ListItem
        ListItem1.Value = intDefYear
        ListItem1.Text = intDefYear
        Me.DDLAcmYear.Items.Add(ListItem1)
    End Sub

    ''' <summary>
    ''' Builds the ledger table month by month. For each period it loads group totals (PayBook) and
    ''' detail rows (PayAcm), filters the details to each group, and writes one row per detail
    ''' followed by a period-total row and a cumulative row. Each group with output gets the next
    ''' DataGroupNo.
    ''' </summary>
    Private Function ShowRpt01() As DataTable
        Dim i As Integer
        Dim intMonth As Integer
        Dim PayBook As DataTable
        Dim rowPayBook As DataRow
        Dim PayKeep As DataTable
        Dim PayKeepReal As DataTable
        Dim rowPayKeep As DataRow
        Dim ReturnDT As New DataTable
        Dim strAcmName As String
        Dim rowRpt01 As DataRow
        Dim PayAcm As DataTable
        Dim intStartMonth As Integer
        Dim k As Integer
        Dim GetValue As Double
        Dim strTemp As String
        Dim strAcvNo As String
        Dim strAcmYearNo As String
        Dim tmpMonRptDate As String
        Dim dblReturn As Double
        Dim tStrRealWhere As String
        Dim j As Integer = 0
        ' All columns are added without a type, so they hold strings, and the arithmetic below on
        ' their values relies on late-bound conversion.
        ReturnDT.Columns.Add("AllID")
        ReturnDT.Columns.Add("DataDate")
        ReturnDT.Columns.Add("acvOutlayYear")
        ReturnDT.Columns.Add("acvBgtSourceCode")
        ReturnDT.Columns.Add("acvAccKind")
        ReturnDT.Columns.Add("acmBgtUnitNo")
        ReturnDT.Columns.Add("acvBizCode")
        ReturnDT.Columns.Add("plnPlanCode")
        ReturnDT.Columns.Add("oulOutlayCode")
        ReturnDT.Columns.Add("DataGroupNo")
        ReturnDT.Columns.Add("DataNo")
        ReturnDT.Columns.Add("全年預算數")
        ReturnDT.Columns.Add("增減調整數")
        ReturnDT.Columns.Add("全年可用數")
        ReturnDT.Columns.Add("全年簽證數")
        ReturnDT.Columns.Add("保留標餘款")
        ReturnDT.Columns.Add("剩餘可用數")
        ReturnDT.Columns.Add("預算來源")
        ReturnDT.Columns.Add("承辦業務")
        ReturnDT.Columns.Add("支出性質")
        ReturnDT.Columns.Add("計畫名稱")
        ReturnDT.Columns.Add("用途別科目")
        ReturnDT.Columns.Add("預算單位")
        ReturnDT.Columns.Add("acmMonth")
        ReturnDT.Columns.Add("acmDay")
        ReturnDT.Columns.Add("摘要")
        ReturnDT.Columns.Add("動支編號")
        ReturnDT.Columns.Add("簽證金額")
        ReturnDT.Columns.Add("決標日期")
        ReturnDT.Columns.Add("決標金額")
        ReturnDT.Columns.Add("動支金額")
        ReturnDT.Columns.Add("暫付日期")
        ReturnDT.Columns.Add("暫付金額")
        ReturnDT.Columns.Add("實支日期")
        ReturnDT.Columns.Add("實支金額")
        ReturnDT.Columns.Add("動支餘額")
        ReturnDT.Columns.Add("計畫名稱1")
        ReturnDT.Columns.Add("計畫名稱2")
        ReturnDT.Columns.Add("計畫名稱3")
        Dim tmpstr As String
        Dim ShowMonthBegin As Integer
        Dim ShowMonthEnd As Integer
        ' With CBMonthly ticked, the loop runs once for each month from the start date's month to
        ' the end date's month. Otherwise it runs once, for the end month, over the whole entered
        ' range.
        If CBMonthly.Checked Then
            ShowMonthBegin = DateAndTime.Month(TBBDate.Text)
            ShowMonthEnd = DateAndTime.Month(TBEDate.Text)
        Else
            ShowMonthBegin = DateAndTime.Month(TBEDate.Text)
            ShowMonthEnd = DateAndTime.Month(TBEDate.Text)
        End If
        Dim ShowRealBg As String
        Dim ShowRealEd As String
        For intMonth = ShowMonthBegin To ShowMonthEnd
            ' Monthly mode clips the first and last months to the entered dates and uses whole
            ' months between them; e.g. "112/03/15" to "112/05/20" gives 112/03/15–112/3/31,
            ' 112/4/1–112/4/30 and 112/4/1-style ranges up to 112/05/20.
            If CBMonthly.Checked Then
                If intMonth = ShowMonthBegin Then
                    If TBBDate.Text <> "" Then
                        ShowRealBg = TBBDate.Text
                    Else
                        ShowRealBg = Nothing
                    End If
                Else
                    ShowRealBg = TBBDate.Text.Split("/")(0) & "/" & intMonth & "/1"
                End If
                If intMonth = ShowMonthEnd Then
                    ShowRealEd = TBEDate.Text
                Else
                    ShowRealEd = TBEDate.Text.Split("/")(0) & "/" & intMonth & "/" & Date.DaysInMonth(TBEDate.Text.Split("/")(0), intMonth)
                End If
            Else
                ShowRealBg = TBBDate.Text
                ShowRealEd = TBEDate.Text
            End If
            ' PayBook holds one row per combination of the grouping columns named by the group
            ' string, with budget and total fields. Its columns decide which keys the filter below
            ' uses.
            PayBook = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(strGroupValue & "群", ShowRealEd, Nothing, atoi(intDefYear), Nothing, _
                                                            atoi(tmpOulYear), DDLBgtSource.SelectedValue, _
                                                            DDLAccKind.SelectedValue, _
                                                            DDLBgtDep.SelectedValue, _
                                                            DDLWorkDep.SelectedValue, tmpBizCode, tmpPlanCode, tmpOulCode, Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                                            False, False, False, False, Nothing, strPlanLevel, strOulLevel, 1, tStrRealWhere, Nothing, -1, -1, Nothing, _
                                                            True, True, True, True, True, IIf(CBShowLevel.Checked, 1, 0), Nothing, 3, Val(TBMaxRec.Text), False, "0", "-1", _
                                                            Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
            ' PayAcm holds all detail rows for the period with the dropdown filters applied; it is
            ' narrowed per group through DefaultView.RowFilter.
            PayAcm = DB.LSBAct.DAT.ReportFun.GetPayBookDT(Nothing, ShowRealEd, ShowRealBg, atoi(intDefYear), Nothing, atoi(tmpOulYear), _
                                                          DDLBgtSource.SelectedValue, _
                                                          DDLAccKind.SelectedValue, _
                                                          DDLBgtDep.SelectedValue, _
                                                          DDLWorkDep.SelectedValue, _
                                                          DDLBiz.SelectedValue, _
                                                          DDLPlan.SelectedValue, _
                                                          DDLOul.SelectedValue, _
                                                          Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, False, False, False, False, _
                                                          ", * ", Nothing, Nothing, -1, -1, Nothing, "0", -1, Nothing, Nothing, False, Nothing)
            For k = 0 To PayBook.Rows.Count - 1
                tmpstr = ""
                ' Each grouping column present in PayBook adds a term to the DataView filter and
                ' looks up a display name. A missing or empty value adds no term and shows "全部".
                ' E.g. outlay year 112 and plan "A01" with end month 5 give "acvOutlayYear = 112
                ' And  acvPlanCode Like 'A01%' And  acmMonth <= 5".
                For j = 0 To PayBook.Columns.Count - 1
                    Select Case PayBook.Columns(j).ColumnName
                        Case "acvOutlayYear"
                            If PayBook.Rows(k)("acvOutlayYear") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvOutlayYear = " & PayBook.Rows(k)("acvOutlayYear")
                                strMyOulYear = PayBook.Rows(k)("acvOutlayYear")
                            Else
                                strMyOulYear = 0
                            End If
                        Case "acvBgtSourceCode"
                            If PayBook.Rows(k)("acvBgtSourceCode") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvBgtSourceCode = " & PayBook.Rows(k)("acvBgtSourceCode")
                                strMyBgtSourceName = GetDBVal(DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select orgName ", Nothing, PayBook.Rows(k)("acvBgtSourceCode"), Nothing, 1, Nothing, Nothing, Nothing, 1))
                                strMyBgtSource = PayBook.Rows(k)("acvBgtSourceCode")
                            Else
                                strMyBgtSourceName = "全部"
                                strMyBgtSource = ""
                            End If
                        Case "acvAccKind"
                            If PayBook.Rows(k)("acvAccKind") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvAccKind = " & PayBook.Rows(k)("acvAccKind")
                                strMyAccKindName = GetDBVal(DB.BasicData.DAT.BasicData.GetAccKindSql(" Select accKindName ", PayBook.Rows(k)("acvAccKind"), Nothing, Nothing, Nothing, 1))
                                strMyAccKind = PayBook.Rows(k)("acvAccKind")
                            Else
                                strMyAccKindName = "全部"
                                strMyAccKind = ""
                            End If
                        Case "acmWorkUnitNo"
                            If PayBook.Rows(k)("acmWorkUnitNo") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acmWorkUnitNo = " & PayBook.Rows(k)("acmWorkUnitNo")
                                strMyWorkDepName = GetDBVal(DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", PayBook.Rows(k)("acmWorkUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                strMyWorkUnitNo = PayBook.Rows(k)("acmWorkUnitNo")
                            Else
                                strMyWorkDepName = "全部"
                                strMyWorkUnitNo = ""
                            End If
                        Case "acmBgtUnitNo"
                            If PayBook.Rows(k)("acmBgtUnitNo") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                ' The group's budget unit is compared with IsNull(acmBgtUnitNo,
                                ' acmWorkUnitNo), so detail rows without a budget unit are matched
                                ' on their work unit.
                                tmpstr += " IsNull(acmBgtUnitNo, acmWorkUnitNo) = " & PayBook.Rows(k)("acmBgtUnitNo")
                                If PayBook.Rows(k)("acmBgtUnitNo") & "" = "" Then
                                    strMyBgtDepName = GetDBVal(DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", PayBook.Rows(k)("acmWorkUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                Else
                                    strMyBgtDepName = GetDBVal(DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", PayBook.Rows(k)("acmBgtUnitNo"), Nothing, Nothing, 0, False, Nothing, 1))
                                End If
                                strMyBgtUnitNo = PayBook.Rows(k)("acmBgtUnitNo")
                            Else
                                strMyBgtDepName = "全部"
                                strMyBgtUnitNo = ""
                            End If
                        Case "acvBizCode"
                            If PayBook.Rows(k)("acvBizCode") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvBizCode = " & PayBook.Rows(k)("acvBizCode")
                                strMyBizName = GetDBVal(DB.BasicData.DAT.BasicData.GetBizNameSql(" Select BizName ", PayBook.Rows(k)("acvOutlayYear"), PayBook.Rows(k)("acvBizCode"), Nothing, Nothing, Nothing, Nothing, 1))
                                strMyBizCode = PayBook.Rows(k)("acvBizCode")
                            Else
                                strMyBizName = "全部"
                                strMyBizCode = ""
                            End If
                        Case "plnPlanCode"
                            If PayBook.Rows(k)("plnPlanCode") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvPlanCode Like '" & PayBook.Rows(k)("plnPlanCode") & "%'"
                                ' dtH holds the plans whose codes prefix this group's plan, at
                                ' level "2" in the outlay year's version. Its rows fill the name
                                ' slots in row order, slot 0 going to strMyPlanName.
                                Dim dtH As DataTable = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", PayBook.Rows(k)("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(PayBook.Rows(k)("plnPlanCode") & "", "'", "''") & "' Like A.plnPlanCode + '%' ", Nothing, Nothing, "codPlanCode")
                                strMyPlanName = ""
                                If PayBook.Rows(k)("acvOutlayYear") < intDefYear Then strMyPlanName += "(" & PayBook.Rows(k)("acvOutlayYear") & ")"
                                For jdt As Integer = 0 To dtH.Rows.Count - 1
                                    Select Case jdt
                                        Case 0
                                            strMyPlanName = dtH.Rows(jdt)("plnPlanName")
                                        Case 1
                                            strMyPlanName1 = dtH.Rows(jdt)("plnPlanName")
                                        Case 2
                                            strMyPlanName2 = dtH.Rows(jdt)("plnPlanName")
                                        Case 3
                                            strMyPlanName3 = dtH.Rows(jdt)("plnPlanName")
                                    End Select
                                Next jdt
                                strMyPlanCode = PayBook.Rows(k)("plnPlanCode")
                            Else
                                strMyPlanName = "全部"
                                strMyPlanCode = ""
                            End If
                        Case "oulOutlayCode"
                            If PayBook.Rows(k)("oulOutlayCode") & "" <> "" Then
                                If tmpstr <> "" Then tmpstr += " And "
                                tmpstr += " acvOutlayCode Like '" & PayBook.Rows(k)("oulOutlayCode") & "%'"
                                strMyOulName = GetDBVal(DB.BasicData.DAT.BasicData.GetOutlaySql(" select oulOutlayName ", PayBook.Rows(k)("acvOutlayYear"), PayBook.Rows(k)("oulOutlayCode"), Nothing, 1, Nothing, Nothing, " 1", "codOutlayCode"))
                                strMyOulCode = PayBook.Rows(k)("oulOutlayCode")
                            Else
                                strMyOulName = "全部"
                                strMyOulCode = ""
                            End If
                    End Select
                Next j
                If tmpstr <> "" Then tmpstr += " And "
                ' Details are limited to months up to the period end, which is also the only date
                ' limit added to the filter here.
                tmpstr += "  acmMonth <= " & DateAndTime.Month(ShowRealEd)
                PayAcm.DefaultView.RowFilter = tmpstr
                GetValue = 0
                strAcmName = ""
                With PayAcm.DefaultView
                    If PayAcm.DefaultView.Count > 0 Then
                        ' The counter rises once per group that produces output, and "00#" pads
                        ' it, so the third group becomes "003".
                        intStartMonth = intStartMonth + 1
                        For i = 0 To PayAcm.DefaultView.Count - 1
                            rowRpt01 = ReturnDT.NewRow

                            For j = 0 To PayBook.Columns.Count - 1
                                Select Case PayBook.Columns(j).ColumnName
                                    Case "acvOutlayYear"
                                        rowRpt01("acvOutlayYear") = PayBook.Rows(k)("acvOutlayYear")
                                    Case "acvBgtSourceCode"
                                        rowRpt01("acvBgtSourceCode") = PayBook.Rows(k)("acvBgtSourceCode")
                                    Case "acvAccKind"
                                        rowRpt01("acvAccKind") = PayBook.Rows(k)("acvAccKind")
                                    Case "acmBgtUnitNo"
                                        rowRpt01("acmBgtUnitNo") = PayBook.Rows(k)("acmBgtUnitNo")
                                    Case "acvBizCode"
                                        rowRpt01("acvBizCode") = PayBook.Rows(k)("acvBizCode")
                                    Case "plnPlanCode"
                                        rowRpt01("plnPlanCode") = PayBook.Rows(k)("plnPlanCode")
                                    Case "oulOutlayCode"
                                        rowRpt01("oulOutlayCode") = PayBook.Rows(k)("oulOutlayCode")
                                End Select
                            Next j
                            ' AllID joins five key parts of the detail row with ":" so that each
                            ' output row carries its visa chain.
                            strAcvNo = .Item(i)("acmNo") & ":" & _
                                 .Item(i)("acvNo") & ":" & _
                                 .Item(i)("acmNo1") & ":" & _
                                 .Item(i)("acvNo1") & ":" & _
                                 .Item(i)("acmNo2")

                            rowRpt01("AllID") = strAcvNo
                            ' DataNo is the detail's position within the group; the two summary
                            ' rows that follow use i + 1 and i + 2.
                            rowRpt01("DataGroupNo") = Format(intStartMonth, "00#")
                            rowRpt01("DataNo") = i
                            ' The period text is built by splitting both range strings on "/" into
                            ' year, month and day.
                            rowRpt01("DataDate") = "中華民國" & ShowRealBg.Split("/")(0) & "年" & ShowRealBg.Split("/")(1) & "月" & ShowRealBg.Split("/")(2) & "日  至 " & ShowRealEd.Split("/")(0) & "年" & ShowRealEd.Split("/")(1) & "月" & ShowRealEd.Split("/")(2) & "日"
                            ' 預算金額 holds "base;adjust1;adjust2". E.g. "1000;200;-50" gives 增減調整數
                            ' 150, 全年預算數 1000 and 全年可用數 1150, and 剩餘可用數 is 1150 minus 會簽數 minus
                            ' 標餘款.
                            rowRpt01("增減調整數") = Val(PayBook.Rows(k)("預算金額").split(";")(1)) + Val(PayBook.Rows(k)("預算金額").split(";")(2))

                            rowRpt01("全年預算數") = Val(PayBook.Rows(k)("預算金額").Split(";")(0))
                            rowRpt01("全年簽證數") = PayBook.Rows(k)("會簽數")

                            rowRpt01("全年可用數") = Val(rowRpt01("全年預算數") & "") + Val(PayBook.Rows(k)("預算金額").Split(";")(1)) + Val(PayBook.Rows(k)("預算金額").Split(";")(2))
                            rowRpt01("保留標餘款") = PayBook.Rows(k)("標餘款")
                            rowRpt01("剩餘可用數") = rowRpt01("全年可用數") - rowRpt01("全年簽證數") - rowRpt01("保留標餘款")
                            rowRpt01("預算來源") = strMyBgtSourceName
                            rowRpt01("承辦業務") = strMyBizName
                            rowRpt01("支出性質") = strMyAccKindName
                            rowRpt01("計畫名稱") = strMyPlanName
                            rowRpt01("計畫名稱1") = strMyPlanName1
                            rowRpt01("計畫名稱2") = strMyPlanName2
                            rowRpt01("計畫名稱3") = strMyPlanName3
                            rowRpt01("用途別科目") = strMyOulName
                            rowRpt01("預算單位") = strMyBgtDepName
                            rowRpt01("acmMonth") = .Item(i)("acmMonth")
                            rowRpt01("acmDay") = .Item(i)("acmDay")
                            rowRpt01("摘要") = .Item(i)("結轉") & "(" & .Item(i)("承辦人") & ")" & .Item(i)("摘要") & ""
                            rowRpt01("動支編號") = .Item(i)("動支編號")
                            rowRpt01("決標日期") = WDateToCDate(.Item(i)("決標日期") & "")
                            rowRpt01("暫付日期") = .Item(i)("暫付日期") & "" & vbCrLf
                            ' Format with "#,#" gives "" for zero, so zero amounts leave no
                            ' bracketed note; e.g. 1234 becomes "(1,234)" under the date.
                            tmpMonRptDate = Format(Val(.Item(i)("繳回款") & ""), "#,#")
                            If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                            rowRpt01("實支日期") = WDateToCDate(.Item(i)("實支日期") & "") & vbCrLf & tmpMonRptDate
                            tmpMonRptDate = .Item(i)("繳回號")
                            If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                            rowRpt01("實支金額") = Format(Val(.Item(i)("實支金額") & ""), "#,#") & vbCrLf & tmpMonRptDate
                            ' strAcmYearNo remembers the five-part key of the last visa shown. A
                            ' repeat of the same visa leaves 簽證金額 and 暫付金額 blank so each visa's
                            ' amount appears once, and strTemp does the same for 動支金額 and 決標金額 on
                            ' repeats of the award key.
                            If strAcmYearNo = Val(.Item(i)("acmYear") & "") & ":" & Val(.Item(i)("acmNo") & "") & ":" & Val(.Item(i)("acvNo") & "") & ":" & Val(.Item(i)("acmNo1") & "") & ":" & Val(.Item(i)("acvNo1") & "") Then
                                rowRpt01("簽證金額") = DBNull.Value
                                rowRpt01("暫付金額") = ""
                                If strTemp = Val(.Item(i)("acmNo2") & "") & ":" & Val(.Item(i)("acvNo2") & "") Then
                                    rowRpt01("動支金額") = DBNull.Value
                                    rowRpt01("決標金額") = ""
                                Else

                                    ' Summed adjustments are shown as "(-n)" on a second line
                                    ' under the amount.
                                    tmpMonRptDate = Format(DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(Me.TBEDate.Text, Nothing, .Item(i)("acmYear"), .Item(i)("acmNo"), .Item(i)("acvNo"), Val(.Item(i)("acmNo1") & ""), Val(.Item(i)("acvNo1") & ""), Val(.Item(i)("acmNo2") & ""), Val(.Item(i)("acvNo2") & ""), 0, 0, 0, 0, 0, True, Nothing, Nothing), "#,#")
                                    If tmpMonRptDate <> "" Then tmpMonRptDate = "(-" & tmpMonRptDate & ")"
                                    rowRpt01("動支金額") = Format(Val(.Item(i)("動支金額") & ""), "#,#") & vbCrLf & tmpMonRptDate
                                    tmpMonRptDate = DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(Me.TBEDate.Text, Nothing, .Item(i)("acmYear"), .Item(i)("acmNo"), .Item(i)("acvNo"), Val(.Item(i)("acmNo1") & ""), Val(.Item(i)("acvNo1") & ""), Val(.Item(i)("acmNo2") & ""), Val(.Item(i)("acvNo2") & ""), 0, 0, 0, 0, 0, True, Nothing, Nothing)
                                    ' dblReturn is the award amount read back from the formatted
                                    ' cell minus the adjustments. Val stops at the line break, so
                                    ' "1,234" plus a CRLF and "(-56)", with commas removed, reads
                                    ' as 1234, and an adjustment of 56 leaves 1178.
                                    dblReturn = Val(Replace(tmpMonRptDate, ",", ""))
                                    dblReturn = Val(Replace(rowRpt01("動支金額") & "", ",", "")) - dblReturn

                                    If tmpMonRptDate <> "" Then tmpMonRptDate = tmpMonRptDate

                                    ' A 決標金額 is written only when the row has a positive acmNo2;
                                    ' it shows the amount net of adjustments, with the vendor on a
                                    ' second line.
                                    If Val(.Item(i)("acmNo2") & "") > 0 Then
                                        rowRpt01("決標金額") = Format(Val(.Item(i)("決標金額") & "") - Val("" & tmpMonRptDate), "#,#") & vbCrLf & .Item(i)("廠商")
                                    End If
                                    strTemp = Val(.Item(i)("acmNo2") & "") & ":" & Val(.Item(i)("acvNo2") & "")
                                End If
                            Else
                                ' A new visa resets the award key and shows the visa amount, with
                                ' its adjustments negated and in brackets on a second line.
                                strTemp = Val(.Item(i)("acmNo2") & "") & ":" & Val(.Item(i)("acvNo2") & "")
                                tmpMonRptDate = Format(DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(Me.TBEDate.Text, Nothing, .Item(i)("acmYear"), .Item(i)("acmNo"), .Item(i)("acvNo"), Val(.Item(i)("acmNo1") & ""), Val(.Item(i)("acvNo1") & ""), 0, 0, 0, 0, 0, 0, 0, False, Nothing, Nothing) * -1, "#,#")
                                If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                                rowRpt01("簽證金額") = Format(Val(.Item(i)("簽證金額") & ""), "#,#") & vbCrLf & tmpMonRptDate
                                tmpMonRptDate = Format(DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(Me.TBEDate.Text, Nothing, .Item(i)("acmYear"), .Item(i)("acmNo"), .Item(i)("acvNo"), Val(.Item(i)("acmNo1") & ""), Val(.Item(i)("acvNo1") & ""), Val(.Item(i)("acmNo2") & ""), Val(.Item(i)("acvNo2") & ""), 0, 0, 0, 0, 0, True, Nothing, Nothing) * -1, "#,#")
                                If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                                rowRpt01("動支金額") = Format(Val(.Item(i)("動支金額") & ""), "#,#") & vbCrLf & tmpMonRptDate
                                tmpMonRptDate = DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(Me.TBEDate.Text, Nothing, .Item(i)("acmYear"), .Item(i)("acmNo"), .Item(i)("acvNo"), Val(.Item(i)("acmNo1") & ""), Val(.Item(i)("acvNo1") & ""), Val(.Item(i)("acmNo2") & ""), Val(.Item(i)("acvNo2") & ""), 0, 0, 0, 0, 0, True, Nothing, Nothing)
                                dblReturn = Val(Replace(tmpMonRptDate, ",", ""))
                                dblReturn = Val(Replace(rowRpt01("動支金額") & "", ",", "")) - dblReturn
                                If tmpMonRptDate <> "" Then tmpMonRptDate = tmpMonRptDate
                                If Val(.Item(i)("acmNo2") & "") > 0 Then
                                    rowRpt01("決標金額") = Format(Val(.Item(i)("決標金額") & "") - Val("" & tmpMonRptDate), "#,#") & vbCrLf & .Item(i)("廠商")
                                End If
                                ' The 標餘款 is added in brackets under the award date.
                                tmpMonRptDate = Format(Val(.Item(i)("標餘款") & ""), "#,#")
                                If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                                rowRpt01("決標日期") = rowRpt01("決標日期") & vbCrLf & tmpMonRptDate
                                strAcmYearNo = Val(.Item(i)("acmYear") & "") & ":" & Val(.Item(i)("acmNo") & "") & ":" & Val(.Item(i)("acvNo") & "") & ":" & Val(.Item(i)("acmNo1") & "") & ":" & Val(.Item(i)("acvNo1") & "")
                            End If
                            ' The 轉正數 value is negated and shown in brackets under the 暫付金額.
                            tmpMonRptDate = Format(Val(.Item(i)("轉正數") & "") * -1, "#,#")
                            If tmpMonRptDate <> "" Then tmpMonRptDate = "(" & tmpMonRptDate & ")"
                            rowRpt01("暫付金額") = Format(Val(.Item(i)("暫付金額") & ""), "#,#") & vbCrLf & tmpMonRptDate

                            ' Consecutive rows with the same seven-part key form a run: kind 11+
                            ' money accumulates in GetValue, and the previous row's balance is
                            ' blanked, so only the last row of the run keeps one. E.g. kinds 11
                            ' and 12 of 100 and 50 with dblReturn 1000 leave 900 blanked and then
                            ' 850.
                            If strAcmName = Val(.Item(i)("acmYear") & "") & ":" & Val(.Item(i)("acmNo") & "") & ":" & Val(.Item(i)("acvNo") & "") & ":" & Val(.Item(i)("acmNo1") & "") & ":" & Val(.Item(i)("acvNo1") & "") & ":" & Val(.Item(i)("acmNo2") & "") & ":" & Val(.Item(i)("acvNo2") & "") Then

                                If .Item(i)("acvMoney_Kind") >= 11 Then
                                    GetValue = GetValue + Val(.Item(i)("acvMoney") & "")
                                End If
                                If Not rowPayBook Is Nothing Then
                                    rowPayBook("動支餘額") = ""
                                End If
                                rowPayBook = rowRpt01
                            Else
                                rowPayBook = rowRpt01
                                If .Item(i)("acvMoney_Kind") >= 11 Then
                                    GetValue = Val(.Item(i)("acvMoney") & "")
                                Else
                                    GetValue = 0
                                End If
                                strAcmName = Val(.Item(i)("acmYear") & "") & ":" & _
                                    Val(.Item(i)("acmNo") & "") & ":" & _
                                    Val(.Item(i)("acvNo") & "") & ":" & _
                                    Val(.Item(i)("acmNo1") & "") & ":" & _
                                    Val(.Item(i)("acvNo1") & "") & ":" & _
                                    Val(.Item(i)("acmNo2") & "") & ":" & _
                                    Val(.Item(i)("acvNo2") & "")
                            End If
                            ' dblReturn keeps the last value computed above; rows that skip that
                            ' computation reuse it.
                            rowRpt01("動支餘額") = Format(Val(dblReturn) - GetValue, "#,#")
                            ReturnDT.Rows.Add(rowPayBook)
                            ' After the group's last detail row, two summary rows are added: one
                            ' for the period and one cumulative.
                            If i = PayAcm.DefaultView.Count - 1 Then

                                ' Period totals for exactly this group's keys, restricted to the
                                ' months from ShowRealBg to ShowRealEd. A chosen outlay dropdown
                                ' value takes the place of the group's outlay code.
                                PayKeep = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(Nothing, ShowRealEd, ShowRealBg, atoi(intDefYear), Nothing, _
                                                                                atoi(strMyOulYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, _
                                                                                strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                                                                False, False, False, False, Nothing, Nothing, Nothing, 1, Nothing, Nothing, _
                                                                                DateAndTime.Month(ShowRealEd), DateAndTime.Month(ShowRealBg), Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                                                                Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                                ' Called with the same arguments as PayKeep; only its 實支數 is used,
                                ' for the period row's 實支金額.
                                PayKeepReal = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(Nothing, ShowRealEd, ShowRealBg, atoi(intDefYear), Nothing, _
                                                                                atoi(strMyOulYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, _
                                                                                strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                                                                False, False, False, False, Nothing, Nothing, Nothing, 1, Nothing, Nothing, _
                                                                                DateAndTime.Month(ShowRealEd), DateAndTime.Month(ShowRealBg), Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                                                                Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                                rowPayKeep = ReturnDT.NewRow
                                rowPayKeep("DataGroupNo") = Format(intStartMonth, "00#")
                                rowPayKeep("DataNo") = i + 1
                                rowPayKeep("DataDate") = "中華民國" & ShowRealBg.Split("/")(0) & "年" & ShowRealBg.Split("/")(1) & "月" & ShowRealBg.Split("/")(2) & "日  至 " & ShowRealEd.Split("/")(0) & "年" & ShowRealEd.Split("/")(1) & "月" & ShowRealEd.Split("/")(2) & "日"
                                rowPayKeep("增減調整數") = Val(PayBook.Rows(k)("預算金額").split(";")(1)) + Val(PayBook.Rows(k)("預算金額").split(";")(2))
                                rowPayKeep("全年預算數") = Val(PayBook.Rows(k)("預算金額").Split(";")(0))
                                rowPayKeep("全年簽證數") = PayBook.Rows(k)("會簽數")
                                rowPayKeep("全年可用數") = Val(rowPayKeep("全年預算數") & "") + Val(PayBook.Rows(k)("預算金額").Split(";")(1)) + Val(PayBook.Rows(k)("預算金額").Split(";")(2))
                                rowPayKeep("保留標餘款") = PayBook.Rows(k)("標餘款")
                                rowPayKeep("剩餘可用數") = rowPayKeep("全年可用數") - rowPayKeep("全年簽證數") - rowPayKeep("保留標餘款")
                                rowPayKeep("預算來源") = strMyBgtSourceName
                                rowPayKeep("承辦業務") = strMyBizName
                                rowPayKeep("支出性質") = strMyAccKindName
                                rowPayKeep("計畫名稱") = strMyPlanName
                                rowPayKeep("計畫名稱1") = strMyPlanName1
                                rowPayKeep("計畫名稱2") = strMyPlanName2
                                rowPayKeep("計畫名稱3") = strMyPlanName3
                                rowPayKeep("用途別科目") = strMyOulName
                                rowPayKeep("預算單位") = strMyBgtDepName
                                ' A range that covers exactly one whole calendar month is labelled
                                ' with that month; any other range is labelled as a period.
                                If (DateAndTime.Year(ShowRealBg) = DateAndTime.Year(ShowRealEd) _
                                    And DateAndTime.Month(ShowRealBg) = DateAndTime.Month(ShowRealEd) _
                                    And DateAndTime.Day(ShowRealBg) = 1 _
                                    And DateAndTime.Day(ShowRealEd) = Date.DaysInMonth(DateAndTime.Year(ShowRealEd), DateAndTime.Month(ShowRealEd))) Then
                                    rowPayKeep("摘要") = "        本月( " & intMonth & "月 )合計"
                                Else
                                    rowPayKeep("摘要") = "        本期間合計"
                                End If
                                ' Summary rows reuse the detail columns for totals. E.g. 累計分配數
                                ' 5000, 標餘款 300 and 會簽數 2000 put "2,700" in 暫付日期, and 動支餘額 is 會簽數
                                ' minus 實支數 minus 暫付數.
                                rowPayKeep("動支編號") = Format(Val(PayKeep.Rows(0)("累計分配數") & ""), "#,#")
                                rowPayKeep("簽證金額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") + Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                                rowPayKeep("決標日期") = Format(Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                                rowPayKeep("決標金額") = Format(Val(PayKeep.Rows(0)("決標數") & ""), "#,#")
                                rowPayKeep("動支金額") = Format(Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                                rowPayKeep("暫付日期") = Format(Val(PayKeep.Rows(0)("累計分配數") & "") - Val(PayKeep.Rows(0)("標餘款") & "") - Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                                rowPayKeep("暫付金額") = Format(Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                                rowPayKeep("實支日期") = Format(Val(PayKeep.Rows(0)("繳回款") & ""), "#,#")
                                rowPayKeep("實支金額") = Format(Val(PayKeepReal.Rows(0)("實支數") & ""), "#,#")
                                rowPayKeep("動支餘額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") - Val(PayKeep.Rows(0)("實支數") & "") - Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                                ReturnDT.Rows.Add(rowPayKeep)
                                ' The cumulative row has no start date and a start month of -1, so
                                ' it covers everything up to the period end; this call also passes
                                ' the selected team.
                                PayKeep = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(Nothing, ShowRealEd, Nothing, atoi(intDefYear), DDLTeamName.SelectedValue, _
                                            atoi(strMyOulYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, _
                                            strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                            False, False, False, False, Nothing, Nothing, Nothing, 1, Nothing, Nothing, _
                                            DateAndTime.Month(ShowRealEd), -1, Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                            Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")
                                rowPayKeep = ReturnDT.NewRow
                                rowPayKeep("DataGroupNo") = Format(intStartMonth, "00#")
                                rowPayKeep("DataNo") = i + 2
                                rowPayKeep("DataDate") = "中華民國" & ShowRealBg.Split("/")(0) & "年" & ShowRealBg.Split("/")(1) & "月" & ShowRealBg.Split("/")(2) & "日  至 " & ShowRealEd.Split("/")(0) & "年" & ShowRealEd.Split("/")(1) & "月" & ShowRealEd.Split("/")(2) & "日"
                                rowPayKeep("增減調整數") = Val(PayBook.Rows(k)("預算金額").split(";")(1)) + Val(PayBook.Rows(k)("預算金額").split(";")(2))
                                rowPayKeep("全年預算數") = Val(PayBook.Rows(k)("預算金額").Split(";")(0))
                                rowPayKeep("全年簽證數") = PayBook.Rows(k)("會簽數")
                                rowPayKeep("全年可用數") = Val(rowPayKeep("全年預算數") & "") + Val(PayBook.Rows(k)("預算金額").Split(";")(1)) + Val(PayBook.Rows(k)("預算金額").Split(";")(2))
                                rowPayKeep("保留標餘款") = PayBook.Rows(k)("標餘款")
                                rowPayKeep("剩餘可用數") = rowPayKeep("全年可用數") - rowPayKeep("全年簽證數") - rowPayKeep("保留標餘款")
                                rowPayKeep("預算來源") = strMyBgtSourceName
                                rowPayKeep("承辦業務") = strMyBizName
                                rowPayKeep("支出性質") = strMyAccKindName
                                rowPayKeep("計畫名稱") = strMyPlanName
                                rowPayKeep("計畫名稱1") = strMyPlanName1
                                rowPayKeep("計畫名稱2") = strMyPlanName2
                                rowPayKeep("計畫名稱3") = strMyPlanName3
                                rowPayKeep("用途別科目") = strMyOulName
                                rowPayKeep("預算單位") = strMyBgtDepName
                                If (DateAndTime.Year(ShowRealBg) = DateAndTime.Year(ShowRealEd) _
                                    And DateAndTime.Month(ShowRealBg) = DateAndTime.Month(ShowRealEd) _
                                    And DateAndTime.Day(ShowRealBg) = 1 _
                                    And DateAndTime.Day(ShowRealEd) = Date.DaysInMonth(DateAndTime.Year(ShowRealEd), DateAndTime.Month(ShowRealEd))) Then
                                    rowPayKeep("摘要") = "        截至本月止累計數 "
                                Else
                                    rowPayKeep("摘要") = "        截至本期間止累計數 "
                                End If
                                rowPayKeep("動支編號") = Format(Val(PayKeep.Rows(0)("累計分配數") & ""), "#,#")
                                rowPayKeep("簽證金額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") + Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                                rowPayKeep("決標日期") = Format(Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                                rowPayKeep("決標金額") = Format(Val(PayKeep.Rows(0)("決標數") & ""), "#,#")
                                rowPayKeep("動支金額") = Format(Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                                rowPayKeep("暫付日期") = Format(Val(PayKeep.Rows(0)("累計分配數") & "") - Val(PayKeep.Rows(0)("標餘款") & "") - Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                                rowPayKeep("暫付金額") = Format(Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                                rowPayKeep("實支日期") = Format(Val(PayKeep.Rows(0)("繳回款") & ""), "#,#")
                                rowPayKeep("實支金額") = Format(Val(PayKeep.Rows(0)("實支數") & ""), "#,#") & " "
                                rowPayKeep("動支餘額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") - Val(PayKeep.Rows(0)("實支數") & "") - Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                                ReturnDT.Rows.Add(rowPayKeep)

                            End If
                        Next
                    Else
                        ' When a group has no detail rows, only the period-total and cumulative
                        ' rows are written, with DataNo 1 and 2.
                        rowPayKeep = ReturnDT.NewRow
                        intStartMonth = intStartMonth + 1
                        PayKeep = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(Nothing, ShowRealEd, ShowRealBg, atoi(intDefYear), Nothing, _
                                                atoi(strMyOulYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, _
                                                strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                                False, False, False, False, Nothing, Nothing, Nothing, 1, Nothing, Nothing, _
                                                DateAndTime.Month(ShowRealEd), DateAndTime.Month(ShowRealBg), Nothing, True, True, True, True, True, 1, Nothing, 3, 0, True, "0", "-1", _
                                                Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

                        rowPayKeep = ReturnDT.NewRow
                        rowPayKeep("DataGroupNo") = Format(intStartMonth, "00#")
                        rowPayKeep("DataNo") = 1
                        rowPayKeep("DataDate") = "中華民國" & ShowRealBg.Split("/")(0) & "年" & ShowRealBg.Split("/")(1) & "月" & ShowRealBg.Split("/")(2) & "日  至 " & ShowRealEd.Split("/")(0) & "年" & ShowRealEd.Split("/")(1) & "月" & ShowRealEd.Split("/")(2) & "日"
                        rowPayKeep("增減調整數") = Val(PayBook.Rows(k)("預算金額").split(";")(1)) + Val(PayBook.Rows(k)("預算金額").split(";")(2))
                        rowPayKeep("全年預算數") = Val(PayBook.Rows(k)("預算金額").Split(";")(0))
                        rowPayKeep("全年簽證數") = PayBook.Rows(k)("會簽數")
                        rowPayKeep("全年可用數") = Val(rowPayKeep("全年預算數") & "") + Val(PayBook.Rows(k)("預算金額").Split(";")(1)) + Val(PayBook.Rows(k)("預算金額").Split(";")(2))
                        rowPayKeep("保留標餘款") = PayBook.Rows(k)("標餘款")
                        rowPayKeep("剩餘可用數") = rowPayKeep("全年可用數") - rowPayKeep("全年簽證數") - rowPayKeep("保留標餘款")
                        rowPayKeep("預算來源") = strMyBgtSourceName
                        rowPayKeep("承辦業務") = strMyBizName
                        rowPayKeep("支出性質") = strMyAccKindName
                        rowPayKeep("計畫名稱") = strMyPlanName
                        rowPayKeep("計畫名稱1") = strMyPlanName1
                        rowPayKeep("計畫名稱2") = strMyPlanName2
                        rowPayKeep("計畫名稱3") = strMyPlanName3
                        rowPayKeep("用途別科目") = strMyOulName
                        rowPayKeep("預算單位") = strMyBgtDepName
                        If (DateAndTime.Year(ShowRealBg) = DateAndTime.Year(ShowRealEd) _
                            And DateAndTime.Month(ShowRealBg) = DateAndTime.Month(ShowRealEd) _
                            And DateAndTime.Day(ShowRealBg) = 1 _
                            And DateAndTime.Day(ShowRealEd) = Date.DaysInMonth(DateAndTime.Year(ShowRealEd), DateAndTime.Month(ShowRealEd))) Then
                            rowPayKeep("摘要") = "        本月( " & intMonth & "月 )合計"
                        Else
                            rowPayKeep("摘要") = "        本期間合計"
                        End If
                        rowPayKeep("動支編號") = Format(PayKeep.Rows(0)("累計分配數"), "#,#")
                        rowPayKeep("簽證金額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") + Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                        rowPayKeep("決標日期") = Format(Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                        rowPayKeep("決標金額") = Format(Val(PayKeep.Rows(0)("決標數") & ""), "#,#")
                        rowPayKeep("動支金額") = Format(Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                        rowPayKeep("暫付日期") = Format(Val(PayKeep.Rows(0)("累計分配數") & "") - Val(PayKeep.Rows(0)("標餘款") & "") - Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                        rowPayKeep("暫付金額") = Format(Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                        rowPayKeep("實支日期") = Format(Val(PayKeep.Rows(0)("繳回款") & ""), "#,#")
                        rowPayKeep("實支金額") = Format(Val(PayKeep.Rows(0)("實支數") & ""), "#,#") & " "
                        rowPayKeep("動支餘額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") - Val(PayKeep.Rows(0)("實支數") & "") - Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")

                        ReturnDT.Rows.Add(rowPayKeep)

                        ' The cumulative totals use no start date and a start month of -1, as in
                        ' the branch above, but pass Nothing where that branch passes the team.
                        PayKeep = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(Nothing, ShowRealEd, Nothing, atoi(intDefYear), Nothing, _
                                                                atoi(strMyOulYear), strMyBgtSource, strMyAccKind, strMyBgtUnitNo, strMyWorkUnitNo, _
                                                                strMyBizCode, strMyPlanCode, If(DDLOul.SelectedValue <> "", DDLOul.SelectedValue, strMyOulCode), Trim(TBStaffName.Text), Nothing, Nothing, Nothing, Nothing, _
                                                                False, False, False, False, Nothing, Nothing, Nothing, 1, Nothing, Nothing, _
                                                                DateAndTime.Month(ShowRealEd), -1, Nothing, True, True, True, True, True, 1, Nothing, 3, 0, False, "0", "-1", _
                                                                Nothing, Nothing, Nothing, False, Nothing, Nothing, "1")

                        rowPayKeep = ReturnDT.NewRow
                        rowPayKeep("DataGroupNo") = Format(intStartMonth, "00#")
                        rowPayKeep("DataNo") = 2
                        rowPayKeep("DataDate") = "中華民國" & ShowRealBg.Split("/")(0) & "年" & ShowRealBg.Split("/")(1) & "月" & ShowRealBg.Split("/")(2) & "日  至 " & ShowRealEd.Split("/")(0) & "年" & ShowRealEd.Split("/")(1) & "月" & ShowRealEd.Split("/")(2) & "日"
                        rowPayKeep("增減調整數") = Val(PayBook.Rows(k)("預算金額").split(";")(1)) + Val(PayBook.Rows(k)("預算金額").split(";")(2))
                        rowPayKeep("全年預算數") = Val(PayBook.Rows(k)("預算金額").Split(";")(0))
                        rowPayKeep("全年簽證數") = PayBook.Rows(k)("會簽數")
                        rowPayKeep("全年可用數") = Val(rowPayKeep("全年預算數") & "") + Val(PayBook.Rows(k)("預算金額").Split(";")(1)) + Val(PayBook.Rows(k)("預算金額").Split(";")(2))
                        rowPayKeep("保留標餘款") = PayBook.Rows(k)("標餘款")
                        rowPayKeep("剩餘可用數") = rowPayKeep("全年可用數") - rowPayKeep("全年簽證數") - rowPayKeep("保留標餘款")
                        rowPayKeep("預算來源") = strMyBgtSourceName
                        rowPayKeep("承辦業務") = strMyBizName
                        rowPayKeep("支出性質") = strMyAccKindName
                        rowPayKeep("計畫名稱") = strMyPlanName
                        rowPayKeep("計畫名稱1") = strMyPlanName1
                        rowPayKeep("計畫名稱2") = strMyPlanName2
                        rowPayKeep("計畫名稱3") = strMyPlanName3
                        rowPayKeep("用途別科目") = strMyOulName
                        rowPayKeep("預算單位") = strMyBgtDepName
                        If (DateAndTime.Year(ShowRealBg) = DateAndTime.Year(ShowRealEd) _
                            And DateAndTime.Month(ShowRealBg) = DateAndTime.Month(ShowRealEd) _
                            And DateAndTime.Day(ShowRealBg) = 1 _
                            And DateAndTime.Day(ShowRealEd) = Date.DaysInMonth(DateAndTime.Year(ShowRealEd), DateAndTime.Month(ShowRealEd))) Then
                            rowPayKeep("摘要") = "        截至本月止累計數 "
                        Else
                            rowPayKeep("摘要") = "        截至本期間止累計數 "
                        End If

                        rowPayKeep("動支編號") = Format(Val(PayKeep.Rows(0)("累計分配數") & ""), "#,#")
                        rowPayKeep("簽證金額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") + Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                        rowPayKeep("決標日期") = Format(Val(PayKeep.Rows(0)("標餘款") & ""), "#,#")
                        rowPayKeep("決標金額") = Format(Val(PayKeep.Rows(0)("決標數") & ""), "#,#")
                        rowPayKeep("動支金額") = Format(Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                        rowPayKeep("暫付日期") = Format(Val(PayKeep.Rows(0)("累計分配數") & "") - Val(PayKeep.Rows(0)("標餘款") & "") - Val(PayKeep.Rows(0)("會簽數") & ""), "#,#")
                        rowPayKeep("暫付金額") = Format(Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                        rowPayKeep("實支日期") = Format(Val(PayKeep.Rows(0)("繳回款") & ""), "#,#")
                        rowPayKeep("實支金額") = Format(Val(PayKeep.Rows(0)("實支數") & ""), "#,#") & " "
                        rowPayKeep("動支餘額") = Format(Val(PayKeep.Rows(0)("會簽數") & "") - Val(PayKeep.Rows(0)("實支數") & "") - Val(PayKeep.Rows(0)("暫付數") & ""), "#,#")
                        ReturnDT.Rows.Add(rowPayKeep)

                    End If
                End With
            Next k
        Next
        ' The export groups the rows by the same column that ShowRpt01 fills with the per-group
        ' counter.
        tmpGroupField = "DataGroupNo"
        Return ReturnDT
    End Function

    ''' <summary>
    ''' A new budget department refreshes its dependants in order: businesses, then plans filtered
    ''' by the department, then outlays for the plan now selected. No preselection codes are passed.
    ''' </summary>
    Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        LoadBizData()
        Call LoadPlanData()
        Call LoadOulData()
    End Sub

    ''' <summary>
    ''' Fills the business list with "version:bizCode" values for the default year. Under mod "2" it
    ''' is filtered by the selected budget department, otherwise by the user's own department.
    ''' </summary>
    Private Sub LoadBizData(Optional ByVal parBizCode As String = Nothing)
        If strModFlag = "2" Then
            WebDDListFun.SetItems(Me.DDLBiz, GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, Me.DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        Else
            WebDDListFun.SetItems(Me.DDLBiz, GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, strDefDepNo, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        End If
        ' The search key is the default year, ":" and the code, e.g. "112:B5"; with no code it
        ' searches for "112:".
        Me.DDLBiz.SelectedIndex = WebDDListFun.FindIdx(Me.DDLBiz.Items, intDefYear & ":" & parBizCode, False)
    End Sub

End Class
