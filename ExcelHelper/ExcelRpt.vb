Namespace ExcelHelper

    ''' <summary>A report workbook: an .xls template filled from DataTables, written out as .xls or HTML.</summary>
    Public Class ExcelRpt

        Public Property OutputFilePath As String
        Public Property DataGroupField As String
        Public Property IsDownloadFile As Boolean

        Public Sub OpenExcel(ByVal TemplatePath As String)
            Throw New NotImplementedException("ExcelRpt.OpenExcel")
        End Sub

        Public Sub DataTableToExcel(ByVal Dt As DataTable, ByVal SheetIndex As Integer, Optional ByVal SortField As String = Nothing)
            Throw New NotImplementedException("ExcelRpt.DataTableToExcel")
        End Sub

        Public ReadOnly Property WorkSheetCount As Integer
            Get
                Throw New NotImplementedException("ExcelRpt.WorkSheetCount")
            End Get
        End Property

        Public Sub DeleteWorkSheet(ByVal SheetIndex As Integer)
            Throw New NotImplementedException("ExcelRpt.DeleteWorkSheet")
        End Sub

        Public Sub OutputExcelFile(Optional ByVal Format As String = Nothing)
            Throw New NotImplementedException("ExcelRpt.OutputExcelFile")
        End Sub

        Public Sub CopyWorkSheetData(ByVal FromSheet As Integer, ByVal ToSheet As Integer, ByVal p3 As Boolean, ByVal p4 As Boolean)
            Throw New NotImplementedException("ExcelRpt.CopyWorkSheetData")
        End Sub

    End Class

    ''' <summary>A report out of one DataTable and its template in one call.</summary>
    Public Class ShowExcelObj

        Public Shared Sub ShowExcel(ByVal Dt As DataTable, ByVal RptName As String, Optional ByVal GroupField As String = Nothing, Optional ByVal DownLoadFlag As Boolean = True,
                Optional ByVal SortField As String = Nothing, Optional ByVal p6 As Boolean = True, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Integer = 1,
                Optional ByVal p9 As Integer = 0, Optional ByVal p10 As String = "1", Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing)
            Throw New NotImplementedException("ShowExcelObj.ShowExcel")
        End Sub

    End Class

End Namespace
