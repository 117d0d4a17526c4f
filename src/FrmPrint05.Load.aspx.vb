' Sets up a report-printing page from the menu entry named by the MenuID query string. The page
' reads that entry's mnuMode string of "key=value" pairs joined by "&". On the first load these
' pairs build a string of one-character grouping codes, preselect level checkboxes and set report
' flags. On a postback only the report flags are read again. ListBox1 is then rearranged to match
' the grouping string, and on the first load the date range and the dropdowns are filled. Changing
' the budget department rebuilds the business, plan and Oul lists through LoadBizData,
' LoadPlanData and LoadOulData, each of which filters by strModFlag.
Imports System.Web.UI.WebControls
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ
Imports ToolsFun

Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

#Region "  Page_Load  "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim strOulCode As String
        Dim i As Integer

        BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' These page-level fields are set again from Session on every request, postbacks included,
        ' because a new page instance is built for each request and the Load helpers and event
        ' handlers read them.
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

        Dim strMenuCode As String '功能選單代碼，有些是有權限管制的

        strMenuCode = Request.QueryString("MenuID")

        ' In VB an empty string equals Nothing, so both a missing and an empty MenuID take the
        ' permission-denied branch further down.
        If strMenuCode <> Nothing Then
            Dim mnuHT As SortedList

            mnuHT = SysDataDT.GetMenuModeDT(strMenuCode, Nothing)

            ' Appending "" turns a missing key into an empty string, so a menu code with no
            ' matching entry is treated as no permission, and Response.End stops the request.
            If mnuHT("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()

            ElseIf Not IsPostBack Then
                Dim strArr() As String
                Dim strTempField As String

                'mnuMode="mod=1&PlanCodeFlag=1"
                strArr = Split(mnuHT("mnuMode") & "", "&")
                ' Each pair is split on "=" and its key is lowercased, so key matching ignores
                ' case. The matching branches append codes in the order the pairs appear, e.g.
                ' "TeamCodeFlag=1&AccKindFlag=0&PlanCodeFlag=1" yields "帳計".
                For i = 0 To UBound(strArr)

                    strTempField = LCase(Split(strArr(i), "=")(0))

                    If strTempField = LCase("FieldStr") Then
                        ' The FieldStr value is appended as it stands, so it can add several codes
                        ' at once, in its own order.
                        TBGroupFiled.Value = TBGroupFiled.Value & Split(strArr(i), "=")(1)

                    ElseIf strTempField = LCase("TeamCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "帳"
                        End If

                    ElseIf strTempField = LCase("AccKindFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "門"
                        End If

                    ElseIf strTempField = LCase("bgtSourceFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "來"
                        End If

                    ElseIf strTempField = LCase("BgtDepCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "預"
                        End If

                    ElseIf strTempField = LCase("WorkDepCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "申"
                        End If

                    ElseIf strTempField = LCase("PlanCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "計"
                        End If

                    ElseIf strTempField = LCase("OulCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "用"
                        End If

                    ElseIf strTempField = LCase("BgtYearFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "版"
                        End If

                    ElseIf strTempField = LCase("TotalFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "總"
                        End If

                    ElseIf strTempField = LCase("BizCodeFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "承"
                        End If

                    ElseIf strTempField = LCase("BizField") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "辦"
                        End If

                    ElseIf strTempField = LCase("BidField") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "決"
                        End If

                    ElseIf strTempField = LCase("SubPlanFlag") Then
                        If Split(strArr(i), "=")(1) & "" = "1" Then
                            TBGroupFiled.Value = TBGroupFiled.Value & "分"
                        End If

                    ElseIf strTempField = LCase("PlanLevel") Then
                        If Split(strArr(i), "=")(1) & "" <> "" Then
                            Dim strLevel() As String
                            Dim k As Integer

                            ' Listed levels map to item indexes with an offset of 2, e.g.
                            ' "PlanLevel=2,4" selects items 0 and 2 of CBLPlanLevel.
                            strLevel = Split(strArr(i), "=")(1).Split(","c)
                            For k = 0 To UBound(strLevel)
                                Me.CBLPlanLevel.Items(CDbl(strLevel(k)) - 2).Selected = True
                            Next
                        End If

                    ElseIf strTempField = LCase("OulLevel") Then
                        If Split(strArr(i), "=")(1) & "" <> "" Then
                            Dim strLevel() As String
                            Dim k As Integer

                            ' OulLevel uses an offset of 1, so "OulLevel=1,3" selects items 0 and
                            ' 2 of CBLOulLevel.
                            strLevel = Split(strArr(i), "=")(1).Split(","c)
                            For k = 0 To UBound(strLevel)
                                Me.CBLOulLevel.Items(CDbl(strLevel(k)) - 1).Selected = True
                            Next
                        End If

                    ElseIf strTempField = LCase("PlanKind") Then

                    ElseIf strTempField = LCase("OulKind") Then

                    ElseIf strTempField = LCase("RptFlag") Then
                        strRptFlag = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("RptKind") Then
                        strRptKind = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("mod") Then
                        strModFlag = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("OulCode") Then
                        ' strOulCode is local and is set only on this first-load path; it is
                        ' passed to LoadOulData later on the first load.
                        strOulCode = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("DataLevel") Then
                        strDataLevel = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("rptName") Then
                        strrptName = Split(strArr(i), "=")(1) & ""

                    End If

                Next

            Else
                ' On a postback only the report flags are parsed again. The grouping string and
                ' the level checkboxes keep the values that were posted back.
                Dim strArr() As String
                Dim strTempField As String

                'mnuMode="mod=1&PlanCodeFlag=1"
                strArr = Split(mnuHT("mnuMode") & "", "&")
                For i = 0 To UBound(strArr)

                    strTempField = LCase(Split(strArr(i), "=")(0))

                    If strTempField = LCase("RptFlag") Then
                        strRptFlag = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("RptKind") Then
                        strRptKind = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("mod") Then
                        strModFlag = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("DataLevel") Then
                        strDataLevel = Split(strArr(i), "=")(1) & ""

                    ElseIf strTempField = LCase("rptName") Then
                        strrptName = Split(strArr(i), "=")(1) & ""

                    End If

                Next

            End If

        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '===============================
        'UI 事件
        Dim strGroupField As String

        ' On a postback this holds the value posted from the client, so the rearrangement below
        ' follows any change the client made.
        strGroupField = TBGroupFiled.Value

        Dim mLBI As ListItem

        ' Every item is first moved from ListBox1 to ListBox2. The loop counts down so RemoveAt
        ' does not shift the indexes still to be visited.
        For i = Me.ListBox1.Items.Count - 1 To 0 Step -1
            Me.ListBox2.Items.Add(Me.ListBox1.Items(i))
            Me.ListBox1.Items.RemoveAt(i)
        Next

        ' Items are then taken back into ListBox1 in the order of the grouping characters, so "計帳"
        ' puts the item with value 計 before 帳. Characters with no matching item are skipped.
        For i = 0 To strGroupField.Length - 1
            mLBI = Me.ListBox2.Items.FindByValue(strGroupField(i))
            If Not mLBI Is Nothing Then
                Me.ListBox1.Items.Add(mLBI)
                Me.ListBox2.Items.Remove(mLBI)
            End If
        Next
        '===============================

        If Not IsPostBack Then

            TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/1")

            ' intDefYear is offset by 1911 to get the calendar year. For a past year (111 while
            ' today is in 2023, since 2023 - 1911 = 112) the range is 2022/01/01 to 2022/12/31.
            ' Otherwise it is the current month, from the 1st to its last day in the default year.
            If intDefYear < Date.Today.Year - 1911 Then
                TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/01/01")
                TBEDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/12/31")

            Else
                TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/1")

                TBEDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/" & _
                                                    Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))

            End If

            LoadYearData()

            ' With mod=2 all teams and departments are listed with a "......" entry. Otherwise
            ' only the session user's team is listed, with no such entry, and only the user's
            ' department.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(DDLTeamName, BasicDataDT.GetTeamDT(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, False)
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            Else
                WebDDListFun.SetItems(DDLTeamName, BasicDataDT.GetTeamDT(Nothing, strDefTeamNo, Nothing, Nothing, Nothing, Nothing), Nothing, Nothing, False, False)
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            End If

            WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLAccKind, BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLBgtSource, BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)

            ' These run after DDLBgtDep is filled, because LoadBizData and LoadPlanData read its
            ' SelectedValue.
            LoadBizData()
            LoadPlanData()
            LoadOulData(strOulCode)

            '附加其他所須控制項
            Select Case strRptFlag

                ' RptFlag only adds controls. "1" shows the monthly, order and memo options. "2"
                ' and "60" show the audit panels and hide the begin date. "4" hides the begin
                ' date. "3" and "5" change nothing.
                Case "1" '單位預算月報表
                    Me.CBMonthly.Visible = True
                    Me.CBOrderFlag.Visible = True
                    Me.CBMemoType.Visible = True

                Case "2", "60" '單位預算執行明細表
                    Me.panIsAudit.Visible = True
                    Me.panIsAuditName.Visible = True
                    Me.TBBDate.Visible = False

                Case "3"

                Case "4"
                    Me.TBBDate.Visible = False

                Case "5"

            End Select

            '設定資料層級
            Me.CBShowLevel.Checked = IIf(strDataLevel & "" = "1", True, False)

        End If

    End Sub

#End Region

    ''' <summary>
    ''' A new budget department rebuilds the dependent lists in the same order as the first load.
    ''' LoadOulData gets Nothing here, so the menu's OulCode is not applied again.
    ''' </summary>
    Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        LoadBizData()
        LoadPlanData()
        LoadOulData(Nothing)
    End Sub

    Private Sub LoadBizData()

        ' With mod=2 the business list follows the selected budget department. Otherwise it always
        ' uses the session default department, whatever is selected. The BizCode value joins
        ' version and code with ":", e.g. version 3, code 15 gives "3:15".
        If strModFlag = "2" Then
            WebDDListFun.SetItems(DDLBiz, _
                BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", _
                                            intDefYear, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        Else
            WebDDListFun.SetItems(DDLBiz, _
                BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", _
                                            intDefYear, strDefDepNo, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        End If

    End Sub

    Private Sub LoadPlanData()
        Dim strNowDate As String

        ' The date uses the default year with today's month and day. The day is clamped to that
        ' month's length, so a Feb 29 today with intDefYear 111 becomes 2022/2/28.
        strNowDate = CStr(intDefYear + 1911) + "/" + CStr(Date.Today.Month) + "/" + CStr(Math.Min(Date.Today.Day, Date.DaysInMonth(intDefYear + 1911, Date.Today.Month)))

        ' The choice here is the reverse of LoadBizData: mod=2 passes Nothing for the department,
        ' so all plans are listed, while other modes pass DDLBgtDep's selected value.
        If strModFlag = "2" Then
            '編製查詢全部對象:計畫
            MyLibrary.BindDataExt.BindListControl(Me.DDLPlan, _
            BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, strNowDate, 1, _
                                    ":", False, 2, Nothing, Nothing, False, False))
        Else
            '修改為權限查詢
            MyLibrary.BindDataExt.BindListControl(Me.DDLPlan, _
                BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, _
                                        Nothing, strNowDate, 1, ":", False, 2, Nothing, Nothing, False, False) _
                                        )

        End If
        ' Called after DDLPlan has been rebound, both on the first load and after a department
        ' change.
        Me.GetProviesPlan()

    End Sub

End Class
