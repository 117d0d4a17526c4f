Imports DB.LSBAct.DAT
Imports Reports

''' <summary>Budget against execution by group: GetPayGroupDT and the summaries built on it.</summary>
Public Class GroupTests

    Public Sub New()
        PayData.Load()
    End Sub

    Private Shared Function Groups(ByVal GroupOrder As String, Optional ByVal plnLevel As String = Nothing, Optional ByVal TopCnt As Integer = 0, Optional ByVal parBgtKind As String = "-1") As DataTable
        Return ReportFun.GetPayGroupDT(GroupOrder, "113/12/31", Nothing, 113, plnLevel:=plnLevel, TopCnt:=TopCnt, parBgtKind:=parBgtKind)
    End Function

    Private Shared Function Text(ByVal Row As DataRow, ByVal ParamArray Columns() As String) As String
        Return String.Join(" ", Columns.Select(Function(c) If(TypeOf Row(c) Is Decimal, CDec(Row(c)).ToString("0"), Row(c).ToString)))
    End Function

    <Fact>
    Public Sub EachUnitGroupHoldsItsBudgetAndExecution()
        Dim dt = Groups("預群")
        Assert.Equal({"acmBgtUnitNo"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Take(1))
        ' D01: 5000 and the 400 of 112, 200 added, 300 sent to D02; 800 committed, 200 of it
        ' left over from the award, 500 paid, 300 awarded and not yet paid.
        Assert.Equal("D01 5400.0000;200.0000;-300.0000 100.0000;0;0 800 200 500 0 300 800 0", Text(dt.Rows(0), "acmBgtUnitNo", "預算金額", "凍結節約刪減數", "會簽數", "標餘款", "實支數", "暫付數", "決標未執行數", "決標數", "繳回款"))
        ' D02: 600 committed, 400 prepaid and settled as 300 spent and 100 returned.
        Assert.Equal("D02 2000.0000;0;300.0000 500 300 0 100", Text(dt.Rows(1), "acmBgtUnitNo", "預算金額", "會簽數", "實支數", "暫付數", "繳回款"))
    End Sub

    <Fact>
    Public Sub GroupCharactersLevelsTopAndBudgetKindsShapeTheRows()
        Dim Keys As Func(Of DataTable, String) = Function(t) String.Join(",", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).TakeWhile(Function(c) c <> "預算金額"))
        Assert.Equal("acmTeaCode,acvAccKind,acvBgtSourceCode,acmWorkUnitNo,acvOutlayYear,plnPlanCode,oulOutlayCode,acvBizCode,acmWorkUserNo,SubPlanCode", Keys(Groups("帳門來申計用版承辦分總群")))
        Assert.Equal("", Keys(Groups("總群")))
        Assert.Equal(1, Groups("總群").Rows.Count)
        ' The plan level list keeps the plans of those levels: 0101 (3) and not 01 (2).
        Assert.Equal({"0101", "0101"}, Groups("預計", "3").Rows.Cast(Of DataRow).Select(Function(r) r("plnPlanCode")))
        Assert.Equal(4, Groups("預計").Rows.Count)
        Assert.Equal(1, Groups("預計", TopCnt:=1).Rows.Count)
        ' Budget kind 1 is what earlier years carry in, kind 0 this year's budget.
        Assert.StartsWith("400.0000;", Groups("預", parBgtKind:="1").Rows(0)("預算金額").ToString)
        Assert.StartsWith("5000.0000;", Groups("預", parBgtKind:="0").Rows(0)("預算金額").ToString)
    End Sub

    <Fact>
    Public Sub FrmPrint01SummariesByGroupTravelAndTransfers()
        Dim Rows = Site.Rows(Site.Print("R0102", True))
        Dim D01 = Rows.First(Function(r) r.Length > 6 AndAlso r(0) = "D01" AndAlso r(5) = "0101")
        ' 200 - 300 + 5000 less 800 committed, 200 left over and 100 frozen; (500 + 300) / 4900.
        Assert.Equal({"3800", "0.1632653061"}, D01.Skip(15).Take(2))
        ' Report 3 shows what ShowRpt03 computes, not the budget's parts.
        Rows = Site.Rows(Site.Print("R0103", True))
        Assert.Equal({"D01", "800", "500", "0", "0"}, Rows.First(Function(r) r.Length > 0 AndAlso r(0) = "D01"))
        ' Report 4 cuts the plan's alias 2/5/2/2 and shows the transfers in and out and the budget after them.
        Rows = Site.Rows(Site.Print("R0104", True))
        Assert.Equal({"01", "23456", "78", "90", "0251", "5200", "0", "300", "4900"}, Rows.First(Function(r) r.Length > 5 AndAlso r(0) = "01" AndAlso r(4) = "0251").Take(9))
    End Sub

    <Fact>
    Public Sub FrmPrint04And05PrintTheirSummaries()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        For Each Menu In {"FrmPrint04.aspx?MenuID=R0402", "FrmPrint05.aspx?MenuID=R0502", "FrmPrint05.aspx?MenuID=R0503"}
            Dim Response = Browser.PostBack(Menu, Browser.Html(Menu), "", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "CBDownLoad", "on", "BtnPrint", "列印")
            Assert.Contains("D01", Site.Rows(Response).Select(Function(r) If(r.Length > 0, r(0), "")))
        Next
        ' With 辦 the summary goes by whoever handles the documents, in Report02-1, each with the budget of the group.
        Store.Run("Update actMain Set acmWorkUserNo = N'王小明' Where acmNo = 1")
        Dim Path As String = "FrmPrint04.aspx?MenuID=R0403"
        Dim Handled = Browser.PostBack(Path, Browser.Html(Path), "", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "CBDownLoad", "on", "BtnPrint", "列印")
        Assert.Contains("Report02-1", Handled.Content.Headers.GetValues("Content-Disposition").First)
        Dim D01 = Site.Rows(Handled).Where(Function(r) r.Length > 4 AndAlso r(1) = "D01")
        Assert.Equal({"王小明 D01 01 5000", "王小明 D01 0101 5000"}, D01.Select(Function(r) String.Join(" ", r(0), r(1), r(2), r(4))))
        ' 筆數 counts the handlers' rows, each with its budget.
        Dim First = Site.Rows(Browser.PostBack(Path, Browser.Html(Path), "", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "TBMaxRec", "1", "CBDownLoad", "on", "BtnPrint", "列印"))
        Assert.Equal({"王小明 D01 01 5000"}, First.Where(Function(r) r.Length > 4 AndAlso r(1) = "D01").Select(Function(r) String.Join(" ", r(0), r(1), r(2), r(4))))
        ' The audit filter leaves out 甲's payment until it is audited; the payment filter keeps only payments.
        Store.Run("Update actPay Set acpIsAudit = '0' Where acmNo = 1")
        Path = "FrmPrint05.aspx?MenuID=R0502"
        Dim Audited = Site.Rows(Browser.PostBack(Path, Browser.Html(Path), "", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "ddltsbIsAudit", "1", "CBDownLoad", "on", "BtnPrint", "列印"))
        Assert.Equal({"300", "-"}, Audited.First(Function(r) r.Length > 0 AndAlso r(0) = "D01")(11).Split(ChrW(10)).Take(1).Concat(Audited.First(Function(r) r.Length > 0 AndAlso r(0) = "D01")(12).Split(ChrW(10)).Take(1)))
        Dim Paid = Site.Rows(Browser.PostBack(Path, Browser.Html(Path), "", "TBEDate", "113/12/31", "DDLBgtDep", "D01", "ddltsbIsAudit", "", "DDLPay", "1", "CBDownLoad", "on", "BtnPrint", "列印"))
        Assert.Equal("500", Paid.First(Function(r) r.Length > 0 AndAlso r(0) = "D01")(11).Split(ChrW(10))(1))
    End Sub

    <Fact>
    Public Sub ShowRpt02_1AndTheHPAGFCSettingWork()
        Dim Rpt = ReportsClass.ShowRpt02_1("預群", "113/12/31", Nothing, 113, acmBgtUnitNo:="D01")
        Assert.Equal("500" & vbLf & "-", Rpt.Rows(0)("MyPayMoney"))
        ' The tests run with SysKind HPAGFC (App.config): 甲's 1000 committed less the 500 paid is
        ' still to be paid.
        Dim Summary = ReportsClass.ShowRpt02("預計用群", "113/12/31", Nothing, 113, Nothing, 113, acmBgtUnitNo:="D01", plnLevel:="3")
        Assert.Equal("500", Summary.Rows(0)("應付費用"))
        ' Viewed rather than downloaded, the summary counts the same reserve and frozen amounts.
        Dim Viewed = ReportsClass.ShowRpt02("預計用群", "113/12/31", Nothing, 113, Nothing, 113, acmBgtUnitNo:="D01", plnLevel:="3", parDownLoadFlag:=False)
        Assert.Equal(Summary.Rows(0)("可動支餘額"), Viewed.Rows(0)("可動支餘額"))
    End Sub

End Class
