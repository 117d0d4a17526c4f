' Builds a payment-book report table for one or more months and adds to ReportsClass a lookup of
' visa rows by year and word number. Callers set the public filter fields and
' strSetBDate/strSetEDate first. Each month in the range then gets its own pair of temporary-table
' calls and a grouping query, all on the one connection opened by the constructor. The monthly
' tables are merged into one result, and Dispose must be called to close that connection.
Imports System.Data.SqlClient
Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports ToolsFun

Partial Public Class ReportsClass
    ''' <summary>
    ''' Returns the actVisa rows joined to actMain rows of the given year whose effective word
    ''' number matches. That number is acmTopWordNum if present, else acmSourWordNum, else
    ''' acmWordNum, with NULLIF turning empty strings into NULL. Example: top '' and source 'A1'
    ''' compares 'A1'.
    ''' </summary>
    Private Shared Function GetActVisaDataByRpt100(parAcmYear As Integer, parAcmWordNum As String, Optional ByVal parAcmNo As Integer = 0) As DataTable
        Dim strSql As String
        strSql = " Select V.* From actMain M Join actVisa V On M.acmYear=V.acmYear And M.acmNo=V.acmNo" & _
                        " Where M.acmYear=" & parAcmYear & _
                        " And IsNull(IsNull(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "'"
        ' The default 0, or any negative value, leaves the filter open to every acmNo of that
        ' year.
        If parAcmNo > 0 Then
            strSql &= " And M.acmNo=" & parAcmNo
        End If
        Return MsDbFun.GetDbTable(strSql)
    End Function

End Class

