Imports System.IO
Imports NPOI.HSSF.UserModel

''' <summary>Reports out as .xls through ExcelHelper: FrmPrint02's budget-transfer detail.</summary>
Public Class ExcelTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this seed runs before each one: two transfer
    ''' sets, each pairing a D01 row on plan 01 and outlay 0201 with a D02 row on plan 02 and outlay
    ''' 03.
    ''' </summary>
    Public Sub New()
        Store.Clear("codDepartName", "codPlanCode", "codOutlayCode", "bgtBudgetSet", "bgtBudget")
        Store.Run("Insert Into codDepartName Values ('D01', N'會計室'), ('D02', N'總務科')",
               "Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (113, '01', N'一般行政', 2), (113, '02', N'業務計畫', 2)",
               "Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (113, '0201', N'教育訓練費', 2), (113, '03', N'設備費', 1)",
               "Insert Into bgtBudgetSet (bgsYear, bgsNo, bgsDate, bgsMemo) Values (113, 1, '2024/3/1', N'流用一'), (113, 2, '2024/4/1', N'流用二')",
               "Insert Into bgtBudget (bgtYear, bgtNo, bgsNo, bgtDepCode, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtKind) Values " &
               "(113, 1, 1, 'D01', 113, '01', '0201', 500, 4), (113, 2, 1, 'D02', 113, '02', '03', -500, 4), " &
               "(113, 3, 2, 'D02', 113, '02', '03', 300, 4), (113, 4, 2, 'D01', 113, '01', '0201', -300, 4)")
    End Sub

    <Fact>
    Public Sub FrmPrint02PrintsTheTransfersAsAnXls()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        Dim Path As String = "FrmPrint02.aspx?MenuID=R0301"
        Dim Response = Browser.PostBack(Path, Browser.Html(Path), "", "TBBDate", "113/01/01", "TBEDate", "113/12/31", "BtnPrint", "列印")
        Assert.Equal("application/vnd.ms-excel", Response.Content.Headers.ContentType.MediaType)
        ' An attachment disposition means the reply is a file to save, not a page.
        Assert.StartsWith("attachment", Response.Content.Headers.GetValues("Content-Disposition").First)
        ' NPOI reads the returned bytes back as an .xls workbook so that single cells can be
        ' checked.
        Dim Sheet = New HSSFWorkbook(New MemoryStream(Response.Content.ReadAsByteArrayAsync.Result)).GetSheetAt(0)

        ' Row 1 gives the range back in Minguo years, with each month and day padded to two
        ' digits.
        Assert.Equal("中華民國113年01月01日至113年12月31日", Sheet.GetRow(1).GetCell(0).StringCellValue)
        ' LastRowNum is zero-based: rows 0 to 2 come before the data, and rows 3 and 4 hold the
        ' two transfers.
        Assert.Equal(4, Sheet.LastRowNum)
        ' The transfers come in the order the database gives them.
        Dim First = Enumerable.Range(3, 2).Select(Function(r) Sheet.GetRow(r)).Single(Function(r) r.GetCell(1).StringCellValue = "流用一")
        Assert.Equal("2024/03/01", First.GetCell(0).StringCellValue)
        Assert.Equal("會計室", First.GetCell(2).StringCellValue)
        ' Column 3 joins the plan code, the plan name and, after a hyphen, the outlay name of the
        ' incoming row.
        Assert.Equal("01 一般行政-教育訓練費", First.GetCell(3).StringCellValue)
        Assert.Equal(500.0, First.GetCell(4).NumericCellValue)
        Assert.Equal("總務科", First.GetCell(5).StringCellValue)
        ' The outgoing side starts at column 5, and its amount of -500 sits in column 7.
        Assert.Equal(-500.0, First.GetCell(7).NumericCellValue)
    End Sub

    <Fact>
    Public Sub AnEndDateBeforeTheStartDateIsRefusedWithoutAFile()
        Dim Browser As New Site
        Browser.SignIn("D01", 113)
        Dim Path As String = "FrmPrint02.aspx?MenuID=R0301"
        ' The end date, 113/04/30, is one day before the start date, 113/05/01.
        Dim Response = Browser.PostBack(Path, Browser.Html(Path), "", "TBBDate", "113/05/01", "TBEDate", "113/04/30", "BtnPrint", "列印")
        ' The reply stays a page with no attachment and shows the message through a script alert.
        Assert.Equal("text/html", Response.Content.Headers.ContentType.MediaType)
        Assert.Contains("alert('起始日期不得大於結束日期。')", Response.Content.ReadAsStringAsync.Result)
    End Sub

End Class
