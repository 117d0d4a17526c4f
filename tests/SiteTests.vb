''' <summary>Each page opens from its menu id with its lists filled from the code tables.</summary>
Public Class SiteTests

    ''' <summary>
    ''' The constructor empties the code and budget tables and writes fixed rows, so every test here
    ''' starts from the same codes whatever earlier tests left behind; the tests share one database
    ''' and run one at a time.
    ''' </summary>
    Public Sub New()
        Store.Clear("codDepartName", "codAccKindName", "codTeam", "codBgtSource", "codBizName", "codCtrlDepBiz", "codPlanCode", "codOutlayCode", "bgtBudget")
        ' Only D01 and D02 control a business and have budget, while D03 has neither, which the
        ' last check of the first test relies on; the 112 budget source lets the test show that
        ' only the signed-in year's sources are listed.
        Store.Run("Insert Into codDepartName Values ('D01', N'會計室'), ('D02', N'總務科'), ('D03', N'圖書館')",
               "Insert Into codAccKindName Values ('1', N'經常門')",
               "Insert Into codTeam Values ('T1', N'第一組'), ('T2', N'第二組')",
               "Insert Into codBgtSource Values (113, '20', N'本年度預算'), (112, '30', N'舊預算')",
               "Insert Into codBizName Values (113, 'B01', N'業務一'), (113, 'B02', N'業務二')",
               "Insert Into codCtrlDepBiz Values (113, 'B01', 'D01'), (113, 'B02', 'D02')",
               "Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (113, '01', N'一般行政', 2), (113, '02', N'業務計畫', 2)",
               "Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (113, '0201', N'教育訓練費', 2), (113, '03', N'設備費', 1)",
               "Insert Into bgtBudget (bgtYear, bgtNo, bgtDepCode, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtKind) " &
               "Values (113, 1, 'D01', 113, '01', '0201', 1000, 1), (113, 2, 'D02', 113, '02', '03', 500, 1)")
    End Sub

    <Fact>
    Public Sub EachPageOpensFromItsMenuWithItsListsFilled()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        ' Signed in as D01 in 113, each print page lists its own unit alone as budget unit but
        ' every unit as work unit, and list values come as "year:code", such as 113:B01.
        For Each Path In {"FrmPrint01.aspx?MenuID=R0101", "FrmPrint02.aspx?MenuID=R0301", "FrmPrint04.aspx?MenuID=R0401", "FrmPrint05.aspx?MenuID=R0501"}
            Dim Page As String = Browser.Html(Path)
            ' The leading empty value is the list's blank first option.
            Assert.Equal({"", "D01"}, Site.Options(Page, "DDLBgtDep"))
            Assert.Equal({"", "D01", "D02", "D03"}, Site.Options(Page, "DDLWorkDep"))
            Assert.Equal({"", "1"}, Site.Options(Page, "DDLAccKind"))
            Assert.Equal({"", "113:B01"}, Site.Options(Page, "DDLBiz"))
            Assert.Contains("113:0201", Site.Options(Page, "DDLOul"))
            ' FrmPrint02 is left out of these two checks.
            If Not Path.StartsWith("FrmPrint02") Then
                Assert.Equal({"", "20"}, Site.Options(Page, "DDLBgtSource"))
                ' The team list has no blank option and holds T1, the TeamNo that SignIn posts.
                Assert.Equal({"T1"}, Site.Options(Page, "DDLTeamName"))
            End If
        Next
        ' The unit's plans are those it has budget for; FrmPrint02 lists every plan.
        Assert.DoesNotContain("113:02", Site.Options(Browser.Html("FrmPrint01.aspx?MenuID=R0101"), "DDLPlan"))
        Assert.Contains("113:02", Site.Options(Browser.Html("FrmPrint02.aspx?MenuID=R0301"), "DDLPlan"))
        ' FrmPrint04 and 05 put the menu's group characters in order into ListBox1 and TBGroupFiled.
        For Each Path In {"FrmPrint04.aspx?MenuID=R0401", "FrmPrint05.aspx?MenuID=R0501"}
            Dim Page As String = Browser.Html(Path)
            Assert.Equal({"預", "計", "用"}, Site.Options(Page, "ListBox1"))
            Assert.DoesNotContain("計", Site.Options(Page, "ListBox2"))
            Assert.Contains("value=""預計用""", Page)
        Next
        ' Tab_08_S lists every outlay of 113 after the blank option.
        Assert.Equal({"", "113:0201", "113:03"}, Site.Options(Browser.Html("Tab_08_S.aspx"), "DDLOul"))
        ' FrmPrint05's plans follow "......" and the two 全部 items, also for a unit that has none.
        Browser.SignIn("D03", 113)
        ' The target DDLBgtDep raises that list's change for D03, which has no budget rows.
        Dim Plans As String = Browser.PostBack("FrmPrint05.aspx?MenuID=R0501", Browser.Html("FrmPrint05.aspx?MenuID=R0501"), "DDLBgtDep", "DDLBgtDep", "D03").Content.ReadAsStringAsync.Result
        ' With no plans of its own, D03's list holds just the blank option and the two fixed
        ' items.
        Assert.Equal({"", "A", "B"}, Site.Options(Plans, "DDLPlan"))
    End Sub

    <Fact>
    Public Sub AMissingOrUnknownMenuIsRefused()
        Dim Browser As New Site
        Browser.SignIn()
        ' A page with no MenuID, or one it does not know, shows the alert and draws no lists.
        For Each Path In {"FrmPrint01.aspx", "FrmPrint02.aspx?MenuID=NONE", "FrmPrint04.aspx?MenuID=NONE", "FrmPrint05.aspx"}
            Dim Page As String = Browser.Html(Path)
            Assert.Contains("alert('您沒有權限進入此單元。')", Page)
            Assert.DoesNotContain("<select", Page)
        Next
    End Sub

    <Fact>
    Public Sub ChangingTheBudgetUnitReloadsItsBusinesses()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        For Each Path In {"FrmPrint01.aspx?MenuID=R0110", "FrmPrint02.aspx?MenuID=R0302", "FrmPrint04.aspx?MenuID=R0406", "FrmPrint05.aspx?MenuID=R0506"}
            ' Changing the unit to D02 reloads the businesses from codCtrlDepBiz, where only B02
            ' belongs to D02.
            Dim Page As String = Browser.PostBack(Path, Browser.Html(Path), "DDLBgtDep", "DDLBgtDep", "D02").Content.ReadAsStringAsync.Result
            Assert.Equal({"", "113:B02"}, Site.Options(Page, "DDLBiz"))
        Next
    End Sub

    <Fact>
    Public Sub PickingAPlanReloadsItsOutlays()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        For Each Path In {"FrmPrint04.aspx?MenuID=R0406", "FrmPrint05.aspx?MenuID=R0506"}
            ' Plan 02's only budget row is under outlay 03, so choosing the plan offers 03 but not
            ' 0201.
            Dim Page As String = Browser.PostBack(Path, Browser.Html(Path), "DDLPlan", "DDLPlan", "113:02").Content.ReadAsStringAsync.Result
            Assert.Contains("113:03", Site.Options(Page, "DDLOul"))
            Assert.DoesNotContain("113:0201", Site.Options(Page, "DDLOul"))
        Next
    End Sub

End Class
