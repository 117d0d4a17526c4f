' Builds the rows of an expenditure detail report as a string-column DataTable. GetPayBookDT
' produces the SQL text and parameters, which are copied with SELECT INTO into a global temp table
' on one opened connection. The same connection then groups that table and reads the result, so
' the insert must run before the grouped query. Rows with non-zero acvMoney are numbered and
' copied into the output, and each one gets a department-name lookup. The connection is closed in
' Finally.
Imports System.Web
Imports System.Web.Security
Imports System.Text.RegularExpressions
Imports ToolsFun
Imports ToolsFun.DbClass
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebCheckFun
Imports ToolsFun.WebMsgFun
Imports DB.LSBAct.DAT.ReportFun
Imports DB.BasicData.DAT

Partial Public Class ReportsClass

#Region "支出明細表"
    Public Shared Function ShowRpt05(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = Nothing, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing, Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing) As DataTable
        ' Columns are added by name only, so each holds String values regardless of the source
        ' type.
        Dim dtTmp As New DataTable
        dtTmp.Columns.Add("DataNo")
        dtTmp.Columns.Add("acmMarkDate")
        dtTmp.Columns.Add("acpMemo")
        dtTmp.Columns.Add("acvMoney")
        dtTmp.Columns.Add("WorkDepName")
        dtTmp.Columns.Add("acmPayName")
        dtTmp.Columns.Add("DataDate")
        dtTmp.Columns.Add("acpMarkDate")
        dtTmp.Columns.Add("acpYearMonth")
        Dim aRow As DataRow
        Dim i As Integer
        ' The raw SDateStr and EDateStr are later split on "/" for the caption, so they need at
        ' least three slash-separated parts.
        Dim sDate As String = StrToDateSQL(SDateStr, 0)
        Dim eDate As String = StrToDateSQL(EDateStr, 0)
        Dim Conn As SqlClient.SqlConnection
        Conn = MsDbFun.NewConn(Nothing, Nothing)
        Conn.Open()
        ' Params is replaced with a fresh collection before GetPayBookDT, and that same collection
        ' then runs the temp-table statement built from SQL.
        Params = New ParameterCollection
        Dim dt As DataTable
        Dim MyTmp As String
        Dim TmpName As String
        Dim MyDB As SqlClient.SqlConnection = Nothing
        Try
        ' The extra select list supplies acmNo1 and acvMoney, which the grouping and zero filter
        ' below depend on. An empty or Nothing Filter falls back to " 1=1 ", because VB treats
        ' Nothing and "" as equal strings.
        GetPayBookDT(GroupOrder, eDate, sDate, acmYear, Nothing, acvOutlayYear, acvBgtSourceCode, acvAccKind _
        , acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo _
        , acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag _
        , ",acvOutlayYear,acvOutlaycode , acvPlanCode, EV.acmYear, acmProdCaseVDate, acmProdCaseEDate, EV.acmWorkUnitNo, acvMoney, acmNo1  " _
        , SQL, Params, EMonth, SMonth, IIf(Filter <> Nothing, Filter, " 1=1 ") _
        , "0", -1, Nothing, MyDB, True, "1,2,3,6,7")
            ' The "##" prefix makes a global temp table, and the time stamp down to fractional
            ' seconds keeps names apart between calls.
            TmpName = "##_TC" & Format(Date.Now, "_fffffffssmmHHMMyyyy")
            MyTmp = " Select * Into " & TmpName & " From ( " & vbCrLf & _
                    "           " & SQL & vbCrLf & _
                    " ) DS "
            Dim Trans As SqlClient.SqlTransaction = Nothing
            ' The insert runs on Conn, and the grouped read below reuses Conn so the temp table
            ' still exists while that session is open.
            MsDbFun.GetDbVal(MyTmp, Params, Conn, Trans)
            MyTmp = " Select   "
            ' Money columns such as 標餘款, 暫付金額, 繳回款, 實支金額 and acvMoney are summed. Every other
            ' column takes Max, which collapses each group to one row.
            MyTmp = MyTmp & "  Max(簽證日期) AS 簽證日期, Max(結轉) As 結轉 ,  Max(承辦人) As 承辦人, Max( 摘要) As 摘要  , Max( 動支編號) As  動支編號, Max( 簽證金額 ) As 簽證金額, Max( 調整數) As 調整數, Max( 決標日期) As 決標日期  , Sum( 標餘款) As 標餘款, Max( 決標金額) As 決標金額, Max( 廠商) As 廠商, Max( 動支金額 ) As 動支金額  , Max(暫付日期)  AS 暫付日期,Sum(暫付金額) AS 暫付金額,Max  (轉正數) AS 轉正數, Max( 實支日期) AS 實支日期  , Sum(繳回款) AS 繳回款, Sum(實支金額 ) AS 實支金額 , Max(繳回號)  AS 繳回號, max(動支餘額) AS 動支餘額  , Max( acvOutlayYear) As acvOutlayYear , Max(acvOutlaycode) As acvOutlaycode , Max(acvPlanCode)  As acvPlanCode  , Max(acmYear) As acmYear , Max(acmProdCaseVDate) as acmProdCaseVDate , Max( acmProdCaseEDate) As acmProdCaseEDate  , Sum(acvMoney) As  acvMoney , Max(acmWorkUnitNo) As acmWorkUnitNo "
            MyTmp = MyTmp & " From  "
            MyTmp = MyTmp & TmpName
            MyTmp = MyTmp & "  MyDS  "
            ' Each output row is one combination of 動支編號, acmNo1 and 廠商, ordered by 實支日期.
            MyTmp = MyTmp & "  Group By 動支編號, acmNo1, 廠商 " _
                          & "  Order By 實支日期 "
            Trans = Nothing
            dt = MsDbFun.GetDbTable(MyTmp, Nothing, Conn, Trans)
            If dt.Rows.Count > 0 Then
                Dim n As Integer = 0
                For i = 0 To dt.Rows.Count - 1
                    ' Val("") is 0, so null and zero totals are skipped. n counts only kept rows,
                    ' so totals 100, 0, 50 get DataNo 1 and 2.
                    If Val(dt.Rows(i).Item("acvMoney") & "") <> 0 Then
                        aRow = dtTmp.NewRow
                        n += 1
                        aRow("DataNo") = n
                        aRow("acmMarkDate") = dt.Rows(i).Item("簽證日期")
                        aRow("acpMemo") = dt.Rows(i).Item("摘要")
                        aRow("acvMoney") = dt.Rows(i).Item("acvMoney")
                        Dim DepSql As String = BasicData.GetDepSql(" Select A.dptName ", CStr(dt.Rows(i).Item("acmWorkUnitNo")), Nothing, Nothing, 0, False, Nothing, "1")
                        ' MyDB and Trans are cleared so no connection or transaction from the
                        ' previous row's lookup is passed into this one.
                        MyDB = Nothing
                        Trans = Nothing
                        aRow("WorkDepName") = MsDbFun.GetDbVal(DepSql, Nothing, MyDB, Trans)
                        aRow("acmPayName") = dt.Rows(i).Item("廠商")
                        ' An empty 實支日期 leaves acpMarkDate and acpYearMonth unset. Otherwise the
                        ' year becomes a ROC year, so 2023/05/17 gives "112/05".
                        If dt.Rows(i).Item("實支日期") & "" <> "" Then
                            aRow("acpMarkDate") = dt.Rows(i).Item("實支日期")
                            Dim arrDate() As String = Trim(Format(dt.Rows(i).Item("實支日期"), "yyyy/MM/dd")).Split("/")
                            aRow("acpYearMonth") = arrDate(0) - 1911 & "/" & arrDate(1)
                        End If
                        ' Every row carries the same range caption, so "112/01/01" to "112/03/31"
                        ' reads "中華民國 112年01月01日 至 112年03月31日".
                        aRow("DataDate") = "中華民國 " & SDateStr.Split("/")(0) & "年" & SDateStr.Split("/")(1) & "月" & SDateStr.Split("/")(2) & "日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) & "月" & EDateStr.Split("/")(2) & "日 "
                        dtTmp.Rows.Add(aRow)
                    End If
                Next
            End If
            ' When every row was filtered out, a single row with only the caption is added so the
            ' range still prints.
            If dtTmp.Rows.Count = 0 Then
                aRow = dtTmp.NewRow
                aRow("DataDate") = "中華民國 " & SDateStr.Split("/")(0) & "年" & SDateStr.Split("/")(1) & "月" & SDateStr.Split("/")(2) & "日 至 " & EDateStr.Split("/")(0) & "年" & EDateStr.Split("/")(1) & "月" & EDateStr.Split("/")(2) & "日 "
                dtTmp.Rows.Add(aRow)
            End If
        Catch ex As Exception
            ' Errors, including a failed split of an ill-formed date string, are reported through
            ' Show and not rethrown, and whatever rows were built are returned.
            Show(ex.Message)
        Finally
            MsDbFun.CloseConn(Conn)
        End Try

        Return dtTmp
    End Function
#End Region
End Class
