' Builds the filter screen for a printed report: it checks that the menu entry is allowed, reads
' that entry's option string, and uses it to preset the grouping, level choices and report kind.
' The option string is parsed on every request, but only the first load applies all its keys,
' while postbacks re-read just the scalar settings. Grouping order lives in the hidden
' TBGroupFiled as a run of one-character codes, which are then used to split items between
' ListBox1 and ListBox2. First load also fills the date range and dropdowns, then loads the
' business, plan and usage-category lists in that order.
Imports System.Web.UI.WebControls

Imports ComponentArt.Web.UI

Imports ToolsFun
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ

Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page

#Region " Web Form 設計工具產生的程式碼 "

    '為 Web Form 設計工具的必要項
    '請不要使用程式碼編輯器進行修改。

    '注意: 以下的預留位置宣告是 Web Form 設計工具所必需的。
    '請不要加以刪除或移動。

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objstr As String
        '在此置入使用者程式碼以初始化網頁

        Call BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' Session values are copied into page fields on every request, postbacks included, because
        ' a new page instance starts each request without them.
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

        Dim MenuID As String = Request.QueryString("MenuID")

        ' Comparing a String to Nothing with = treats Nothing as an empty string, so a missing and
        ' an empty MenuID both fall through to the denial branch.
        If Not MenuID = Nothing Then

            Dim MenuMode As SortedList = SysDataDT.GetMenuModeDT(MenuID)

            ' A SortedList returns Nothing for a missing key, and & "" turns that into "", so both
            ' a missing and a blank PK_MnuNo deny access; Response.End stops the rest of the page.
            If MenuMode("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else

                If Not IsPostBack Then
                    Dim y As Integer
                    Dim ModeID As Integer
                    Dim ModeA() As String
                    Dim ModeNameA() As String
                    Dim ModeName As String
                    Dim ModeValueA() As String
                    Dim chkobj As System.Web.UI.HtmlControls.HtmlInputHidden

                    ' mnuMode has the form key=value&key=value; keys are lowercased and matched
                    ' against lowercased constants, so key case does not matter.
                    ModeA = Split(MenuMode("mnuMode") & "", "&")

                    For ModeID = 0 To UBound(ModeA)
                        ModeNameA = Split(ModeA(ModeID), "=")
                        ModeName = LCase(ModeNameA(0))
                        ModeValueA = Split(ModeA(ModeID), "=")

                        Select Case ModeName
                            ' FieldStr appends its whole value as grouping codes; each flag below
                            ' appends one code only when its value is exactly "1", in the order
                            ' the keys appear, and a repeated key appends its code again.
                            Case LCase("FieldStr")
                                chkobj = TBGroupFiled
                                chkobj.Value = chkobj.Value & ModeValueA(1)
                            Case LCase("TeamCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "帳"

                                End If
                            Case LCase("AccKindFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "門"

                                End If
                            Case LCase("bgtSourceFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "來"

                                End If
                            Case LCase("BgtDepCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "預"

                                End If
                            Case LCase("WorkDepCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "申"

                                End If
                            Case LCase("PlanCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "計"
                                End If
                            Case LCase("OulCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "用"

                                End If
                            Case LCase("BgtYearFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "版"

                                End If
                            Case LCase("TotalFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "總"

                                End If
                            Case LCase("BizCodeFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "承"

                                End If
                            Case LCase("BizField")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "辦"

                                End If
                            Case LCase("BidField")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "決"

                                End If
                            Case LCase("SubPlanFlag")
                                If ModeValueA(1) & "" = "1" Then
                                    chkobj = TBGroupFiled
                                    chkobj.Value = chkobj.Value & "分"
                                End If
                            ' PlanLevel is a comma list of level numbers mapped to item index
                            ' level minus 2, so "2,3" selects CBLPlanLevel items 0 and 1.
                            Case LCase("PlanLevel")
                                If ModeValueA(1) & "" <> "" Then
                                    Dim PlanLevelA() As String
                                    PlanLevelA = ModeValueA(1).Split(","c)

                                    For y = 0 To UBound(PlanLevelA)
                                        Me.CBLPlanLevel.Items(CInt(PlanLevelA(y) - 2)).Selected = True
                                    Next
                                End If
                            ' OulLevel maps level minus 1 to the item index, so "1,3" selects
                            ' CBLOulLevel items 0 and 2.
                            Case LCase("OulLevel")
                                If ModeValueA(1) & "" <> "" Then
                                    Dim OulLevelA() As String
                                    OulLevelA = ModeValueA(1).Split(","c)

                                    For y = 0 To UBound(OulLevelA)
                                        Me.CBLOulLevel.Items(CInt(OulLevelA(y) - 1)).Selected = True
                                    Next
                                End If
                            ' These keys are accepted and ignored here.
                            Case LCase("PlanKind")
                            Case LCase("OulKind")
                            Case LCase("RptFlag")
                                strRptFlag = ModeValueA(1) & ""
                            Case LCase("RptKind")
                                strRptKind = ModeValueA(1) & ""
                            Case LCase("mod")
                                strModFlag = ModeValueA(1) & ""
                            ' Kept in a local and passed to LoadOulData further down, which runs
                            ' only on first load.
                            Case LCase("OulCode")
                                objstr = ModeValueA(1) & ""
                            Case LCase("DataLevel") 'UnitForce(部、室、課、組)  1詳列會計單位
                                strDataLevel = ModeValueA(1) & ""

                        End Select
                    Next

                Else
                    ' On postback the checkbox lists and hidden field keep their posted state, so
                    ' only the four plain fields, which are not persisted, are read again.
                    Dim ModeA() As String
                    Dim ModeNameA() As String

                    Dim ModeName As String
                    Dim ModeValueA() As String
                    Dim i As Integer

                    ModeA = Split(MenuMode("mnuMode") & "", "&")
                    For i = 0 To UBound(ModeA)
                        ModeNameA = Split(ModeA(i), "=")
                        ModeName = LCase(ModeNameA(0))
                        ModeValueA = Split(ModeA(i), "=")

                        Select Case ModeName
                            Case LCase("RptFlag")
                                strRptFlag = ModeValueA(1) & ""
                            Case LCase("RptKind")
                                strRptKind = ModeValueA(1) & ""
                            Case LCase("mod")
                                strModFlag = ModeValueA(1) & ""
                            Case LCase("DataLevel")
                                strDataLevel = ModeValueA(1) & ""
                        End Select
                    Next
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        Dim TempStr As String

        ' On postbacks this is the posted value of the hidden field, so any grouping order changed
        ' on the client is what gets rebuilt here.
        TempStr = TBGroupFiled.Value
        ' Every ListBox1 item is moved to ListBox2; walking backwards keeps RemoveAt from shifting
        ' indexes not yet visited.
        For idx As Integer = Me.ListBox1.Items.Count - 1 To 0 Step -1
            ListBox2.Items.Add(Me.ListBox1.Items(idx))
            Me.ListBox1.Items.RemoveAt(idx)
        Next
        ' Each code character is looked up by item value in ListBox2 and moved back, so ListBox1
        ' ends in the order of the codes; codes with no matching item are skipped, and a repeated
        ' code finds nothing the second time.
        For idx As Integer = 0 To TempStr.Length - 1
            Dim LBItem As ListItem
            LBItem = Me.ListBox2.Items.FindByValue(TempStr(idx))
            If LBItem Is Nothing = False Then
                Me.ListBox1.Items.Add(LBItem)
                Me.ListBox2.Items.Remove(LBItem)
            End If
        Next

        If Not IsPostBack Then

            '自動帶出當月年月
            Me.TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/1")
            ' intDefYear sits 1911 below the Gregorian year. A past year gets the whole year: with
            ' 111 in 2024 the range is 2022/01/01 to 2022/12/31. Otherwise the current month of
            ' that year is used: with 113 in May the range is 2024/5/1 to 2024/5/31, the last day
            ' coming from DaysInMonth.
            If intDefYear < Date.Today.Year - 1911 Then
                Me.TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/01/01")
                Me.TBEDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/12/31")
            Else
                Me.TBBDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/1")
                Me.TBEDate.Text = BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))
            End If

            Call LoadYearData() '載入年度資料

            ' Mode "2" lists all teams and departments, each with a "......" first entry. Other
            ' modes pass the session's team or unit number, and the team list gets no such first
            ' entry.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(Me.DDLTeamName, BasicDataDT.GetTeamDT(), "......", Nothing, False, False)
                WebDDListFun.SetItems(Me.DDLBgtDep, BasicDataDT.GetDepDT(), "......", Nothing, False, True)
            Else
                WebDDListFun.SetItems(Me.DDLTeamName, BasicDataDT.GetTeamDT(, strDefTeamNo), , Nothing, False, False)
                WebDDListFun.SetItems(Me.DDLBgtDep, BasicDataDT.GetDepDT(, strDefDepNo), "......", Nothing, False, True)
            End If

            WebDDListFun.SetItems(Me.DDLWorkDep, BasicDataDT.GetDepDT, "......", Nothing, False, True)
            WebDDListFun.SetItems(Me.DDLAccKind, BasicDataDT.GetAccKindDT, "......", Nothing, False, True)

            ' Budget sources are loaded for the default year only.
            WebDDListFun.SetItems(Me.DDLBgtSource, BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)

            ' Called after the dropdowns are filled, in the same order as the budget-department
            ' change handler uses.
            Call LoadBizData()  '載入業務計劃
            Call LoadPlanData() '載入分支計畫   
            Call LoadOulData(objstr)  '載入用途別、科目

            ' Only modes 1, 2 and 4 change which controls show; 3 and 5 leave the page as
            ' designed.
            Select Case strRptFlag
                Case "1"  '計畫明細表　
                    Me.CBMonthly.Visible = True '計畫明細表
                    Me.CBReload.Visible = True '合計餘額              
                    Me.CBOrderFlag.Visible = True '依編號順序                   

                Case "2" '預算表                  
                    Me.TBBDate.Visible = False
                    Me.CBReload.Visible = True '含計畫期間辦理情形

                Case "3" '預算變更表

                Case "4" '概算表
                    Me.TBBDate.Visible = False

                Case "5"
            End Select
            ' The level checkbox is checked only when DataLevel is exactly "1"; a missing key
            ' leaves it unchecked.
            Me.CBShowLevel.Checked = IIf(strDataLevel & "" = "1", True, False)
        End If

    End Sub


    ''' <summary>
    ''' Changing the budget department reloads the three dependent lists in the same order as the
    ''' first load; the option string's OulCode value is not passed here.
    ''' </summary>
    Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged

        Call LoadBizData() '載入業務計劃
        Call LoadPlanData() '載入分支計畫   
        Call LoadOulData()  '載入用途別、科目

    End Sub

End Class