Public Class RptPayBook
    Public strSetBDate As String
    Public strSetEDate As String
    Public bolMonthReportFlag As Boolean = False
    Dim objNewDT As DataTable = New DataTable
    Dim objMasterDT As DataTable
    Dim objDT As DataTable
    Dim objCn As SqlConnection
    Dim intBMonth As Integer
    Dim intEMonth As Integer
    Dim strBDate As String
    Dim strEDate As String
    Public GroupOrder As String
    Public strAcmTeaCode As String = Nothing
    Public intAcmYear As Integer = 0
    Public intAcvOutlayYear As Integer = 0
    Public strAcvBgtSourCode As String = Nothing
    Public strAcvAccKind As String = Nothing
    Public strAcmBgtUnitNo As String = Nothing
    Public strAcmWorkUnitNo As String = Nothing
    Public strAcvBizCode As String = Nothing
    Public strplnPlanCode As String = Nothing
    Public stroulOutlayCode As String = Nothing
    Public stracmWorkUserNo As String = Nothing
    Public strAcmMemo As String = Nothing
    Public strAcmPayName As String = Nothing
    Public strAcmWordNum As String = Nothing
    Public strAcmProdCaseNum As String = Nothing
    Public intTopCnt As Integer = 90
    Public strPlnLevel As String = Nothing
    Public StrOulLevel As String = Nothing
    Public strAccNoFlag As String = "0"
    Public strBgtKind As String = "-1"
    Public ShowLevelFlag As Integer = 1
    ''' <summary>
    ''' Defines the output columns: key and grouping codes first, then annual budget figures, then
    ''' descriptive and per-payment detail columns. Columns added by name alone are String-typed, so
    ''' every value is stored as text.
    ''' </summary>
    Private Sub InitalNewDT()
        objNewDT.Columns.Add("AllID")
        objNewDT.Columns.Add("DataDate")
        objNewDT.Columns.Add("DataGroupNo")
        objNewDT.Columns.Add("DataNo")
        objNewDT.Columns.Add("acmWorkUnitNo")
        objNewDT.Columns.Add("acmBgtUnitNo")
        objNewDT.Columns.Add("acvOutlayYear")
        objNewDT.Columns.Add("acvBgtSourceCode")
        objNewDT.Columns.Add("acvAccKind")
        objNewDT.Columns.Add("acvBizCode")
        objNewDT.Columns.Add("plnPlanCode")
        objNewDT.Columns.Add("oulOutlayCode")
        objNewDT.Columns.Add("acmMonth")
        objNewDT.Columns.Add("acmDay")
        objNewDT.Columns.Add("全年預算數")
        objNewDT.Columns.Add("增減調整數")
        objNewDT.Columns.Add("全年可用數")
        objNewDT.Columns.Add("全年簽證數")
        objNewDT.Columns.Add("保留標餘款")
        objNewDT.Columns.Add("剩餘可用數")

        objNewDT.Columns.Add("預算來源")
        objNewDT.Columns.Add("承辦業務")
        objNewDT.Columns.Add("支出性質")
        objNewDT.Columns.Add("計畫名稱")
        objNewDT.Columns.Add("用途別科目")
        objNewDT.Columns.Add("預算單位")
        objNewDT.Columns.Add("執行單位")
        objNewDT.Columns.Add("摘要")
        objNewDT.Columns.Add("動支編號")
        objNewDT.Columns.Add("簽證金額")
        objNewDT.Columns.Add("決標日期")
        objNewDT.Columns.Add("決標金額")
        objNewDT.Columns.Add("動支金額")
        objNewDT.Columns.Add("暫付日期")
        objNewDT.Columns.Add("暫付金額")
        objNewDT.Columns.Add("實支日期")
        objNewDT.Columns.Add("實支金額")
        objNewDT.Columns.Add("動支餘額")
        objNewDT.Columns.Add("計畫名稱1")
        objNewDT.Columns.Add("計畫名稱2")
        objNewDT.Columns.Add("計畫名稱3")
        objNewDT.Columns.Add("acpPayNo")

    End Sub
    ''' <summary>
    ''' The connection is opened here and kept open for the life of the instance, so the
    ''' ##TA01/##TB01 temp tables created on it can be used by later calls sharing it.
    ''' </summary>
    Public Sub New()
        InitalNewDT()
        objCn = MsDbFun.NewConn()
        objCn.Open()
    End Sub
    ''' <summary>
    ''' This class does not implement IDisposable, so callers must call Dispose explicitly or the
    ''' connection stays open.
    ''' </summary>
    Public Sub Dispose()
        MsDbFun.CloseConn(objCn)
        If objDT IsNot Nothing Then objDT.Dispose()
        objNewDT.Dispose()
    End Sub
    ''' <summary>
    ''' The assigned table becomes objDT, which Dispose disposes, so the caller gives up ownership
    ''' of it.
    ''' </summary>
    WriteOnly Property SetDataTable() As DataTable
        Set(ByVal Value As DataTable)
            objDT = Value
        End Set
    End Property

    Private Function GetPayBook() As DataTable

        Dim strBudgetList As String
        Dim strAllList As String
        ' Month-report mode spans from the start month to the end month; otherwise only the end
        ' date's month is used. A "yyy/mm/dd" string yields its middle part, e.g. "113/03/15"
        ' gives 3; other strings are parsed with CDate.
        If bolMonthReportFlag Then
            If strSetBDate.Split("/").Length > 1 Then
                intBMonth = strSetBDate.Split("/").GetValue(1)
            Else
                intBMonth = Month(CDate(strSetBDate))
            End If
            If strSetEDate.Split("/").Length > 1 Then
                intEMonth = strSetEDate.Split("/").GetValue(1)
            Else
                intEMonth = Month(CDate(strSetEDate))
            End If
        Else
            If strSetEDate.Split("/").Length > 1 Then
                intBMonth = strSetEDate.Split("/").GetValue(1)
            Else
                intBMonth = Month(CDate(strSetEDate))
            End If
            intEMonth = intBMonth
        End If

        ' The range stays within one year. If the end month is before the start month, the loop
        ' does not run and the function returns Nothing.
        For i As Integer = intBMonth To intEMonth
            If bolMonthReportFlag Then
                If i = intBMonth AndAlso strSetBDate <> "" Then
                    strBDate = strSetBDate
                Else
                    ' Months after the first start on day 01, with the year taken from strSetBDate
                    ' and padded to three digits, e.g. year 113 and i=4 give "113/04/01".
                    strBDate = Right("0" & strSetBDate.Split("/").GetValue(0), 3) & "/" & Right("0" & i, 2) & "/01"
                End If
                If i = intEMonth Then
                    strEDate = strSetEDate
                Else
                    ' Adding 1911 turns the year into the value DaysInMonth receives, e.g. 113
                    ' becomes 2024, so February gives "113/02/29".
                    strEDate = Right("0" & strSetBDate.Split("/").GetValue(0), 3) & "/" & Right("0" & i, 2) & "/" & Date.DaysInMonth(strSetBDate.Split("/").GetValue(0) + 1911, i)
                End If
            Else
                strBDate = strSetBDate
                strEDate = strSetEDate
            End If
            ' The first call passes only the end date into ##TA01. The second also passes strBDate
            ' into ##TB01, and its returned list is what the grouping query receives.
            strAllList = ReportFun.CreatePayDetailTmpDT(strEDate, , 2, StrFun.atoi(intAcmYear), , , , , , "##TA01", objCn)
            strBudgetList = ReportFun.CreatePayDetailTmpDT(strEDate, strBDate, 2, StrFun.atoi(intAcmYear), , , , , , "##TB01", objCn)
            objMasterDT = ReportFun.GetPayGroupDT(GroupOrder & "群", strEDate, , StrFun.atoi(intAcmYear), , StrFun.atoi(intAcvOutlayYear), strAcvBgtSourCode, strAcvAccKind, strAcmBgtUnitNo, strAcmWorkUnitNo, strAcvBizCode, strplnPlanCode, stroulOutlayCode, stracmWorkUserNo, strAcmMemo, strAcmPayName, strAcmWordNum, strAcmProdCaseNum, , , , , , strPlnLevel, StrOulLevel, 2, , , -1, -1, , True, True, True, True, True, ShowLevelFlag, , 3, intTopCnt, False, strAccNoFlag, strBgtKind, strBudgetList, objCn)
            ' The first month's table becomes the result and each later month's table is merged
            ' into it.
            If GetPayBook Is Nothing Then GetPayBook = objMasterDT Else GetPayBook.Merge(objMasterDT)
        Next
    End Function
    Private Function GetDateWithFormat(ByVal parDate As String, Optional ByVal parGetFirstDate As Boolean = False) As String

    End Function

End Class
