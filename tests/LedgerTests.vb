Imports DB.LSBAct.DAT
Imports Reports

''' <summary>The budget-control ledgers on GetPayBookDT, and the rules they rest on.</summary>
Public Class LedgerTests

    Public Sub New()
        PayData.Load()
        ' 丁 is carried from an earlier year (budget kind 1); 戊 is paid on postage (0437) in May.
        Store.Run("Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (113, '0437', N'郵電費', 2)",
                  "Insert Into actMain (acmYear, acmNo, acmWordNum, acmPayName, acmMemo, acmMarkDate, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo, acmPassMod, acmBgtKind) Values " &
                  "(113, 21, '1130021', N'丁公司', N'結轉丁', '2024/1/10', 'D01', 'D01', N'王小明', 1, '1'), (113, 22, '1130022', N'戊公司', N'郵電戊', '2024/5/2', 'D01', 'D01', N'王小明', 1, '0')",
                  "Insert Into actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney, acvAccKind) Values (113, 21, 1, 113, '0101', '0251', 150, '1'), (113, 22, 1, 113, '0101', '0437', 250, '1')",
                  "Insert Into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMemo, acpMarkDate, acpPrePayFlag, acpPassMod) Values (113, 22, 0, 113, 3, N'付郵電', '2024/5/10', '0', 6)",
                  "Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvMoney) Values (113, 22, 1, 0, 0, 0, 0, 113, 3, 1, '0101', 250)")
    End Sub

    Private Shared Function Line(ByVal Rows As List(Of String()), ByVal Number As String) As String()
        Return Rows.First(Function(r) r.Length > 3 AndAlso r(2) = Number)
    End Function

    ''' <summary>The first total row of that label after the line with that number.</summary>
    Private Shared Function Total(ByVal Rows As List(Of String()), ByVal Label As String, Optional ByVal After As String = "1130001-0-1-0-0") As String()
        Return Rows.Skip(Rows.IndexOf(Line(Rows, After))).First(Function(r) r.Length > 3 AndAlso r(3).Trim = Label)
    End Function

    <Fact>
    Public Sub TheLedgerListsEachCommitmentAwardAndPayment()
        ' 50 of source 20's budget is frozen.
        Store.Run("Insert Into bgtBudget (bgtYear, bgtNo, bgtDate, bgtDepCode, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtAccKind, bgtBgtSourceCode, bgtMoney, bgtKind) Values (113, 8, '2024/1/1', 'D01', 113, '0101', '0251', '1', '20', 50, '1')")
        Dim Rows = Site.Rows(Site.Print("R0101", True))
        Assert.Equal({"1,000", "0"}, Line(Rows, "1130001-0-0-0-0")(4).Split(ChrW(10)))
        Assert.Equal({"800", "甲公司"}, Line(Rows, "1130001-0-1-0-0")(6).Split(ChrW(10)))
        ' The payment of 500 leaves 300 of the award to draw.
        Assert.Equal({"500", "300"}, Line(Rows, "1130001-0-1-1-0").Skip(11).Take(2).Select(Function(c) c.Trim))
        Assert.Equal("結轉(王小明)結轉丁", Line(Rows, "1130021-0-0-0-0")(3))
        Assert.Equal("500", Total(Rows, "本期間合計")(11).Trim)
        ' Source 20's group has no lines; its heading still shows what is frozen.
        Assert.Contains(Rows, Function(r) r.Length > 7 AndAlso r(0) = "全年預算數" AndAlso r(5) = "200" AndAlso r(7) = "50")
        ' Every group, lines or not, comes under its own heading: the title first, the plan's levels named.
        Assert.Equal(Rows.Where(Function(r) r.Length > 3 AndAlso r(3).Trim = "截至本期間止累計數").Count, Rows.Where(Function(r) r.Length = 1 AndAlso r(0) = "預算控制備查簿").Count)
        Assert.Contains(Rows, Function(r) r.Length = 1 AndAlso r(0).StartsWith("計畫：一般行政 行政管理"))
    End Sub

    <Fact>
    Public Sub MonthByMonthAndFromAStartDateTheTotalsSplit()
        Dim Rows = Site.Rows(Site.Print("R0101", True, "CBMonthly", "on"))
        ' March holds the commitment and its award, April the payment.
        Assert.Equal({"1,000", "800"}, {Total(Rows, "本月( 3月 )合計")(4), Total(Rows, "本月( 3月 )合計")(7)})
        Assert.Equal("500", Total(Rows, "本月( 4月 )合計", "1130001-0-1-1-0")(11).Trim)
        Assert.Equal("1,150", Total(Rows, "截至本月止累計數")(4))
        ' From 4/1 the period lists only the payment, the year to date totals everything before it too.
        Rows = Site.Rows(Site.Print("R0201", True, "TBBDate", "113/04/01"))
        Assert.Equal("中華民國113年04月01日  至 113年12月31日", Rows(1)(0))
        Assert.DoesNotContain(Rows, Function(r) r.Length > 3 AndAlso r(2) = "1130001-0-1-0-0")
        Assert.Equal({"500", "1,150"}, {Total(Rows, "本期間合計", "1130001-0-1-1-0")(4), Total(Rows, "截至本期間止累計數", "1130001-0-1-1-0")(4)})
    End Sub

    <Fact>
    Public Sub Report5ListsThePostagePaid()
        ' The plan, picked after the unit, comes from its list as "year:code".
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        Dim Path As String = "FrmPrint01.aspx?MenuID=R0105"
        Dim Page As String = Browser.PostBack(Path, Browser.Html(Path), "DDLBgtDep", "DDLBgtDep", "D01").Content.ReadAsStringAsync.Result
        Dim Rows = Site.Rows(Browser.PostBack(Path, Page, "", "DDLPlan", "113:0101", "TBBDate", "113/01/01", "TBEDate", "113/12/31", "CBDownLoad", "on", "BtnPrint", "列印"))
        Dim Paid = Rows.First(Function(r) r.Length > 0 AndAlso r(0) = "1")
        Assert.Equal({"郵電戊", "250", "會計室", "戊公司", "113/05"}, {Paid(2), Paid(3), Paid(4), Paid(5), Paid(7)})
    End Sub

    <Fact>
    Public Sub FrmPrint04And05PrintTheirLedgers()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        For Each Menu In {"FrmPrint04.aspx?MenuID=R0401", "FrmPrint04.aspx?MenuID=R0404", "FrmPrint04.aspx?MenuID=R0405", "FrmPrint05.aspx?MenuID=R0504", "FrmPrint05.aspx?MenuID=R0505"}
            Dim Rows = Site.Rows(Browser.PostBack(Menu, Browser.Html(Menu), "", "TBBDate", "113/01/01", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "CBDownLoad", "on", "BtnPrint", "列印"))
            Assert.Contains("()付款甲", Line(Rows, "1130001-0-1-1-0"))
            ' The heading takes the title from the first of the group's rows that has one.
            Assert.Contains(Rows(0)(0), {"預算控制備查簿", "動支資料明細表"})
        Next
        ' The order flag titles FrmPrint05's ledger 動支資料明細表 and orders it by number.
        Dim Path As String = "FrmPrint05.aspx?MenuID=R0501"
        Dim Ordered = Site.Rows(Browser.PostBack(Path, Browser.Html(Path), "", "TBBDate", "113/01/01", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "CBOrderFlag", "on", "CBDownLoad", "on", "BtnPrint", "列印"))
        Assert.Equal("動支資料明細表", Ordered(0)(0))
        Dim Numbers = Ordered.Where(Function(r) r.Length > 3 AndAlso r(2).StartsWith("113")).Select(Function(r) r(2)).Distinct.ToList
        Assert.Equal(Numbers.OrderBy(Function(n) n, StringComparer.Ordinal), Numbers)
    End Sub

    <Fact>
    Public Sub LedgerLinesShowEachKindInItsColumnAndReturnsCountUpToTheEnd()
        Dim Lines = ReportFun.GetPayBookDT(Nothing, "113/12/31", Nothing, 113, acmBgtUnitNo:="D02").Select("", "acmMonth, acmDay")
        ' 乙: the commitment's rest, the prepayment still open, then its settlement with 100 back.
        Assert.Equal({"200 0 0 0 0", "0 400 0 0 0", "0 0 300 300 100"}, Lines.Select(Function(r) String.Join(" ", {"動支餘額", "暫付金額", "實支金額", "轉正數", "繳回款"}.Select(Function(c) CDec(r(c)).ToString("0")))))
        Assert.Equal(0.0, ReportFun.GetSumAdjustMoney("113/04/15", Nothing, 113, 2, 1))
        Assert.Equal(100.0, ReportFun.GetSumAdjustMoney("113/04/30", Nothing, 113, 2, 1))
        Assert.Equal(0.0, ReportFun.GetSumAdjustMoney("113/04/30", Nothing, 113, 2, 1, 1, 1, LevelFlag:=True))
    End Sub

    <Fact>
    Public Sub TheLedgerMembersNoPageCallsWorkWhenCalled()
        Dim V3 = ReportsClass.ShowRpt100V3("預", "113/12/31", "113/01/01", 113, Nothing, 113, acmBgtUnitNo:="D01")
        Assert.Contains(V3.Rows.Cast(Of DataRow), Function(r) r("摘要").ToString.EndsWith("付款甲"))
        ' What SysKind RALRITOR shows as 應付費用 on 甲's lines: the 1000 committed less the 500 paid.
        Assert.Equal(500.0, ReportsClass.GetGetEstimateMoneySum1(113, 1, -1, "113/12/31", "113/01/01"))
        Dim Book As New RptPayBook
        Book.SetDataTable = New DataTable
        Book.Dispose()
    End Sub

End Class
