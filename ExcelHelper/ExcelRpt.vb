Imports System.IO
Imports System.Text.RegularExpressions
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Converter
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace ExcelHelper

    ''' <summary>
    ''' A report workbook: an .xls template filled from DataTables, written out as .xls or HTML.
    ''' A template sheet ends with its detail row: each "{Column}" in it is filled from one row of
    ''' the table, once for every row. The rows above it are the headings; a "{Column}" there shows
    ''' that column of the first row of the group that has a value in it.
    ''' </summary>
    Public Class ExcelRpt

        Private Workbook As HSSFWorkbook
        Private TemplateName As String

        ''' <summary>The folder the report is written to, ending in "\".</summary>
        Public Property OutputFilePath As String
        ''' <summary>The column that groups the rows: each group repeats the headings, on a page of its own.</summary>
        Public Property DataGroupField As String = "DataGroupNo"
        ''' <summary>True sends the report as a download, False shows it in the browser.</summary>
        Public Property IsDownloadFile As Boolean

        Public Sub OpenExcel(ByVal TemplatePath As String)
            Using Stream As FileStream = File.OpenRead(TemplatePath)
                Workbook = New HSSFWorkbook(Stream)
            End Using
            TemplateName = Path.GetFileNameWithoutExtension(TemplatePath.Replace("\", "/"))
        End Sub

        Public ReadOnly Property WorkSheetCount As Integer
            Get
                Return Workbook.NumberOfSheets
            End Get
        End Property

        ''' <summary>Removes the sheet; sheets count from 1.</summary>
        Public Sub DeleteWorkSheet(ByVal SheetIndex As Integer)
            Workbook.RemoveSheetAt(SheetIndex - 1)
        End Sub

        ''' <summary>Fills the template sheet SheetIndex (from 1) with the rows of Dt, ordered by SortField.</summary>
        Public Sub DataTableToExcel(ByVal Dt As DataTable, ByVal SheetIndex As Integer, Optional ByVal SortField As String = Nothing)
            Dim Sheet As ISheet = Workbook.GetSheetAt(SheetIndex - 1)
            Dim Template As List(Of IRow) = Enumerable.Range(0, Sheet.LastRowNum + 1).Select(Function(r) Sheet.GetRow(r)).ToList
            Dim Merged As List(Of CellRangeAddress) = Enumerable.Range(0, Sheet.NumMergedRegions).Select(Function(m) Sheet.GetMergedRegion(m)).ToList
            Dim Copy As ISheet = Workbook.CloneSheet(SheetIndex - 1)
            Template = Template.Select(Function(r) If(r Is Nothing, Nothing, Copy.GetRow(r.RowNum))).ToList
            For r As Integer = Sheet.LastRowNum To 0 Step -1
                If Sheet.GetRow(r) IsNot Nothing Then Sheet.RemoveRow(Sheet.GetRow(r))
            Next
            While Sheet.NumMergedRegions > 0 : Sheet.RemoveMergedRegion(0) : End While

            Dim Grouped As Boolean = DataGroupField <> "" AndAlso Dt.Columns.Contains(DataGroupField)
            Dim Rows As IEnumerable(Of DataRow) = Dt.Rows.Cast(Of DataRow)
            If SortField <> "" AndAlso Dt.Columns.Contains(SortField) Then
                ' A row without a number (a subtotal) stays behind the row before it.
                Dim Keys As New Dictionary(Of DataRow, String)
                Dim Last As String = ""
                For Each Row In Rows
                    If Row(SortField) & "" <> "" Then Last = Row(SortField) & ""
                    Keys(Row) = Last
                Next
                Rows = Rows.OrderBy(Function(Row) Keys(Row), New NumberComparer).ToList
            End If
            If Grouped Then Rows = Rows.OrderBy(Function(Row) Row(DataGroupField) & "", New NumberComparer).ToList
            Dim Groups As New List(Of List(Of DataRow)) From {New List(Of DataRow)}
            For Each Row In Rows
                If Grouped AndAlso Groups.Last.Count > 0 AndAlso Groups.Last.First()(DataGroupField) & "" <> Row(DataGroupField) & "" Then Groups.Add(New List(Of DataRow))
                Groups.Last.Add(Row)
            Next

            Dim At As Integer = 0
            Dim Headings As Integer = Template.Count - 1
            For Each Group In Groups
                If At > 0 Then Sheet.SetRowBreak(At - 1)
                For Each Region In Merged.Where(Function(m) m.FirstRow < Headings)
                    Sheet.AddMergedRegion(New CellRangeAddress(Region.FirstRow + At, Region.LastRow + At, Region.FirstColumn, Region.LastColumn))
                Next
                For h As Integer = 0 To Headings - 1
                    FillRow(Template(h), Sheet, At, Group)
                    At += 1
                Next
                For Each Row In Group
                    FillRow(Template(Headings), Sheet, At, {Row})
                    At += 1
                Next
            Next
            Workbook.RemoveSheetAt(Workbook.GetSheetIndex(Copy))
        End Sub

        ''' <summary>Writes the template row at row At of the sheet, its "{Column}" cells from the rows Data.</summary>
        Private Shared Sub FillRow(ByVal Template As IRow, ByVal Sheet As ISheet, ByVal At As Integer, ByVal Data As IEnumerable(Of DataRow))
            Dim Row As IRow = Sheet.CreateRow(At)
            If Template Is Nothing Then Return
            Row.Height = Template.Height
            For Each Cell As ICell In Template.Cells
                Dim Target As ICell = Row.CreateCell(Cell.ColumnIndex)
                Target.CellStyle = Cell.CellStyle
                If Cell.CellType = CellType.Numeric Then
                    Target.SetCellValue(Cell.NumericCellValue)
                    Continue For
                End If
                Dim Text As String = If(Cell.CellType = CellType.String, Cell.StringCellValue, "")
                Dim Whole As Match = Regex.Match(Text, "^\{([^}]+)\}$")
                If Whole.Success Then
                    SetValue(Target, Value(Data, Whole.Groups(1).Value))
                Else
                    Target.SetCellValue(Regex.Replace(Text, "\{([^}]+)\}", Function(m) Value(Data, m.Groups(1).Value) & ""))
                End If
            Next
        End Sub

        ''' <summary>The column of the first row that has a value in it: a group's total rows have no title.</summary>
        Private Shared Function Value(ByVal Data As IEnumerable(Of DataRow), ByVal Column As String) As Object
            For Each Row As DataRow In Data
                If Row.Table.Columns.Contains(Column) AndAlso Row(Column) & "" <> "" Then Return Row(Column)
            Next
            Return DBNull.Value
        End Function

        ''' <summary>Numbers go in as numbers (also as text, unless a leading zero makes them a code), dates as yyyy/MM/dd.</summary>
        Private Shared Sub SetValue(ByVal Cell As ICell, ByVal Value As Object)
            If IsDBNull(Value) Then Return
            If TypeOf Value Is Date Then
                Cell.SetCellValue(CDate(Value).ToString("yyyy/MM/dd"))
            ElseIf IsNumeric(Value) AndAlso Regex.IsMatch(Value.ToString, "^-?(0|[1-9]\d{0,14})(\.\d+)?$") Then
                Cell.SetCellValue(CDbl(Value))
            Else
                Cell.SetCellValue(Value.ToString)
            End If
        End Sub

        ''' <summary>Appends the rows of sheet FromSheet below those of sheet ToSheet; sheets count from 1.</summary>
        Public Sub CopyWorkSheetData(ByVal FromSheet As Integer, ByVal ToSheet As Integer, ByVal p3 As Boolean, ByVal p4 As Boolean)
            Dim Source As ISheet = Workbook.GetSheetAt(FromSheet - 1)
            Dim Target As ISheet = Workbook.GetSheetAt(ToSheet - 1)
            Dim At As Integer = Target.LastRowNum + 1
            For r As Integer = 0 To Source.LastRowNum
                Dim Row As IRow = Source.GetRow(r)
                Dim NewRow As IRow = Target.CreateRow(At + r)
                If Row Is Nothing Then Continue For
                NewRow.Height = Row.Height
                For Each Cell As ICell In Row.Cells
                    Dim Copy As ICell = NewRow.CreateCell(Cell.ColumnIndex)
                    Copy.CellStyle = Cell.CellStyle
                    If Cell.CellType = CellType.Numeric Then Copy.SetCellValue(Cell.NumericCellValue) Else If Cell.CellType = CellType.String Then Copy.SetCellValue(Cell.StringCellValue)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes the report into OutputFilePath, as .xls or, with "HTML", as a web page, and sends
        ''' it to the user: as a download when IsDownloadFile, else to show in the browser.
        ''' </summary>
        Public Sub OutputExcelFile(Optional ByVal Format As String = Nothing)
            Dim Html As Boolean = String.Equals(Format, "HTML", StringComparison.OrdinalIgnoreCase)
            Dim FileName As String = TemplateName & "_" & Date.Now.ToString("yyyyMMddHHmmssfff") & If(Html, ".html", ".xls")
            Dim FullName As String = OutputFilePath & FileName
            If Html Then
                Dim Converter As New ExcelToHtmlConverter With {.OutputColumnHeaders = False, .OutputRowNumbers = False, .OutputHiddenRows = False, .OutputHiddenColumns = False}
                Converter.ProcessWorkbook(Workbook)
                Converter.Document.Save(FullName)
            Else
                Using Stream As FileStream = File.Create(FullName)
                    Workbook.Write(Stream)
                End Using
            End If
            Dim Response As HttpResponse = HttpContext.Current.Response
            Response.Clear()
            Response.ContentType = If(Html, "text/html", "application/vnd.ms-excel")
            Response.AddHeader("Content-Disposition", If(IsDownloadFile, "attachment", "inline") & "; filename=" & FileName)
            Response.WriteFile(FullName)
            Response.End()
        End Sub

    End Class

    ''' <summary>Orders numbers by value, and as text where one has a leading zero (codes such as "01002").</summary>
    Friend Class NumberComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            If IsNumeric(x) AndAlso IsNumeric(y) AndAlso Not x.StartsWith("0") AndAlso Not y.StartsWith("0") Then Return CDbl(x).CompareTo(CDbl(y))
            Return String.CompareOrdinal(x, y)
        End Function
    End Class

    ''' <summary>A report out of one DataTable and its template in one call.</summary>
    Public Class ShowExcelObj

        ''' <summary>
        ''' Fills Templates\Excel\RptName for a download, or Templates\Html\HtmlRptName to show in the
        ''' browser, from Dt and sends it; the file is kept in ReportPath (else TempReport).
        ''' </summary>
        Public Shared Sub ShowExcel(ByVal Dt As DataTable, ByVal RptName As String, Optional ByVal GroupField As String = Nothing, Optional ByVal DownLoadFlag As Boolean = True,
                Optional ByVal SortField As String = Nothing, Optional ByVal p6 As Boolean = True, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Integer = 1,
                Optional ByVal p9 As Integer = 0, Optional ByVal p10 As String = "1", Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing)
            Dim Server As HttpServerUtility = HttpContext.Current.Server
            Dim ReportPath As String = System.Configuration.ConfigurationManager.AppSettings("ReportPath")
            ReportPath = If(ReportPath & "" = "", Server.MapPath("./") & "TempReport\", Server.MapPath(ReportPath))
            If Not Directory.Exists(ReportPath) Then Directory.CreateDirectory(ReportPath)
            If Not ReportPath.EndsWith("\") Then ReportPath &= "\"
            Dim Rpt As New ExcelRpt With {.OutputFilePath = ReportPath, .IsDownloadFile = DownLoadFlag}
            If GroupField <> Nothing Then Rpt.DataGroupField = GroupField
            Rpt.OpenExcel(Server.MapPath("./") & If(DownLoadFlag, "Templates\Excel\", "Templates\Html\Html") & RptName)
            Rpt.DataTableToExcel(Dt, 1, SortField)
            If Rpt.WorkSheetCount >= 2 Then Rpt.DeleteWorkSheet(2)
            Rpt.OutputExcelFile(If(DownLoadFlag, Nothing, "HTML"))
        End Sub

    End Class

End Namespace
