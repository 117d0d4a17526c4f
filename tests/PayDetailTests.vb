Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Reports

''' <summary>The reports on the pay-detail set (FrmPrint01 6–9), Tab_08_S's marks, and the set's rules.</summary>
Public Class PayDetailTests

    Public Sub New()
        PayData.Load()
    End Sub

    Private Shared Function Row(ByVal Rows As List(Of String()), ByVal First As String) As String()
        Return Rows.Single(Function(r) r.Length > 0 AndAlso r(0) = First)
    End Function

    <Fact>
    Public Sub Report6ListsThePayeesOfOutlay0251()
        Dim Rows = Site.Rows(Site.Print("R0106", True))
        ' 甲 paid 500 of its award of 800, whose contract ends 2024/12/15; 200 is left of the
        ' commitment after the award and 300 of the award.
        Dim Line = Row(Rows, "00001")
        Assert.Equal({"00001", "113", "甲公司", "決標甲", "行政管理", "", "800", "0", "500", "500", "1000"}, Line.Take(6).Concat(Line.Skip(7).Take(5)))
        Assert.StartsWith("2024/12/15", Line(6))
        Assert.Equal({"總計", "預算總數 7.3千元"}, {Row(Rows, "00003")(3), Row(Rows, "00003")(12)})
    End Sub

    <Fact>
    Public Sub Report7ListsTheSubsidiesByCategory()
        Dim Rows = Site.Rows(Site.Print("R0107", True))
        ' 乙's prepaid 400 was settled as 300 spent and 100 come back; 200 is still committed.
        Assert.Equal({"0401002", "　　乙協會", "補助乙", "行政管理", "300", "200", "500", "100"}, Row(Rows, "0401002").Take(8))
        Assert.Equal("學生獎助", Row(Rows, "0401")(1))
        Assert.Equal("500", Row(Rows, "99")(6))
    End Sub

    <Fact>
    Public Sub Report9ListsWhatTheNextYearCarriesOn()
        ' 1140004 carries 1130002 on, which had no award: 乙's 200 still committed is kept too.
        Store.Run("Insert Into actMain (acmYear, acmNo, acmWordNum, acmPayName, acmMemo, acmMarkDate, acmBgtUnitNo, acmWorkUnitNo, acmPassMod, acmBgtKind, acmbgtYear, acmbgtacmNo) " &
                  "Values (114, 4, '1140004', N'乙協會', N'保留乙', '2025/1/5', 'D02', 'D02', 1, '1', 113, 2)")
        Dim Rows = Site.Rows(Site.Print("R0109", True))
        Assert.Equal({"1", "1140003", "113", "保留甲", "甲公司"}, Row(Rows, "1").Take(5))
        Assert.Equal({"500", "200"}, {Row(Rows, "1")(11), Row(Rows, "2")(11)})
        ' A unit given keeps that unit's carry-on alone, with no line of nothing for 乙's return.
        Dim D02 = ReportsClass.ShowRpt09(113, "D02", Nothing, "113/12/31")
        Assert.Equal({"1140004 200"}, D02.Select("DataNo <> ''").Select(Function(r) r("acmWordNum") & " " & r("TotalKeep")))
    End Sub

    <Fact>
    Public Sub AReportShowsAsHtmlWithoutTheDownloadBox()
        Dim Response = Site.Print("R0106", False)
        Assert.Equal("text/html", Response.Content.Headers.ContentType.MediaType)
        Dim Page As String = Response.Content.ReadAsStringAsync.Result
        Assert.Contains("<td class=""c2"">甲公司</td>", Page)
        Assert.Contains("特別收支明細表", Page)
    End Sub

    <Fact>
    Public Sub Tab08MarksThePaymentsThatReport8Lists()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        Dim Page As String = Browser.PostBack("Tab_08_S.aspx", Browser.Html("Tab_08_S.aspx"), "DDLOul", "DDLOul", "113:0251").Content.ReadAsStringAsync.Result
        ' The outlay's rows: the commitment's rest, the award's rest and the payment, none marked.
        Dim Boxes = Regex.Matches(Page, "name=""(DataGrid1[^""]*CBdgSelect)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        Assert.Equal(3, Boxes.Count)
        Assert.Equal(3, Regex.Matches(Page, "<td>0</td>\s*<td>&nbsp;</td>|<td>0</td>\s*<td>113</td>").Count)
        ' The rows of one document come in no set order: tick the payment's own row, of 500.
        Dim Payment As String = Regex.Match(Regex.Match(Page, "<tr>(?:(?!</tr>).)*500\.0000.*?</tr>", RegexOptions.Singleline).Value, "name=""(DataGrid1[^""]*CBdgSelect)""").Groups(1).Value
        Page = Browser.PostBack("Tab_08_S.aspx", Page, "", "DDLOul", "113:0251", Payment, "on", "BtnSave", "儲存").Content.ReadAsStringAsync.Result
        Assert.Equal(1, CInt(ToolsFun.MsDbFun.GetDbVal("Select Count(*) From RptDtl08 Where acmYear = 113 And acmNo = 1 And acpPayNo = 1 And inspect = 1")))
        Assert.Equal({"行政管理", "500", "500", "決標甲", "甲公司"}, Site.Rows(Site.Print("R0108", True)).Last.Take(5))

        ' Unticking it and saving takes the mark away, and report 8 has nothing left.
        Page = Browser.PostBack("Tab_08_S.aspx", Page, "", "DDLOul", "113:0251", "BtnSave", "儲存").Content.ReadAsStringAsync.Result
        Assert.Equal(0, CInt(ToolsFun.MsDbFun.GetDbVal("Select Count(*) From RptDtl08")))
        Assert.Equal("", Site.Rows(Site.Print("R0108", True)).Last()(0))
    End Sub

    <Fact>
    Public Sub TheSetSplitsEachLineIntoWhatIsReservedPaidAndPrepaid()
        Dim Sql As String = "Select acmNo, acvMoney_Kind, acvMoney_ResFlag, IsNull(acvPrePayFlag, '') As PrePay, acvMoney, IsNull(acvAdjustMoney, 0) As Back From ("
        Dim Whole = Lines(Sql & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL("113/12/31", Nothing, 3, 113) & ") EV")
        ' 乙's prepayment of 400 is closed by the 300 settled and the 100 returned.
        Assert.Equal({"1 1 3  200 0", "1 3 1  300 0", "1 11 1 0 500 0", "2 1 1  200 0", "2 11 1 1 0 0", "2 12 1 0 300 100"}, Whole)
        ' Up to 4/15 the settlement of 4/20 has not happened: the whole prepayment is open.
        Assert.Equal({"2 11 1 1 400 0"}, Lines(Sql & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL("113/04/15", "113/04/02", 3, 113) & ") EV Where acmNo = 2 And acvMoney_Kind > 1"))
        ' From 4/2 on, what happened before is left out.
        Assert.Empty(Lines(Sql & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL("113/12/31", "113/04/02", 3, 113) & ") EV Where acmNo = 1"))
        ' Only the payments and settlements have passed states 6 and 7.
        Assert.Equal({"1 11", "2 11", "2 12"}, Lines("Select acmNo, acvMoney_Kind From (" & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL("113/12/31", Nothing, 3, 113, , , , , , "6,7") & ") EV"))
        ' A level-1 line of 100 takes from 乙's line, whose own row (2) then holds the 100 left.
        Store.Run("Insert Into actMain1 (acmYear, acmNo, acmNo1, acmMarkDate, acmPassMod) Values (113, 2, 1, '2024/4/6', 2)",
                  "Insert Into actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvMoney) Values (113, 2, 1, 1, 1, 100)")
        Assert.Equal({"2 1 2  100 0", "2 2 1  100 0"}, Lines(Sql & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL("113/12/31", Nothing, 3, 113) & ") EV Where acmNo = 2 And acvMoney_Kind < 10"))
    End Sub

    <Fact>
    Public Sub TheMembersNoPageCallsWorkWhenCalled()
        ' ShowRpt07 files 乙's subsidy under its code 0401.
        Dim Rpt07 = ReportsClass.ShowRpt07(113, "113/01/01", "113/12/31")
        Dim Line = Rpt07.Select("DataNo = '0401002'").Single
        Assert.Equal({"　　乙協會", "300", "200", "500", "100"}, {Line("OulName"), Val(Line("Pay")) & "", Val(Line("KeepMoney")) & "", Val(Line("TotalMoney")) & "", Val(Line("ReturnMoney")) & ""})
        Assert.Equal("500", Rpt07.Select("DataNo = '09'").Single()("TotalMoney"))

        ' UpdateInspect marks a key once however often it is called, and unmarks it.
        Dim Cmd As New SqlCommand
        ReportsClass.UpdateInspect(Cmd, True, 113, 1, 1, 0, 0, 1, 1, 113, 1, 1, 0, 0)
        ReportsClass.UpdateInspect(Cmd, True, 113, 1, 1, 0, 0, 1, 1, 113, 1, 1, 0, 0)
        Assert.Equal(1, CInt(ToolsFun.MsDbFun.GetDbVal("Select Count(*) From RptDtl08 Where acpPayNo = 1 And inspect = 1")))
        ReportsClass.UpdateInspect(Cmd, False, 113, 1, 1, 0, 0, 1, 1, 113, 1, 1, 0, 0)
        Assert.Equal(0, CInt(ToolsFun.MsDbFun.GetDbVal("Select Count(*) From RptDtl08")))

        ' GetDataTable sums a year-96 document of word number 09605742... by unit, plan and outlay
        ' at outlay level 1.
        Store.Run("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd) Values (96, '01', N'一般行政', 2, 2), (96, '0101', N'行政管理', 3, 5)",
                  "Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (96, '02', N'業務費', 1), (96, '0201', N'教育訓練費', 2)",
                  "Insert Into actMain (acmYear, acmNo, acmWordNum, acmMarkDate, acmBgtUnitNo, acmPassMod) Values (96, 1, '096057420', '2007/3/1', 'D01', 1)",
                  "Insert Into actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) Values (96, 1, 1, 96, '0101', '0201', 100)",
                  "Insert Into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpPrePayFlag) Values (96, 1, 0, 96, 1, '2007/4/1', '0')",
                  "Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney) Values (96, 1, 1, 0, 0, 0, 0, 96, 1, 1, 60)")
        Dim Conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim Groups = ReportsClass.GetDataTable(DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT("97/12/31", Nothing, 2, 96, , , , , , "##T96", Conn))
        ToolsFun.MsDbFun.CloseConn(Conn)
        Assert.Equal({"D01", "0101", "02", "60", "100"}, {Groups.Rows(0)("acmBgtUnitNo"), Groups.Rows(0)("plnPlanCode"), Groups.Rows(0)("oulOutlayCode"), CDec(Groups.Rows(0)("實支數")).ToString("0"), CDec(Groups.Rows(0)("會簽數")).ToString("0")})
    End Sub

    Private Shared Function Lines(ByVal Sql As String) As List(Of String)
        Return ToolsFun.MsDbFun.GetDbTable(Sql & " Order By 1, 2").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0"), v.ToString)))).ToList
    End Function

End Class
