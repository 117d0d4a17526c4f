Imports System.Data.SqlClient
Imports ComponentArt.Web.UI.TreeView
Imports DB.LSBAct.DAT

Partial Public Class ReportsClass

    '********************************************************************
    '* 
    '* 傳回值  : Tables
    '* 流程說明:   
    '*********************************************************************
    Public Shared Function ShowRpt01(Optional ByVal GroupOrder As String = Nothing,
                                  Optional ByVal EDateStr As String = Nothing,
                                  Optional ByVal SDateStr As String = Nothing,
                                  Optional ByVal acmYear As Integer = Nothing,
                                  Optional ByVal acmTeaCode As String = Nothing,
                                  Optional ByVal acvOutlayYear As Integer = Nothing,
                                  Optional ByVal acvBgtSourceCode As String = Nothing,
                                  Optional ByVal acvAccKind As String = Nothing,
                                  Optional ByVal acmBgtUnitNo As String = Nothing,
                                  Optional ByVal acmWorkUnitNo As String = Nothing,
                                  Optional ByVal acvBizCode As String = Nothing,
                                  Optional ByVal plnPlanCode As String = Nothing,
                                  Optional ByVal oulOutlayCode As String = Nothing,
                                  Optional ByVal acmWorkUserNo As String = Nothing,
                                  Optional ByVal acmMemo As String = Nothing,
                                  Optional ByVal acmPayName As String = Nothing,
                                  Optional ByVal acmWordNum As String = Nothing,
                                  Optional ByVal acmProdCaseNum As String = Nothing,
                                  Optional ByVal ChkV2Flag As Boolean = Nothing,
                                  Optional ByVal ChkV2ResFlag As Boolean = Nothing,
                                  Optional ByVal ChkPrePayFlag As Boolean = Nothing,
                                  Optional ByVal ChkNoFinalFlag As Boolean = Nothing,
                                  Optional ByVal SelectField As String = Nothing,
                                  Optional ByVal plnLevel As String = Nothing,
                                  Optional ByVal oulLevel As String = Nothing,
                                  Optional ByVal OtherFieldKind As Integer = Nothing,
                                  Optional ByRef SQL As String = Nothing,
                                  Optional ByRef Params As IDataParameterCollection = Nothing,
                                  Optional ByVal parEMonth As Integer = -1,
                                  Optional ByVal parSMonth As Integer = -1,
                                  Optional ByVal Filter As String = Nothing,
                                  Optional ByVal UserRes1Flag As Boolean = True,
                                  Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                                  Optional ByVal Kind2Res3_11Flag As Boolean = True,
                                  Optional ByVal Kind3Res11Flag As Boolean = True,
                                  Optional ByVal Kind11Res12Flag As Boolean = True,
                                  Optional ByVal ShowLevelFlag As Integer = 1,
                                  Optional ByVal GroupFilter As String = Nothing,
                                  Optional ByVal SubPlanLevel As Integer = 3,
                                  Optional ByVal TopCnt As Integer = 0,
                                  Optional ByVal SDateChkMarkFlag As Boolean = False,
                                  Optional ByVal parMonthFlag As Boolean = False,
                                  Optional ByVal parDownloadFlag As Boolean = True,
                                  Optional ByVal parAccNoFlag As String = "0",
                                  Optional ByVal parBgtKind As String = "-1",
                                  Optional ByVal parReloadFlag As Boolean = False,
                                  Optional ByVal parOrderFlag As String = "0",
                                  Optional ByVal parReportTitle As String = "預算控制備查簿",
                                  Optional ByVal parPassMod As String = Nothing,
                                  Optional ByVal parMemoType As String = "0",
                                  Optional ByVal parBgtWhereTxt As String = Nothing) As DataTable
        ' Builds the budget-control ledger as one DataTable. For each month in the range and each
        ' budget group from GetPayGroupDT it adds one row per commitment, award or payment line,
        ' then a period-total row and a year-to-date row. Dates are year/month/day strings with a
        ' Minguo year, so 1911 is added wherever a Gregorian date is needed.
        If parReportTitle = "" Then parReportTitle = "預算控制備查簿"
        ' rStr is passed to every OnlyRunCheck call in this method with the same "_OnlyRunCheck_"
        ' key, from this first call to the last one in the Finally block.
        Dim rStr As String
        ' This call runs before the connection is opened and before the Try block begins.
        ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", False)

        ' tbOrder holds the budget-group list for the month being processed. At the end it is
        ' reassigned to DataDT1 and returned, so it ends up as the result table.
        Dim tbOrder As DataTable
        ' DT2 holds the detail lines for the current month. For each group, its DefaultView gets a
        ' new RowFilter and Sort, and everything below reads rows through that view.
        Dim DT2 As DataTable

        ' GroupNum is an Integer, so it starts at 0. It is raised once per group, including empty
        ' groups, and is never reset between months.
        Dim GroupNum As Integer

        '建立table和欄位名稱
        Dim DataDT1 As New DataTable
        ' Columns added by name only are String columns, so every amount is stored as formatted
        ' text. Detail rows and total rows give some columns different contents.
        DataDT1.Columns.Add("AllID")
        ' DataDate is filled on every row with the same "中華民國…至…" period text, built from the
        ' bounds of the current month pass.
        DataDT1.Columns.Add("DataDate")
        ' The eight key columns from acvOutlayYear to oulOutlayCode are filled only on detail
        ' rows, through KeyColumns. Total rows leave them empty.
        DataDT1.Columns.Add("acvOutlayYear")
        DataDT1.Columns.Add("acvBgtSourceCode")
        DataDT1.Columns.Add("acvAccKind")
        DataDT1.Columns.Add("acmBgtUnitNo")
        DataDT1.Columns.Add("acmWorkUnitNo")
        DataDT1.Columns.Add("acvBizCode")
        DataDT1.Columns.Add("plnPlanCode")
        DataDT1.Columns.Add("oulOutlayCode")
        ' DataGroupNo holds the zero-padded GroupNum of the group the row belongs to. Detail rows
        ' and total rows of one group share it.
        DataDT1.Columns.Add("DataGroupNo")
        ' DataNo is the row's position in the group's filtered view. Total rows take the next
        ' numbers after the last position, or 1 and 2 for an empty group.
        DataDT1.Columns.Add("DataNo")
        ' The budget columns from here to 剩餘可用數 carry the same group-level figures on every row of
        ' a group. They come from tbOrder, not from the detail line.
        DataDT1.Columns.Add("全年預算數")
        DataDT1.Columns.Add("增減調整數")
        DataDT1.Columns.Add("全年可用數")
        DataDT1.Columns.Add("全年簽證數")
        DataDT1.Columns.Add("保留標餘款")
        DataDT1.Columns.Add("剩餘可用數")
        DataDT1.Columns.Add("預算來源")
        DataDT1.Columns.Add("凍結數")
        DataDT1.Columns.Add("節約數")
        DataDT1.Columns.Add("刪減數")
        DataDT1.Columns.Add("承辦業務")
        DataDT1.Columns.Add("支出性質")
        DataDT1.Columns.Add("計畫名稱")
        DataDT1.Columns.Add("用途別科目")
        DataDT1.Columns.Add("預算單位")
        DataDT1.Columns.Add("執行單位")
        DataDT1.Columns.Add("acmMonth")
        DataDT1.Columns.Add("acmDay")
        DataDT1.Columns.Add("摘要")
        ' On detail rows this is the composite draw number. On total rows it holds the allocated
        ' amount instead.
        DataDT1.Columns.Add("動支編號")
        ' On a voucher's first detail row this cell holds the net amount and the amount taken out,
        ' on two lines. On continuation rows it is DBNull, and on total rows it holds 會簽數 plus
        ' 標餘款.
        DataDT1.Columns.Add("簽證金額")
        ' Detail rows hold the award date, and a voucher's first row adds 標餘款 on a second line.
        ' Total rows hold 標餘款 alone.
        DataDT1.Columns.Add("決標日期")
        DataDT1.Columns.Add("決標金額")
        DataDT1.Columns.Add("動支金額")
        ' Detail rows hold the advance date and a second line. Total rows hold allocated minus 標餘款
        ' minus 會簽數.
        DataDT1.Columns.Add("暫付日期")
        DataDT1.Columns.Add("暫付金額")
        DataDT1.Columns.Add("實支日期")   '拿來放繳回款
        DataDT1.Columns.Add("實支金額")   '拿來放繳回數
        ' 動支餘額 is blanked on earlier rows of the same award, so it shows only on the award's
        ' latest row. It can also be forced to 0 when the previous line is fully paid.
        DataDT1.Columns.Add("動支餘額")
        DataDT1.Columns.Add("計畫名稱1")
        DataDT1.Columns.Add("計畫名稱2")
        DataDT1.Columns.Add("計畫名稱3")
        DataDT1.Columns.Add("acpPayNo")
        ' Detail rows and the total rows of empty groups set ReportTitle. The total rows that
        ' follow detail rows do not set it.
        DataDT1.Columns.Add("ReportTitle")

        ' 支付日期 is filled only on detail rows.
        DataDT1.Columns.Add("支付日期")
        ' On detail rows 支付金額 is paid plus advanced. On total rows it is 實支數 plus PaySumMoney plus
        ' 暫付數.
        DataDT1.Columns.Add("支付金額")
        DataDT1.Columns.Add("應付費用")

        ' dr4 is reused for every row built here: each detail row, then the two total rows that
        ' replace it at the end of a group.
        Dim dr4 As DataRow

        ' svYearMonthB and svYearMonthE are the start and end of the current pass, as "y/m/d" text
        ' with a Minguo year. Most code below splits them on "/" and expects three parts.
        Dim svYearMonthB, svYearMonthE As String
        Dim svYearMonth As Integer
        ' svMonthB and svMonthE bound the month loop and are read from the caller's date strings.
        Dim svMonthB, svMonthE As Integer
        ' PaySumMoney collects carried payments for one group. It is cleared when each group
        ' starts and read only by that group's total rows.
        Dim PaySumMoney As Double = 0

        '取分月 or 分每日
        Dim DateParts() As String

        ' These hold the names that CreatePayDetailTmpDT returns. Every later GetPayGroupDT and
        ' GetPayBookDT call receives one of them together with tmpConn.
        Dim tDTtmpnameA, tDTtmpnameB As String
        Dim tmpConn As SqlClient.SqlConnection

        ' tmpChk3 holds the ten-part payment key of the previous row. Unlike tmpChk1 and tmpChk2,
        ' it is not cleared when a new group starts.
        Dim tmpChk3 As String
        ' OldDataDG1 references the latest detail row of the current award, so its 動支餘額 can be
        ' blanked when another row of the same award follows. It is not reset between groups.
        Dim OldDataDG1 As DataRow
        ' SumRes holds the net draw for the current voucher run. Detail rows use it for their
        ' balance, and it can be written back onto the first row of a run.
        Dim SumRes As Double
        ' tmpRowIdx is the DataDT1 index of the first row of the current payment run. It is the
        ' target of the SumRes write-back.
        Dim tmpRowIdx As Integer
        ' wdate is the Gregorian form of the period end, used only for the PaySumMoney date test.
        Dim wdate As String

        ' With parMonthFlag the range runs from the start month to the end month. The month is the
        ' second "/" part when the date has three parts, and otherwise it is parsed from the date.
        If parMonthFlag Then
            ' Splitting on "/" lets a Minguo "y/m/d" string be read by position, because CDate
            ' would not parse a year such as 113 as intended.
            DateParts = SDateStr.Split("/")
            If UBound(DateParts) > 1 Then
                ' The string part is converted to Integer on assignment, so "02" gives 2.
                svMonthB = SDateStr.Split("/")(1)
            Else
                ' With fewer than three parts, the string is parsed as a date and its month is
                ' taken.
                svMonthB = Month(CDate(SDateStr))
            End If
            ' The end month is taken in the same way as the start month.
            DateParts = EDateStr.Split("/")
            If UBound(DateParts) > 1 Then
                svMonthE = EDateStr.Split("/")(1)
            Else
                svMonthE = Month(CDate(EDateStr))
            End If
        Else
            ' Without parMonthFlag, a three-part end date sets both bounds to its month, so the
            ' loop runs once over the whole start-to-end range.
            DateParts = EDateStr.Split("/")
            ' Three parts means a "y/m/d" string whose month can be read directly.
            If UBound(DateParts) > 1 Then
                svMonthB = EDateStr.Split("/")(1)
                svMonthE = EDateStr.Split("/")(1)
            Else
                svMonthE = Month(CDate(EDateStr)) '呼叫程式時,起月不變,只有迄月變
                svMonthE = Month(CDate(EDateStr))
            End If
        End If

        ' One connection serves the whole run. The ## temporary tables are created on it and read
        ' by later calls, so it must stay open until every month is done.
        tmpConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        ' The connection is opened once here and passed to every query below, so the ## tables
        ' they create and read belong to this one session.
        tmpConn.Open()
        ' The Catch block only rethrows, so the Finally block always closes the connection and
        ' makes the last OnlyRunCheck call, whether the report finishes or fails.
        Try
        ' With parMonthFlag each pass covers one month. The first month starts at SDateStr, middle
        ' months run from day 1 to their last day, and the last month ends at EDateStr. For
        ' 113/2/15 to 113/4/10 the passes are 113/2/15–113/2/29, 113/3/1–113/3/31 and
        ' 113/4/1–113/4/10. The year is always taken from SDateStr, so both dates must lie in the
        ' same year.
        For svYearMonth = svMonthB To svMonthE  '起迄月份
            ' Only parMonthFlag splits the range into calendar months. Otherwise both bounds are
            ' the caller's own dates.
            If parMonthFlag Then
                '跑起迄日各月份
                If svYearMonth = svMonthB Then
                    '起日
                    If SDateStr <> "" Then
                        ' The first month pass starts at the caller's exact start day, not at day
                        ' 1.
                        svYearMonthB = SDateStr
                    Else
                        svYearMonthB = Nothing
                    End If
                Else
                    '第二月~迄月
                    svYearMonthB = SDateStr.Split("/")(0) & "/" & svYearMonth & "/1"
                End If
                '迄日
                If svYearMonth = svMonthE Then
                    ' The last month pass ends at the caller's exact end day.
                    svYearMonthE = EDateStr
                Else
                    ' DaysInMonth needs a Gregorian year, so 1911 is added. For 113 and month 2
                    ' this gives 29.
                    svYearMonthE = SDateStr.Split("/")(0) & "/" & svYearMonth & "/" & _
                                   DateTime.DaysInMonth(CDbl(SDateStr.Split("/")(0)) + 1911, svYearMonth)
                End If
            Else
                ' Without parMonthFlag, both bounds are used exactly as given, for every pass of
                ' the loop.
                svYearMonthB = SDateStr
                svYearMonthE = EDateStr
            End If
            '呼叫程式時,起月不變,只有迄月變
            ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", False)

            ' Two global temporary tables are rebuilt on every month pass. ##TA01 has no start
            ' date and runs to the month's end date. ##TB01 is limited to the month's start and
            ' end. ##TA01 feeds the group list, the detail rows and the year-to-date row, and
            ' ##TB01 feeds only the period-total row.
            tDTtmpnameA = ReportFun.CreatePayDetailTmpDT(svYearMonthE, Nothing, 4, ToolsFun.StrFun.atoi(acmYear), True, True, True, True, True, "##TA01", tmpConn, parReloadFlag, parPassMod)
            ' ##TB01 differs from ##TA01 only in receiving svYearMonthB as a start date. Both use
            ' the same year, connection, reload flag and pass mode.
            tDTtmpnameB = ReportFun.CreatePayDetailTmpDT(svYearMonthE, svYearMonthB, 4, ToolsFun.StrFun.atoi(acmYear), True, True, True, True, True, "##TB01", tmpConn, parReloadFlag, parPassMod)
            'DT1預算,分配數,累計數
            ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", False)

            ' tbOrder has one row per budget group. Later steps read its key columns and its 預算金額,
            ' 凍結節約刪減數, 會簽數 and 標餘款 columns.
            tbOrder = ReportFun.GetPayGroupDT(GroupOrder & "群", svYearMonthE, Nothing, ToolsFun.StrFun.atoi(acmYear), Nothing, ToolsFun.StrFun.atoi(acvOutlayYear),
                                    acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode,
                                    oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum,
                                    acmProdCaseNum, False, False, False, False, Nothing,
                                    plnLevel, oulLevel, 2, Nothing, Nothing, -1, -1, Filter, True, True, True, True, True, ShowLevelFlag, Nothing,
                                    3, TopCnt, False, "0", parBgtKind, tDTtmpnameA, tmpConn, Nothing, False, parPassMod, parBgtWhereTxt, "1")

            ' This check runs after the group list is loaded and before the detail query.
            ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", False)

            'DT2累計數,凍結過的
            '把E_DT2 表頭的 acmYear,acmNo 取出,呼叫有另外加工的 PayBookDT(),表身的內容為合併後的累計數

            Dim SDates() As String = svYearMonthB.Split("/")
            ' ChkDays is True only for a three-part start date whose month and day are 1. Val
            ' reads "01" as 1, so "113/01/01" also counts.
            Dim ChkDays As Boolean = False
            If UBound(SDates) = 2 Then
                If Val(SDates(1)) = 1 AndAlso Val(SDates(2)) = 1 Then ChkDays = True
            End If
            ' When the start is 1 January, no start date is passed, so the detail rows cover the
            ' year from its first day up to the end date. Any other start date limits the rows to
            ' the period.
            If ChkDays Then
                ' Both branches read ##TA01 and differ only in the start-date argument. The
                ' select-list fragment puts the aliased acmBgtUnitNo in front of *, and the group
                ' filter below matches on it.
                DT2 = ReportFun.GetPayBookDT(Nothing, svYearMonthE, Nothing, ToolsFun.StrFun.atoi(acmYear), Nothing, _
                                   ToolsFun.StrFun.atoi(acvOutlayYear), _
                                   acvBgtSourceCode, acvAccKind, acmBgtUnitNo, _
                                   acmWorkUnitNo, acvBizCode, plnPlanCode, _
                                   oulOutlayCode, acmWorkUserNo, acmMemo, _
                                   acmPayName, acmWordNum, acmProdCaseNum, _
                                   ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, ", IsNull(acvBgtDepCode, M.acmBgtUnitNo) As acmBgtUnitNo, * ", _
                                   Nothing, Nothing, -1, -1, Filter, parAccNoFlag, -1, tDTtmpnameA, tmpConn, False, parPassMod)
            Else
                ' Here svYearMonthB is passed as the start date, so only lines on or after the
                ' period start are returned.
                DT2 = ReportFun.GetPayBookDT(Nothing, svYearMonthE, svYearMonthB, ToolsFun.StrFun.atoi(acmYear), Nothing, _
                                   ToolsFun.StrFun.atoi(acvOutlayYear), _
                                   acvBgtSourceCode, acvAccKind, _
                                   acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, _
                                   oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, _
                                   acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, _
                                   ChkNoFinalFlag, ", IsNull(acvBgtDepCode, M.acmBgtUnitNo) As acmBgtUnitNo, * ", _
                                   Nothing, Nothing, -1, -1, Filter, parAccNoFlag, -1, tDTtmpnameA, tmpConn, False, parPassMod)
            End If

            '依預算群別 plan科目 outlay科目 bizcode 取DT2 支付金額,暫付金額

            Dim strOutlayYear As String = ""
            '取得viwe所有欄位
            '建立上面的和下面一樣的欄位名
            Dim y As Integer

            ' LevelColumns and KeyColumns are rebuilt on each month pass, because tbOrder is
            ' reloaded for each month.
            Dim LevelColumns As New SortedList
            Dim KeyColumns As New SortedList
            ' i is the last column index. It is reused below as the row index for the plan
            ' lookups, which is safe only because this loop finishes first.
            Dim i As Integer = tbOrder.Columns.Count - 1  '欄位數

            ' LevelColumns maps a fixed step number (1 to 8) to the tbOrder column that drives it.
            ' Because SortedList orders by key, the group filter is always built in the order
            ' year, source, kind, work unit, budget unit, biz, plan, outlay. Source, kind, units
            ' and biz get a step only when the caller left that parameter empty. A fixed parameter
            ' is therefore not filtered again per group. KeyColumns lists all eight key columns
            ' by name so each detail row copies them from the group row.
            For y = 0 To i
                ' Any column of tbOrder other than the eight key columns is ignored here.
                Select Case tbOrder.Columns(y).ColumnName '移除重複欄位
                    Case "acvOutlayYear"
                        ' The outlay year always gets step 1, whether or not the caller passed
                        ' acvOutlayYear.
                        LevelColumns.Add(1, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "acvBgtSourceCode"
                        ' In VB, comparing a String with Nothing treats Nothing as "", so an empty
                        ' string also counts as not supplied here.
                        If acvBgtSourceCode = Nothing Then LevelColumns.Add(2, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "acvAccKind"
                        If acvAccKind = Nothing Then LevelColumns.Add(3, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "acmWorkUnitNo"
                        If acmWorkUnitNo = Nothing Then LevelColumns.Add(4, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "acmBgtUnitNo"
                        If acmBgtUnitNo = Nothing Then LevelColumns.Add(5, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "acvBizCode"
                        If acvBizCode = Nothing Then LevelColumns.Add(6, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "plnPlanCode"
                        ' Plan and outlay always get steps 7 and 8, even when the caller fixed
                        ' plnPlanCode or oulOutlayCode. Those steps then re-derive the names per
                        ' group.
                        LevelColumns.Add(7, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case "oulOutlayCode"
                        LevelColumns.Add(8, y)
                        KeyColumns.Add(tbOrder.Columns(y).ColumnName, y)
                    Case Else
                End Select
            Next

            ' These locals are declared inside the month loop without initial values. In VB they
            ' do not reset on each pass, so a name set in one group or month stays until a later
            ' step assigns it again.
            Dim strBgtSourceName As String
            Dim acvBgtSourceCodeStr As String
            Dim strAccKindName As String
            Dim acvAccKindStr As String
            Dim strWorkUnitName As String
            Dim acmWorkUnitNoStr As String
            Dim strBgtUnitName As String
            Dim acmBgtUnitNoStr As String
            Dim strBizName As String
            Dim acvBizCodeStr As String
            Dim strPlanName As String
            Dim acvPlanCodeStr As String
            Dim strOutlayName As String
            Dim acvOutlayCodeStr As String
            ' The three sub-plan names are filled from the second, third and fourth rows of the
            ' plan lookup.
            Dim strPlanName1, strPlanName2, strPlanName3 As String
            ' tmpChk1 and tmpChk2 are cleared when each group starts, so merging never spans two
            ' groups.
            Dim tmpChk1, tmpChk2 As String

            ' Names for parameters the caller fixed are looked up once per month. Steps 2 to 8
            ' replace them per group when that parameter is open.
            If acvBgtSourceCode <> Nothing Then
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select orgName ", Nothing, acvBgtSourceCode, Nothing, 1, Nothing, Nothing, Nothing, "1")
                ' The name is read over tmpConn, so it runs on the same session as the temporary
                ' tables.
                strBgtSourceName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                ' The code is kept in the same Str variable that step 2 fills for open parameters.
                ' The total-row queries read it only when the parameter itself is empty.
                acvBgtSourceCodeStr = acvBgtSourceCode
            End If
            If acvAccKind <> Nothing Then
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetAccKindSql(" Select accKindName ", acvAccKind, Nothing, Nothing, Nothing, "1")
                ' The kind name comes from GetAccKindSql in the same way as the source name.
                strAccKindName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                acvAccKindStr = acvAccKind
            End If
            If acmWorkUnitNo <> Nothing Then
                ' Work unit and budget unit names both come from GetDepSql and differ only in the
                ' code passed.
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmWorkUnitNo, Nothing, Nothing, 0, False, Nothing, "1")
                strWorkUnitName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                acmWorkUnitNoStr = acmWorkUnitNo
            End If
            If acmBgtUnitNo <> Nothing Then
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmBgtUnitNo, Nothing, Nothing, 0, False, Nothing, "1")
                strBgtUnitName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                acmBgtUnitNoStr = acmBgtUnitNo
            End If
            If acvBizCode <> Nothing Then
                ' The biz name is looked up by outlay year and code. strOutlayYear is set here, so
                ' later steps have a year even when step 1 finds 0.
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetBizNameSql(" Select BizName ", CStr(acvOutlayYear), acvBizCode, Nothing, Nothing, Nothing, Nothing, "1")
                strBizName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                acvBizCodeStr = acvBizCode
                strOutlayYear = CStr(acvOutlayYear)
            End If
            If plnPlanCode <> Nothing Then
                ' The LIKE condition is reversed: it returns every plan whose code is a prefix of
                ' plnPlanCode, meaning the plan and its parents. Quotes are doubled so the code
                ' stays inside the SQL literal.
                Dim tmpDT2 As DataTable = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", acvOutlayYear, Nothing, Nothing, "2", Nothing, Nothing, False,
                                                                            " and '" & Replace(plnPlanCode, "'", "''") & "' Like A.plnPlanCode + '%' ",
                                                                            Nothing, Nothing, "codPlanCode")
                ' The four names are cleared before filling, so fewer than four returned rows
                ' leave the rest empty instead of stale.
                strPlanName = ""
                strPlanName1 = ""
                strPlanName2 = ""
                strPlanName3 = ""
                ' An earlier outlay year is shown in front of the name. For outlay year 112 in
                ' acmYear 113, the name becomes "(112)" followed by the plan name.
                If acvOutlayYear < acmYear Then strPlanName &= "(" & acvOutlayYear & ")"
                ' The first row gives the plan name and rows 1 to 3 fill 計畫名稱1 to 計畫名稱3. Any
                ' further rows are ignored, and with fewer rows the remaining names stay empty.
                For i = 0 To tmpDT2.Rows.Count - 1
                    Select Case i
                        Case 0
                            strPlanName &= tmpDT2.Rows(i).Item("plnPlanName")
                        Case 1
                            strPlanName1 = tmpDT2.Rows(i).Item("plnPlanName")
                        Case 2
                            strPlanName2 = tmpDT2.Rows(i).Item("plnPlanName")
                        Case 3
                            strPlanName3 = tmpDT2.Rows(i).Item("plnPlanName")
                    End Select
                Next
                ' Here the outlay year and plan code are stored for the total-row queries.
                strOutlayYear = CStr(acvOutlayYear)
                acvPlanCodeStr = plnPlanCode
            End If
            If oulOutlayCode <> Nothing Then
                ' The outlay name is looked up by outlay year and outlay code.
                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetOutlaySql(" select oulOutlayName ", CStr(acvOutlayYear), oulOutlayCode, Nothing, 1, Nothing, Nothing, " 1", "codOutlayCode")
                strOutlayName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                acvOutlayCodeStr = oulOutlayCode
                ' `& ""` turns Nothing into "", so strOutlayYear is filled only when neither the
                ' biz block nor the plan block has set it.
                If strOutlayYear & "" = "" Then strOutlayYear = CStr(acvOutlayYear)
            End If

            '迴圈每筆DT1
            Dim rr As Integer
            ' One pass per budget group. Filter1 collects fragments that each end in " And ", and
            ' the acmMonth condition added after the loop always closes the expression.
            For rr = 0 To tbOrder.Rows.Count - 1
                ' OnlyRunCheck is called once for each group.
                ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", False)
                ' Filter1 has an initial value, so unlike the Dim lines above it, it starts empty
                ' for every group.
                Dim Filter1 As String = ""
                ' dr1 is the group row, read by each level step and copied into each detail row.
                Dim dr1 As DataRow = tbOrder.Rows(rr)   '一筆

                ' Sum0 holds the running acvMoney total for the current award. It is reset for
                ' each group and whenever a new award starts.
                Dim Sum0 As Double
                Dim jj As Integer
                Dim tmpNo As String
                ' OldtmpNo1 holds the previous row's seven-part award key. It starts empty so the
                ' first row of a group always starts a new award.
                Dim OldtmpNo1 As String
                ' idx is -1 until the first continuation row of a voucher is met.
                Dim idx As Integer
                ' ChkAddFlag is set again for every detail row from CheckPlanChanged.
                Dim ChkAddFlag As Boolean
                ''20060522 上筆是轉正資料,卻沒有原始資料,也要顯示轉正
                Dim NoPassFlag1 As Boolean
                Dim x As Integer

                ' The keys are Integers, so SortedList walks them in ascending step order. Steps
                ' missing from LevelColumns are skipped.
                For x = 0 To LevelColumns.Count - 1
                    ' GetByIndex(x) gives the tbOrder column index for this step, and dr1.Item
                    ' reads the group's value from it.
                    Select Case Val(LevelColumns.GetKey(x))
                        Case 1
                            ' An outlay year of 0 adds no year condition. strOutlayYear keeps the group's
                            ' year, and the total-row queries use it as their outlay year.
                            strOutlayYear = CStr(Val(dr1.Item(LevelColumns.GetByIndex(x)) & ""))
                            ' strOutlayYear comes from CStr(Val(...)), so it is always numeric and
                            ' CDbl cannot fail here. An empty or null year becomes "0".
                            If CDbl(strOutlayYear) <> 0 Then Filter1 &= " acvOutlayYear = " & strOutlayYear & " And "
                        Case 2
                            ' `& ""` turns a DBNull cell into "", which then selects the "全部"
                            ' branch.
                            acvBgtSourceCodeStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acvBgtSourceCodeStr <> "" Then
                                ' The code is put straight into the DataView filter text between
                                ' single quotes.
                                Filter1 &= " acvBgtSourceCode = '" & acvBgtSourceCodeStr & "' And "
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select orgName ", Nothing, acvBgtSourceCodeStr, Nothing, 1, Nothing, Nothing, Nothing, "1")
                                ' The source name is refreshed for each group, replacing any name
                                ' looked up before the loop.
                                strBgtSourceName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strBgtSourceName = "全部"
                            End If
                        Case 3
                            ' The kind step works like the source step: a filter on acvAccKind, a
                            ' name from GetAccKindSql, or "全部" when empty.
                            acvAccKindStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acvAccKindStr <> "" Then
                                Filter1 &= " acvAccKind = '" & acvAccKindStr & "' And "
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetAccKindSql(" Select accKindName ", acvAccKindStr, Nothing, Nothing, Nothing, "1")
                                strAccKindName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strAccKindName = "全部"
                            End If
                        Case 4
                            ' The work-unit step filters on acmWorkUnitNo and reads the name
                            ' through GetDepSql.
                            acmWorkUnitNoStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acmWorkUnitNoStr <> "" Then
                                Filter1 &= " acmWorkUnitNo = '" & acmWorkUnitNoStr & "' And "
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmWorkUnitNoStr, Nothing, Nothing, 0, False, Nothing, "1")
                                strWorkUnitName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strWorkUnitName = "全部"
                            End If
                        Case 5
                            acmBgtUnitNoStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acmBgtUnitNoStr <> "" Then
                                ' This matches DT2's acmBgtUnitNo column, which the GetPayBookDT
                                ' select list aliases from IsNull(acvBgtDepCode, M.acmBgtUnitNo).
                                ' When the group has no budget unit but tbOrder has a work-unit
                                ' column, the work unit's name is shown as the budget unit.
                                Filter1 &= " IsNull(acmBgtUnitNo, acmWorkUnitNo) = '" & acmBgtUnitNoStr & "' And "
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmBgtUnitNoStr, Nothing, Nothing, 0, False, Nothing, "1")
                                strBgtUnitName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            ElseIf tbOrder.Columns.Contains("acmWorkUnitNo") Then
                                ' CStr is applied to the raw cell, so this branch needs the
                                ' group's acmWorkUnitNo to hold a value.
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", CStr(tbOrder.Rows(rr)("acmWorkUnitNo")), Nothing, Nothing, 0, False, Nothing, "1")
                                strBgtUnitName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strBgtUnitName = "全部"
                            End If
                        Case 6
                            ' Biz, plan and outlay names depend on the year, so each of these
                            ' steps reads acvOutlayYear from the group row again.
                            strOutlayYear = CStr(Val(dr1("acvOutlayYear") & ""))
                            ' The biz code comes from dr1 through the column index that step 6
                            ' stores.
                            acvBizCodeStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acvBizCodeStr <> "" Then
                                Filter1 &= " acvBizCode = '" & acvBizCodeStr & "' And "
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetBizNameSql(" Select BizName ", strOutlayYear, acvBizCodeStr, Nothing, Nothing, Nothing, Nothing, "1")
                                strBizName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strBizName = "全部"
                            End If
                        Case 7
                            strOutlayYear = CStr(Val(dr1("acvOutlayYear") & ""))
                            acvPlanCodeStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acvPlanCodeStr <> "" Then
                                ' Plan and outlay codes are matched by prefix, so a parent code
                                ' pulls in every sub-code under it.
                                Filter1 &= " acvPlanCode Like '" & tbOrder.Rows(rr)("plnPlanCode") & "%' And "
                                ' The plan lookup uses the group's outlay year and passes tmpConn.
                                Dim tmpDT2 As DataTable = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", CInt(strOutlayYear), Nothing, Nothing, "2", Nothing, Nothing, False,
                                                                                            " and '" & Replace(tbOrder.Rows(rr)("plnPlanCode") & "", "'", "''") & "' Like A.plnPlanCode + '%' ",
                                                                                            Nothing, tmpConn, "codPlanCode")
                                strPlanName = ""
                                strPlanName1 = ""
                                strPlanName2 = ""
                                strPlanName3 = ""
                                ' When the group's outlay year is earlier than acmYear, the year
                                ' is put in front of the name, for example "(112)" followed by the
                                ' name when acmYear is 113.
                                If CDbl(strOutlayYear) < acmYear Then strPlanName &= "(" & strOutlayYear & ")"
                                For i = 0 To tmpDT2.Rows.Count - 1
                                    Select Case i
                                        Case 0
                                            strPlanName &= tmpDT2.Rows(i).Item("plnPlanName")
                                        Case 1
                                            strPlanName1 = tmpDT2.Rows(i).Item("plnPlanName")
                                        Case 2
                                            strPlanName2 = tmpDT2.Rows(i).Item("plnPlanName")
                                        Case 3
                                            strPlanName3 = tmpDT2.Rows(i).Item("plnPlanName")
                                    End Select
                                Next
                            Else
                                ' An empty plan code shows "全部" and leaves the three sub-plan
                                ' names as they were.
                                strPlanName = "全部"
                            End If
                        Case 8
                            strOutlayYear = CStr(Val(dr1("acvOutlayYear") & ""))
                            acvOutlayCodeStr = dr1.Item(LevelColumns.GetByIndex(x)) & ""
                            If acvOutlayCodeStr <> "" Then
                                ' A "%" is added after the outlay code, so code 51 also matches
                                ' 5101 and 5102.
                                Filter1 &= " acvOutlayCode Like '" & acvOutlayCodeStr & "%' And "
                                ' The outlay name is read for the exact code and the group's year.
                                Dim tSQL As String = DB.BasicData.DAT.BasicData.GetOutlaySql(" select oulOutlayName ", strOutlayYear, acvOutlayCodeStr, Nothing, 1, Nothing, Nothing, " 1", "codOutlayCode")
                                strOutlayName = ToolsFun.MsDbFun.GetDbVal(tSQL, Nothing, tmpConn)
                            Else
                                strOutlayName = "全部"
                            End If
                    End Select
                Next

                ' Detail rows are limited to months up to the period's end month.
                SDates = svYearMonthE.Split("/")
                ' The end bound's month closes the filter. This fragment has no trailing " And ",
                ' so the expression is complete.
                If UBound(SDates) > 1 Then
                    ' The month part is put in as text, so "02" becomes the number literal 2 in
                    ' the filter.
                    Filter1 &= "  acmMonth <= " & svYearMonthE.Split("/")(1)
                Else
                    Filter1 &= "  acmMonth <= " & Month(CDate(svYearMonthE))
                End If
                ' Setting RowFilter replaces the previous group's filter. The Count and Item calls
                ' below see only this group's lines up to the end month.
                DT2.DefaultView.RowFilter = Filter1

                'task2689 1790 不分配數排序
                Select Case parOrderFlag
                    ' Any parOrderFlag other than "1" gets the same sort as "0".
                    Case "0"
                        ' The rows are compared with the previous row below (tmpChk1, tmpChk2,
                        ' tmpChk3, OldtmpNo1). Only rows that sit next to each other in this order
                        ' are merged into one commitment, award or payment, so the key columns
                        ' must stay in the sort.
                        DT2.DefaultView.Sort = " 簽證日期, 動支編號, acmNo, acvNo, acmNo1, acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1 "
                    Case "1"
                        ' Sort "1" puts the draw number first, so rows of one commitment stay
                        ' together even when their signing dates differ.
                        DT2.DefaultView.Sort = " 動支編號, 簽證日期, 決標日期, 報支日期, 轉正日期 "
                    Case Else
                        DT2.DefaultView.Sort = " 簽證日期, 動支編號, acmNo, acvNo, acmNo1, acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1 "
                End Select

                ' These values are reset for each group, so amounts and keys never carry from one
                ' group to the next.
                Sum0 = 0
                ' PaySumMoney is reset here, so each group's total rows add only that group's
                ' carried payments.
                PaySumMoney = 0
                OldtmpNo1 = ""
                ' idx -1 means no continuation row has been met yet.
                idx = -1
                ChkAddFlag = False
                NoPassFlag1 = False
                ' Inside this block, .Item(jj) is the jj-th DataRowView of the filtered, sorted
                ' view, and .Count is its size.
                With DT2.DefaultView
                    tmpChk1 = ""
                    tmpChk2 = ""

                    ' A group with no lines in the view goes to the Else branch, which still
                    ' writes both total rows.
                    If DT2.DefaultView.Count > 0 Then
                        ' GroupNum is never reset, so each group in each month gets the next
                        ' number. DataGroupNo is zero-padded, so 7 becomes "007".
                        GroupNum += 1
                        ' jj runs over the filtered view, and the last value triggers the total
                        ' rows.
                        For jj = 0 To DT2.DefaultView.Count - 1

                            ' sumFZero stays 0 on continuation rows. Only the branch for a
                            ' voucher's first row sets it, so only that row's advance is reduced
                            ' by the offset.
                            Dim sumFZero As Double = 0 '原
                            ' NewRow gives a detached row with the table's columns. It joins
                            ' DataDT1 only if one of the Rows.Add calls below runs, and some paths
                            ' never add it.
                            dr4 = DataDT1.NewRow
                            Dim tmpstr, tmpdate As String
                            ' Each key column is copied by name from the group row, so the detail
                            ' row and its group row carry identical key values.
                            For x = 0 To KeyColumns.Count - 1
                                dr4.Item(KeyColumns.GetKey(x)) = dr1.Item(KeyColumns.GetByIndex(x))
                            Next

                            ' ChkAddFlag marks rows where CheckPlanChanged is true for the full
                            ' key. Those rows take their voucher and draw amounts from 實支金額
                            ' instead of the signed amounts. AndAlso skips the call unless both
                            ' acpPayYear and acpPayNo1 are positive.
                            If Val(.Item(jj)("acpPayYear") & "") > 0 AndAlso _
                                Val(.Item(jj)("acpPayNo1") & "") > 0 AndAlso _
                                CheckPlanChanged(CInt(Val(.Item(jj)("acmYear") & "")),
                                             CInt(Val(.Item(jj)("acmNo") & "")),
                                             CInt(Val(.Item(jj)("acvNo") & "")),
                                             CInt(Val(.Item(jj)("acmNo1") & "")),
                                             CInt(Val(.Item(jj)("acvNo1") & "")),
                                             CInt(Val(.Item(jj)("acmNo2") & "")),
                                             CInt(Val(.Item(jj)("acvNo2") & "")),
                                             CInt(Val(.Item(jj)("acpPayYear") & "")),
                                             CInt(Val(.Item(jj)("acpPayNo") & "")),
                                             CInt(Val(.Item(jj)("acvSubNo") & "")),
                                             CInt(Val(.Item(jj)("acpPayNo1") & "")),
                                             CInt(Val(.Item(jj)("acvSubNo1") & "")), Nothing) Then
                                ' With ChkAddFlag set, the amount cells below come from 實支金額
                                ' instead of 簽證金額 and 動支金額.
                                ChkAddFlag = True
                            Else
                                ChkAddFlag = False
                            End If

                            ' The cell values are joined without Val, so a null part gives an
                            ' empty segment between colons.
                            tmpNo = .Item(jj)("acmNo") & ":" & .Item(jj)("acvNo") & _
                                    ":" & .Item(jj)("acmNo1") & ":" & .Item(jj)("acvNo1") & ":" & .Item(jj)("acmNo2")
                            dr4("AllID") = tmpNo
                            ' The "00#" format gives at least three digits, so group 12 becomes
                            ' "012".
                            dr4("DataGroupNo") = Format(GroupNum, "00#")

                            ' jj counts positions in the filtered view, including rows later
                            ' dropped, so DataNo values among kept rows can skip numbers.
                            dr4("DataNo") = jj
                            ' Both bounds must be "y/m/d" strings with three parts. The header
                            ' reads, for example, 中華民國113年2月1日 至 113年2月29日.
                            dr4("DataDate") = "中華民國" & svYearMonthB.Split("/")(0) & "年" & _
                                                           svYearMonthB.Split("/")(1) & "月" & _
                                                           svYearMonthB.Split("/")(2) & "日  至 " & _
                                              svYearMonthE.Split("/")(0) & "年" & _
                                                           svYearMonthE.Split("/")(1) & "月" & _
                                                           svYearMonthE.Split("/")(2) & "日"
                            ' The title is set on each detail row.
                            dr4("ReportTitle") = parReportTitle
                            ' 預算金額 holds "budget;adjust1;adjust2" and 凍結節約刪減數 holds
                            ' "frozen;saved;cut". Each needs three ";" parts or the index throws.
                            ' For "1000;200;-50", 增減調整數 is 150 and 全年可用數 is 1150.
                            dr4("增減調整數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + _
                                     Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                            ' The annual budget is the first ";" part of 預算金額.
                            dr4("全年預算數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(0))
                            dr4("凍結數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(0))
                            dr4("節約數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(1))
                            dr4("刪減數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(2))
                            ' 會簽數 is copied unformatted. The remaining-amount formula reads it
                            ' back with Val.
                            dr4("全年簽證數") = tbOrder.Rows(rr)("會簽數")
                            dr4("全年可用數") = Val(dr4("全年預算數") & "") + Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                            ' 標餘款 is copied unformatted and subtracted in 剩餘可用數 below.
                            dr4("保留標餘款") = tbOrder.Rows(rr)("標餘款")
                            ' With 全年可用數 1150, 會簽數 600, 標餘款 30, frozen 100, saved 0 and cut 20,
                            ' the remaining amount is 400.
                            dr4("剩餘可用數") = Val(dr4("全年可用數") & "") - _
                                                          Val(dr4("全年簽證數") & "") - _
                                                          Val(dr4("保留標餘款") & "") - _
                                                          Val(dr4("凍結數") & "") - _
                                                          Val(dr4("節約數") & "") - _
                                                          Val(dr4("刪減數") & "") '這裡要扣除 保留標餘款
                            ' Names come from whatever the level steps or the pre-loop lookups
                            ' last assigned.
                            dr4("預算來源") = strBgtSourceName
                            dr4("承辦業務") = strBizName
                            dr4("支出性質") = strAccKindName
                            dr4("計畫名稱") = strPlanName

                            dr4("計畫名稱1") = strPlanName1
                            dr4("計畫名稱2") = strPlanName2
                            dr4("計畫名稱3") = strPlanName3

                            dr4("用途別科目") = strOutlayName
                            dr4("預算單位") = strBgtUnitName
                            dr4("執行單位") = strWorkUnitName
                            '**********************任務300320 呼叫時,起日為1月的動支日期,要顯示出來
                            Select Case parOrderFlag
                                ' `Case Is = "1"` matches exactly the value "1".
                                Case Is = "1"
                                    ''加一個判斷 有日期格式才拆.......20061023
                                    If .Item(jj)("簽證日期") & "" <> "" Then
                                        ' With parOrderFlag "1", month and day come from the
                                        ' signing date when it has one.
                                        dr4("acmMonth") = Format(CDate(.Item(jj)("簽證日期")), "yyyy/MM/dd").Split("/")(1)
                                        dr4("acmDay") = Format(CDate(.Item(jj)("簽證日期")), "yyyy/MM/dd").Split("/")(2)
                                    Else
                                        ' Without a signing date, the month and day columns from
                                        ' the detail line are used.
                                        dr4("acmMonth") = .Item(jj)("acmMonth")
                                        dr4("acmDay") = .Item(jj)("acmDay")
                                    End If
                                Case Else
                                    ' For other sort flags, month and day always come from the
                                    ' detail line.
                                    dr4("acmMonth") = .Item(jj)("acmMonth")
                                    dr4("acmDay") = .Item(jj)("acmDay")
                            End Select

                            ' 應付費用 is filled only when the memo comes from GetMasterMemo and
                            ' SysKind is RALRITOR.
                            If parMemoType = "1" Then
                                ' Memo type "1" uses the line's own 摘要 after the carry mark and
                                ' the handler name in parentheses.
                                dr4("摘要") = .Item(jj)("結轉") & "(" & .Item(jj)("承辦人") & ")" & .Item(jj)("摘要") & ""
                            Else
                                ' CInt is applied directly to acmYear and acmNoPrv, so those
                                ' columns must be non-null. The other numbers go through Val and
                                ' default to 0.
                                dr4("摘要") = .Item(jj)("結轉") & "(" & .Item(jj)("承辦人") & ")" & _
                                            GetMasterMemo(CInt(.Item(jj)("acmYear")), CInt(.Item(jj)("acmNoPrv")), CInt(Val(.Item(jj)("acmNo1") & "")), CInt(Val(.Item(jj)("acmNo2") & "")), CInt(Val(.Item(jj)("acpPayYear") & "")), CInt(Val(.Item(jj)("acpPayNo") & "")), CInt(Val(.Item(jj)("acpPayNo1") & "")), Nothing)
                                ' SysKind is read from the application's appSettings on every row
                                ' where the memo comes from GetMasterMemo.
                                Dim SysV As String = System.Configuration.ConfigurationSettings.AppSettings("SysKind")
                                Select Case SysV
                                    Case "RALRITOR"
                                        ' The payable amount is computed from the caller's
                                        ' EDateStr and SDateStr, not from the month pass bounds.
                                        dr4("應付費用") = GetGetEstimateMoneySum1(CInt(.Item(jj)("acmYear")), CInt(.Item(jj)("acmNoPrv")), CInt(Val(.Item(jj)("acmNo2") & "")), EDateStr, SDateStr, Nothing)
                                End Select
                            End If
                            '**********************任務300320
                            dr4("動支編號") = .Item(jj)("動支編號") & "-" & Val(.Item(jj)("acmNo1") & "") & "-" & _
                            Val(.Item(jj)("acmNo2") & "") & "-" & Val(.Item(jj)("acpPayNo") & "") & "-" & Val(.Item(jj)("acpPayNo1") & "")

                            ' On a voucher's first row, 標餘款 is added later as a second line of
                            ' this cell.
                            dr4("決標日期") = DB.Base.BIZ.BaseBiz.WDateToCDate(.Item(jj)("決標日期") & "")
                            tmpdate = ""
                            ' IsDate guards the conversion, so text in the advance date that is
                            ' not a date leaves the first line empty.
                            If .Item(jj)("暫付日期") & "" <> "" Then _
                                tmpdate = If(IsDate(.Item(jj)("暫付日期")), DB.Base.BIZ.BaseBiz.WDateToCDate(.Item(jj)("暫付日期") & ""), "")
                            ' Two-line cells put a date before the line feed. The ideographic
                            ' space keeps a second line even when it is empty.
                            dr4("暫付日期") = tmpdate & Chr(10) & ChrW(12288)
                            ' Negative amounts appear in parentheses, so −1500 shows as (1,500).
                            tmpstr = Format(Val(.Item(jj)("繳回款") & ""), "#,##0;(#,##0);""")
                            ' The date sits on the first line of this cell. The deletion rules
                            ' below read it back by splitting at the line feed.
                            dr4("實支日期") = DB.Base.BIZ.BaseBiz.WDateToCDate(.Item(jj)("實支日期") & "") & Chr(10) & tmpstr

                            ' PaySumMoney adds up payments on carried rows whose payment date
                            ' falls inside the period. It is added to the period total's 實支金額 and
                            ' to 支付金額 on both total rows. For example, carried payments of 300 and
                            ' 200 in range add 500. It is reset for each group.
                            If .Item(jj)("結轉") & "" <> "" And .Item(jj)("實支日期") & "" <> "" Then  '不是靠結轉求出相差數
                                Dim vdate As String
                                ' A Minguo start year gets 1911 added so both bounds match the
                                ' Gregorian 實支日期.
                                If CDbl(svYearMonthB.Split("/")(0)) > 1911 Then
                                    vdate = svYearMonthB
                                    wdate = svYearMonthE
                                Else
                                    ' For "113/2/1" this gives "2024/2/1". The end bound is
                                    ' converted the same way.
                                    vdate = Val(svYearMonthB.Split("/")(0)) + 1911 & "/" & svYearMonthB.Split("/")(1) & "/" & svYearMonthB.Split("/")(2)
                                    wdate = Val(svYearMonthE.Split("/")(0)) + 1911 & "/" & svYearMonthE.Split("/")(1) & "/" & svYearMonthE.Split("/")(2)
                                End If
                                'vdata,wdate   y/m/d   
                                If .Item(jj)("實支日期") >= vdate And .Item(jj)("實支日期") <= wdate Then
                                    ' Only carried rows with a payment date add to PaySumMoney,
                                    ' and only when that date falls within the period.
                                    PaySumMoney += Val(.Item(jj)("實支金額") & "")
                                End If
                            End If

                            ' The refund number sits under the paid amount on the second line.
                            tmpstr = .Item(jj)("繳回號") & ""
                            dr4("實支金額") = Format(Val(.Item(jj)("實支金額") & ""), "#,##0;(#,##0);""") & Chr(10) & tmpstr
                            ' Paid plus advanced. For example, 800 and 200 show as 1,000.
                            dr4("支付金額") = Format(Val(.Item(jj)("實支金額") & "") + _
                                                     Val(.Item(jj)("暫付金額") & ""), "#,##0;(#,##0);""")

                            ' The payment date is used when there is one, otherwise the advance
                            ' date.
                            If .Item(jj)("實支日期") & "" = "" Then
                                ' With no payment date, the advance date is shown. An empty
                                ' advance date gives whatever WDateToCDate returns for "".
                                dr4("支付日期") = DB.Base.BIZ.BaseBiz.WDateToCDate(.Item(jj)("暫付日期") & "")
                            Else
                                dr4("支付日期") = DB.Base.BIZ.BaseBiz.WDateToCDate(.Item(jj)("實支日期") & "")
                            End If

                            ' tmpChk1 is the previous row's voucher key (year, acmNo, acvNo,
                            ' acmNo1, acvNo1). A matching row continues the same voucher, so its
                            ' voucher amount and advance cells are left blank and the amount is
                            ' not shown twice.
                            If tmpChk1 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                        Val(.Item(jj)("acmNo") & "") & ":" & _
                                        Val(.Item(jj)("acvNo") & "") & ":" & _
                                        Val(.Item(jj)("acmNo1") & "") & ":" & _
                                        Val(.Item(jj)("acvNo1") & "") Then
                                ' idx is set only on the first continuation row of a voucher. It
                                ' points to the last row already added, which is the row the later
                                ' write-back and deletes start from.
                                If idx < 0 Then idx = DataDT1.Rows.Count - 1
                                ' DBNull leaves the voucher cell empty. Val of it reads as 0,
                                ' which the write-back check below relies on.
                                dr4("簽證金額") = DBNull.Value
                                dr4("暫付金額") = ""
                                ' tmpChk2 is the award key (acmNo2, acvNo2) inside the voucher. A
                                ' repeated award leaves the draw and award cells blank.
                                If tmpChk2 = Val(.Item(jj)("acmNo2") & "") & ":" & _
                                            Val(.Item(jj)("acvNo2") & "") Then
                                    ' A repeated award shows neither the draw nor the award amount
                                    ' again.
                                    dr4("動支金額") = DBNull.Value
                                    dr4("決標金額") = ""
                                Else
                                    ' A changed-plan row takes its draw from 實支金額 and starts
                                    ' SumRes from it.
                                    If ChkAddFlag = True Then
                                        dr4("動支金額") = Format(Val(.Item(jj)("實支金額") & ""), "#,##0;(#,##0);""") & Chr(10)
                                        SumRes = Val(.Item(jj)("實支金額") & "")
                                    Else
                                        ' An acmNo1 of 0 with CheckActMain1Data greater than 0
                                        ' subtracts no adjustment, because an empty tmpstr gives
                                        ' Val 0.
                                        If Val(.Item(jj)("acmNo1") & "") = 0 And _
                                            CheckActMain1Data(CInt(.Item(jj)("acmYear")), CInt(.Item(jj)("acmNo"))) > 0 Then
                                            tmpstr = ""
                                        Else
                                            ' This adjustment query uses the caller's EDateStr,
                                            ' not the month end, and passes Nothing as the
                                            ' connection.
                                            tmpstr = ReportFun.GetSumAdjustMoney(EDateStr, Nothing,
                                                                        CInt(.Item(jj)("acmYear")),
                                                                        CInt(.Item(jj)("acmNo")),
                                                                        CInt(.Item(jj)("acvNo")),
                                                                        CInt(Val(.Item(jj)("acmNo1") & "")),
                                                                        CInt(Val(.Item(jj)("acvNo1") & "")),
                                                                        CInt(Val(.Item(jj)("acmNo2") & "")),
                                                                        CInt(Val(.Item(jj)("acvNo2") & "")),
                                                                        0, 0, 0, 0, 0,
                                                                        True, Nothing, parPassMod)
                                        End If

                                        ' Thousands separators are removed before Val, because Val
                                        ' stops at the first comma: Val("1,200") is 1. SumRes is
                                        ' the draw amount minus adjustments, so a draw of 1000
                                        ' with adjustments "200" gives 800.
                                        SumRes = Val(Replace(tmpstr, ",", ""))
                                        SumRes = Val(.Item(jj)("動支金額") & "") - SumRes
                                        ' idx is checked against the current row count because
                                        ' earlier deletes can shrink the table.
                                        If idx >= 0 AndAlso idx <= DataDT1.Rows.Count - 1 Then
                                            ' If the voucher's first row still shows a zero draw,
                                            ' the amount is written back onto that row. Otherwise
                                            ' it goes on the current row, so each amount appears
                                            ' only once.
                                            If Val(Replace(DataDT1.Rows(idx)("動支金額") & "", ",", "")) = 0 Then
                                                ' The write-back puts this row's draw amount on the
                                                ' voucher's earlier row.
                                                DataDT1.Rows(idx)("動支金額") = Format(Val(.Item(jj)("動支金額") & ""), "#,##0;(#,##0);""")
                                            Else
                                                dr4("動支金額") = Format(Val(.Item(jj)("動支金額") & ""), "#,##0;(#,##0);""")
                                            End If
                                        End If
                                    End If
                                    ' The award amount and vendor are shown only when the line has
                                    ' an award number, meaning acmNo2 greater than 0.
                                    If Val(.Item(jj)("acmNo2") & "") > 0 Then dr4("決標金額") = Format(Val(.Item(jj)("決標金額") & ""), "#,##0;(#,##0);""") & Chr(10) & .Item(jj)("廠商")
                                    ' Updating tmpChk2 makes the next row of the same award take
                                    ' the blank branch above.
                                    tmpChk2 = Val(.Item(jj)("acmNo2") & "") & ":" & _
                                              Val(.Item(jj)("acvNo2") & "")
                                End If
                                '簽證金額如果會有鍵入
                                '動支金額就會有分配數
                                If ChkAddFlag = True Then
                                    ' tmpChk3 is the ten-part payment key. Rows that share it add
                                    ' their 實支金額 to SumRes. tmpRowIdx keeps the index of the first
                                    ' such row, which is the row count taken just before that row
                                    ' is added.
                                    If tmpChk3 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                            Val(.Item(jj)("acmNo") & "") & ":" & _
                                            Val(.Item(jj)("acvNo") & "") & ":" & _
                                            Val(.Item(jj)("acmNo1") & "") & ":" & _
                                            Val(.Item(jj)("acvNo1") & "") & ":" & _
                                            Val(.Item(jj)("acmNo2") & "") & ":" & _
                                            Val(.Item(jj)("acvNo2") & "") & ":" & _
                                            Val(.Item(jj)("acpPayYear") & "") & ":" & _
                                            Val(.Item(jj)("acpPayNo") & "") & ":" & _
                                            Val(.Item(jj)("acvSubNo") & "") Then
                                        ' A repeated payment key adds its paid amount to the run
                                        ' total. For runs of 400 and 600, SumRes becomes 1000.
                                        SumRes += Val(.Item(jj)("實支金額") & "")
                                        ' This flag tells the later write-back that the run had
                                        ' more than one row.
                                        NoPassFlag1 = True
                                    Else
                                        tmpChk3 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                            Val(.Item(jj)("acmNo") & "") & ":" & _
                                            Val(.Item(jj)("acvNo") & "") & ":" & _
                                            Val(.Item(jj)("acmNo1") & "") & ":" & _
                                            Val(.Item(jj)("acvNo1") & "") & ":" & _
                                            Val(.Item(jj)("acmNo2") & "") & ":" & _
                                            Val(.Item(jj)("acvNo2") & "") & ":" & _
                                            Val(.Item(jj)("acpPayYear") & "") & ":" & _
                                            Val(.Item(jj)("acpPayNo") & "") & ":" & _
                                            Val(.Item(jj)("acvSubNo") & "")
                                        tmpRowIdx = DataDT1.Rows.Count
                                    End If
                                End If
                                ' On the group's last row, no later row can close the run, so the
                                ' write-back happens here.
                                If jj = .Count - 1 Then
                                    ' At the group's last row, the accumulated SumRes replaces the
                                    ' voucher and draw amounts on the first row of the run. The
                                    ' bound check skips this when that row was never added.
                                    If NoPassFlag1 And (DataDT1.Rows.Count > 0 And tmpRowIdx <= DataDT1.Rows.Count - 1) Then
                                        ' SumRes is a Double stored in a String column, so the
                                        ' written-back amount has no thousands separators.
                                        DataDT1.Rows(tmpRowIdx)("簽證金額") = SumRes
                                        DataDT1.Rows(tmpRowIdx)("動支金額") = SumRes
                                    End If
                                End If
                            Else
                                ' sumFZero is the offset total for this payment key. It is taken
                                ' out of the voucher, draw and advance amounts on this row, and it
                                ' is marked "(*)" in the voucher cell.
                                sumFZero = GetOffSetTotal(CInt(Val(.Item(jj)("acmYear") & "")),
                                                       CInt(Val(.Item(jj)("acmNo") & "")),
                                                       CInt(Val(.Item(jj)("acvNo") & "")),
                                                       CInt(Val(.Item(jj)("acmNo1") & "")),
                                                       CInt(Val(.Item(jj)("acvNo1") & "")),
                                                       CInt(Val(.Item(jj)("acmNo2") & "")),
                                                       CInt(Val(.Item(jj)("acvNo2") & "")),
                                                       CInt(Val(.Item(jj)("acpPayYear") & "")),
                                                       CInt(Val(.Item(jj)("acpPayNo") & "")),
                                                       CInt(Val(.Item(jj)("acvSubNo") & "")),
                                                       CInt(Val(.Item(jj)("acpPayNo1") & "")),
                                                       CInt(Val(.Item(jj)("acvSubNo1") & "")), tmpConn)
                                ' When the previous row's PVMoney equals its V1Money (or its
                                ' VMoney when V1Money is not positive) and its acvMoney_Kind is
                                ' above 11, the balance on the last added row is set to 0.
                                If jj > 0 Then
                                    ' PrevMoney is the earlier row's V1Money when positive,
                                    ' otherwise its VMoney.
                                    Dim PrevMoney As Double = 0
                                    If Val(.Item(jj - 1)("V1Money") & "") > 0 Then
                                        PrevMoney = Val(.Item(jj - 1)("V1Money") & "")
                                    Else
                                        PrevMoney = Val(.Item(jj - 1)("VMoney") & "")
                                    End If
                                    If Val(.Item(jj - 1)("PVMoney") & "") = PrevMoney And .Item(jj - 1)("acvMoney_Kind") > 11 Then
                                        ' The row changed is the last one in DataDT1, which need
                                        ' not be the row built from line jj−1 if that line was
                                        ' dropped.
                                        If DataDT1.Rows.Count > 0 Then DataDT1.Rows(DataDT1.Rows.Count - 1)("動支餘額") = 0
                                    End If
                                End If
                                ' A new voucher closes the previous payment run. Its accumulated
                                ' SumRes is written back first, before tmpChk3 and tmpRowIdx move
                                ' to the current row.
                                If NoPassFlag1 And (DataDT1.Rows.Count > 0 And tmpRowIdx <= DataDT1.Rows.Count - 1) Then
                                    DataDT1.Rows(tmpRowIdx)("簽證金額") = SumRes
                                    DataDT1.Rows(tmpRowIdx)("動支金額") = SumRes
                                End If
                                ' The new voucher starts with no repeated payment key.
                                NoPassFlag1 = False
                                ' The new voucher's first row starts a new payment run keyed on
                                ' its ten parts.
                                tmpChk3 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                            Val(.Item(jj)("acmNo") & "") & ":" & _
                                            Val(.Item(jj)("acvNo") & "") & ":" & _
                                            Val(.Item(jj)("acmNo1") & "") & ":" & _
                                            Val(.Item(jj)("acvNo1") & "") & ":" & _
                                            Val(.Item(jj)("acmNo2") & "") & ":" & _
                                            Val(.Item(jj)("acvNo2") & "") & ":" & _
                                            Val(.Item(jj)("acpPayYear") & "") & ":" & _
                                            Val(.Item(jj)("acpPayNo") & "") & ":" & _
                                            Val(.Item(jj)("acvSubNo") & "")
                                ' This is the index dr4 will take if it is added below.
                                tmpRowIdx = DataDT1.Rows.Count
                                ' idx is reset so the next continuation row records its own block
                                ' start.
                                idx = -1
                                ' The award key is set from this row, so a following row of the
                                ' same award is blanked.
                                tmpChk2 = Val(.Item(jj)("acmNo2") & "") & ":" & _
                                          Val(.Item(jj)("acvNo2") & "")
                                If ChkAddFlag = True Then
                                    ' A changed-plan row shows 實支金額 as both voucher and draw
                                    ' amount, and SumRes starts from it.
                                    dr4("簽證金額") = Trim(Format(Val(.Item(jj)("實支金額") & ""), "#,##0;(#,##0);"""))
                                    dr4("動支金額") = Format(Val(.Item(jj)("實支金額") & ""), "#,##0;(#,##0);""")
                                    SumRes = Val(.Item(jj)("實支金額") & "")
                                Else
                                    ' tmpstr1Dbl stays 0 when the adjustment query is skipped, so
                                    ' the second line of the voucher cell then shows only the
                                    ' offset.
                                    Dim tmpstr1Dbl As Double = 0
                                    If Val(.Item(jj)("acmNo1") & "") = 0 And _
                                           CheckActMain1Data(CInt(.Item(jj)("acmYear")), CInt(.Item(jj)("acmNo"))) > 0 Then
                                        tmpstr = ""
                                    Else
                                        ' tmpstr holds the adjustment down to acvNo2 as formatted
                                        ' text. Its commas are removed before Val below.
                                        tmpstr = Format(ReportFun.GetSumAdjustMoney(EDateStr, Nothing,
                                                                           CInt(.Item(jj)("acmYear")),
                                                                           CInt(.Item(jj)("acmNo")),
                                                                           CInt(.Item(jj)("acvNo")),
                                                                           CInt(Val(.Item(jj)("acmNo1") & "")),
                                                                           CInt(Val(.Item(jj)("acvNo1") & "")),
                                                                           CInt(Val(.Item(jj)("acmNo2") & "")),
                                                                           CInt(Val(.Item(jj)("acvNo2") & "")),
                                                                           0, 0, 0, 0, 0,
                                                                           True, tmpConn, parPassMod), "#,##0;(#,##0);""")
                                        ' This second query passes zeros from acmNo2 onward, which
                                        ' gives the voucher-level adjustment used in the 簽證金額
                                        ' cell.
                                        tmpstr1Dbl = ReportFun.GetSumAdjustMoney(EDateStr, Nothing,
                                                                       CInt(.Item(jj)("acmYear")),
                                                                       CInt(.Item(jj)("acmNo")),
                                                                       CInt(.Item(jj)("acvNo")),
                                                                       CInt(Val(.Item(jj)("acmNo1") & "")),
                                                                       CInt(Val(.Item(jj)("acvNo1") & "")),
                                                                       0, 0, 0, 0, 0, 0, 0,
                                                                       True, tmpConn, parPassMod)
                                    End If
                                    ' The voucher cell has two lines: the net amount, then the
                                    ' amount taken out. With 簽證金額 1000, adjustments 150 and offset
                                    ' 50, the cell shows "800", a line feed, and "(*)200". The
                                    ' adjustment here is read down to acvNo1 only, while the draw
                                    ' below uses the adjustment down to acvNo2.
                                    dr4("簽證金額") = Trim(Format(Val(.Item(jj)("簽證金額") & "") - Val(tmpstr1Dbl) - sumFZero, "#,##0;(#,##0);""")) & Chr(10) & _
                                                  IIf(sumFZero > 0, "(*)", "") & _
                                                  Format(Val(Replace(CStr(tmpstr1Dbl), ",", "")) + sumFZero, "#,##0;(#,##0)")

                                    ' Removing commas first matters here, because tmpstr was
                                    ' formatted with thousands separators.
                                    SumRes = Val(Replace(tmpstr, ",", ""))
                                    Dim tmpDbl1 As Double = Val(.Item(jj)("動支金額") & "")
                                    ' The draw net of adjustments and offset. For example 1000 −
                                    ' 120 − 50 gives 830.
                                    SumRes = tmpDbl1 - SumRes - sumFZero
                                    dr4("動支金額") = Format(SumRes, "#,##0;(#,##0);""")
                                End If
                                ' A voucher's first row shows the award amount and vendor when it
                                ' has an award.
                                If Val(.Item(jj)("acmNo2") & "") > 0 Then dr4("決標金額") = Format(Val(.Item(jj)("決標金額") & ""), "#,##0;(#,##0);""") & Chr(10) & .Item(jj)("廠商")
                                tmpstr = Format(Val(.Item(jj)("標餘款") & ""), "#,##0;(#,##0);""")
                                ' The first row of a voucher appends 標餘款 under the award date.
                                ' Continuation rows keep only the date.
                                dr4("決標日期") = dr4("決標日期") & Chr(10) & tmpstr
                                ' tmpChk1 changes only on a voucher's first row, so continuation
                                ' rows are compared with that row's key.
                                tmpChk1 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                                Val(.Item(jj)("acmNo") & "") & ":" & _
                                                Val(.Item(jj)("acvNo") & "") & ":" & _
                                                Val(.Item(jj)("acmNo1") & "") & ":" & _
                                                Val(.Item(jj)("acvNo1") & "")
                            End If
                            ' 轉正數 is shown negated on the second line of the advance cell, so 300
                            ' appears as (300).
                            tmpstr = Format(Val(.Item(jj)("轉正數") & "") * -1, "#,##0;(#,##0);""")
                            '結轉進來時,分成暫付,實支 要減掉轉正數
                            If ChkAddFlag And .Item(jj)("acvMoney_Kind") > 11 Then  '情況1
                                dr4("暫付金額") = Format(Val(.Item(jj)("暫付金額") & ""), "#,##0;(#,##0);""")
                                dr4("暫付金額") &= Chr(10) & tmpstr
                            Else
                                If ChkAddFlag Then  '情況2
                                    ' The advance minus the offset is turned back into text and
                                    ' then formatted. For 500 and offset 50, the cell shows "450".
                                    Dim tmpMoney As String = CStr(Val(.Item(jj)("暫付金額") & ""))
                                    tmpMoney = CDbl(tmpMoney) - sumFZero
                                    dr4("暫付金額") = Format(Val(tmpMoney & ""), "#,##0;(#,##0);""")
                                    dr4("暫付金額") &= Chr(10) & tmpstr
                                Else    '情況3
                                    ' Case 3 has the same arithmetic as case 2. sumFZero is
                                    ' non-zero only on a voucher's first row.
                                    Dim tmpMoney As String = CStr(Val(.Item(jj)("暫付金額") & ""))
                                    tmpMoney = CDbl(tmpMoney) - sumFZero
                                    dr4("暫付金額") = Format(Val(tmpMoney & ""), "#,##0;(#,##0);""")
                                    dr4("暫付金額") &= Chr(10) & tmpstr
                                End If
                            End If

                            ' OldtmpNo1 is the seven-part award key. Rows of the same award add
                            ' their kind 11 and above acvMoney into Sum0, and the earlier row's
                            ' balance is cleared. Only the latest row of an award shows 動支餘額.
                            If OldtmpNo1 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                          Val(.Item(jj)("acmNo") & "") & ":" & _
                                          Val(.Item(jj)("acvNo") & "") & ":" & _
                                          Val(.Item(jj)("acmNo1") & "") & ":" & _
                                          Val(.Item(jj)("acvNo1") & "") & ":" & _
                                          Val(.Item(jj)("acmNo2") & "") & ":" & _
                                          Val(.Item(jj)("acvNo2") & "") Then
                                '計算動支餘額
                                If .Item(jj)("acvMoney_Kind") >= 11 Then Sum0 += Val(.Item(jj)("acvMoney") & "")
                                ' The previous row of the award loses its balance, so only the
                                ' newest row of the award shows one.
                                If Not OldDataDG1 Is Nothing Then
                                    OldDataDG1("動支餘額") = ""
                                End If
                                ' OldDataDG1 refers to dr4 even if dr4 is later not added.
                                OldDataDG1 = dr4

                            Else
                                '計算動支餘額
                                OldDataDG1 = dr4
                                If .Item(jj)("acvMoney_Kind") >= 11 Then
                                    ' The award's running total starts from this row when its kind
                                    ' is 11 or more, and from 0 otherwise.
                                    Sum0 = Val(.Item(jj)("acvMoney") & "")
                                Else
                                    Sum0 = 0
                                End If

                                ' The award key is saved so the following row can be compared with
                                ' it.
                                OldtmpNo1 = Val(.Item(jj)("acmYear") & "") & ":" & _
                                          Val(.Item(jj)("acmNo") & "") & ":" & _
                                          Val(.Item(jj)("acvNo") & "") & ":" & _
                                          Val(.Item(jj)("acmNo1") & "") & ":" & _
                                          Val(.Item(jj)("acvNo1") & "") & ":" & _
                                          Val(.Item(jj)("acmNo2") & "") & ":" & _
                                          Val(.Item(jj)("acvNo2") & "")

                            End If

                            ' The balance is SumRes − Sum0, and case 2 also subtracts the offset
                            ' again. With SumRes 800 and Sum0 500 it shows 300.
                            If ChkAddFlag And .Item(jj)("acvMoney_Kind") > 11 Then  '情況1 動支餘額
                                dr4("動支餘額") = Format(Val(SumRes) - Sum0, "#,##0;(#,##0);""")
                            Else
                                If ChkAddFlag Then  '情況2  動支餘額
                                    ' Case 2 queries the offset again for this row's payment key.
                                    ' It subtracts it even on continuation rows, where sumFZero is
                                    ' 0.
                                    dr4("動支餘額") = Format(Val(SumRes) - Sum0 - _
                                    GetOffSetTotal(CInt(Val(.Item(jj)("acmYear") & "")),
                                                       CInt(Val(.Item(jj)("acmNo") & "")),
                                                       CInt(Val(.Item(jj)("acvNo") & "")),
                                                       CInt(Val(.Item(jj)("acmNo1") & "")),
                                                       CInt(Val(.Item(jj)("acvNo1") & "")),
                                                       CInt(Val(.Item(jj)("acmNo2") & "")),
                                                       CInt(Val(.Item(jj)("acvNo2") & "")),
                                                       CInt(Val(.Item(jj)("acpPayYear") & "")),
                                                       CInt(Val(.Item(jj)("acpPayNo") & "")),
                                                       CInt(Val(.Item(jj)("acvSubNo") & "")),
                                                       CInt(Val(.Item(jj)("acpPayNo1") & "")),
                                                       CInt(Val(.Item(jj)("acvSubNo1") & "")), tmpConn), "#,##0;(#,##0);""")
                                Else    '不含結轉 動支餘額
                                    ' Rows not flagged by CheckPlanChanged show SumRes minus Sum0.
                                    dr4("動支餘額") = Format(Val(SumRes) - Sum0, "#,##0;(#,##0);""")
                                End If
                            End If

                            ' The default path always keeps rows without a carry-over marker.
                            ' Carried rows are kept when their balance is not zero. Fully used
                            ' carried rows go through the date rules below.
                            If ChkV2ResFlag = False Then
                                ' A row without the carry mark is always added.
                                If .Item(jj)("結轉") & "" = "" Then
                                    DataDT1.Rows.Add(dr4)
                                Else
                                    ' A carried row whose balance is zero is kept only when the
                                    ' date rules below allow it.
                                    If Val(SumRes) - Sum0 = 0 Then
                                        Dim tmpDateStr As String = ""
                                        ' idx > -1 means this row continues a voucher whose rows
                                        ' are already in DataDT1 from idx onward.
                                        If idx > -1 Then
                                            If .Item(jj)("實支日期") & "" <> "" Then
                                                ' Formatting with "yyyy/MM/dd" turns the cell's date
                                                ' into text that CDate can parse below.
                                                tmpDateStr = Format(.Item(jj)("實支日期"), "yyyy/MM/dd")
                                            ElseIf .Item(jj)("暫付日期") & "" <> "" Then
                                                tmpDateStr = Format(.Item(jj)("暫付日期"), "yyyy/MM/dd")
                                            Else
                                                tmpDateStr = ""
                                            End If

                                            ' A continuation row with no payment or advance date
                                            ' removes the whole block from the end back to idx.
                                            ' Rows added in this call are in the Added state, so
                                            ' Delete removes them at once. That is why the loop
                                            ' walks downward.
                                            If tmpDateStr = "" Then
                                                Dim ii As Integer
                                                ' Walking downward keeps the indexes of rows not yet
                                                ' visited valid while rows are removed.
                                                For ii = DataDT1.Rows.Count - 1 To idx Step -1
                                                    DataDT1.Rows(ii).Delete()
                                                Next
                                            Else
                                                ' SDateMD is the period start converted by StrToDate
                                                ' and then parsed by CDate.
                                                Dim SDateMD As String = ToolsFun.WebDateFun.StrToDate(svYearMonthB, 1)
                                                '20080619 沒實付不秀無動支餘額的資料
                                                If CDate(SDateMD) > CDate(tmpDateStr) Then  '沒實付前面沒有實付日的要刪掉
                                                    Dim tmpjj As Integer
                                                    Dim tmpDate1 As String
                                                    ' Only rows whose payment date falls before the
                                                    ' period start are removed. The date is the first
                                                    ' line of the 實支日期 cell, before the line feed.
                                                    For tmpjj = DataDT1.Rows.Count - 1 To idx Step -1
                                                        tmpDate1 = DataDT1.Rows(tmpjj)("實支日期").ToString.Split(Chr(10))(0)
                                                        If tmpDate1 <> "" Then
                                                            ' The shown date is converted back with StrToDate
                                                            ' before CDate compares it with the period start.
                                                            tmpDate1 = ToolsFun.WebDateFun.StrToDate(tmpDate1, 0)
                                                            If CDate(SDateMD) > CDate(tmpDate1) Then
                                                                DataDT1.Rows(tmpjj).Delete()
                                                            End If
                                                        End If
                                                    Next
                                                Else
                                                    ' A payment on or after the period start keeps the
                                                    ' row.
                                                    DataDT1.Rows.Add(dr4)
                                                End If
                                            End If
                                        Else    '不在SDate的地方不秀資料

                                            ' The first row of a fully used carried voucher is
                                            ' handled specially only when the start date text
                                            ' ends in 1/1 in any zero-padded form. For any other
                                            ' start the row is kept.
                                            If svYearMonthB.EndsWith("/01/01") OrElse svYearMonthB.EndsWith("/1/1") OrElse _
                                                svYearMonthB.EndsWith("/1/01") OrElse svYearMonthB.EndsWith("/01/1") Then
                                                ' A positive balance in the source row keeps it,
                                                ' which covers allocations from the earlier year.
                                                If Val(.Item(jj)("動支餘額") & "") > 0 Then   '前一年度之分配數要秀
                                                    DataDT1.Rows.Add(dr4)
                                                Else    '比sdate小就剔掉
                                                    ' The payment date is preferred over the advance
                                                    ' date, as above.
                                                    If .Item(jj)("實支日期") & "" <> "" Then
                                                        tmpDateStr = Format(.Item(jj)("實支日期"), "yyyy/MM/dd")
                                                    ElseIf .Item(jj)("暫付日期") & "" <> "" Then
                                                        tmpDateStr = Format(.Item(jj)("暫付日期"), "yyyy/MM/dd")
                                                    Else
                                                        tmpDateStr = ""
                                                    End If

                                                    ' With no payment or advance date the row is kept.
                                                    ' Otherwise it is kept only when that date is on or
                                                    ' after the end date as converted by StrToDate.
                                                    If tmpDateStr = "" Then
                                                        '沒實付沒有暫付就秀資料
                                                        DataDT1.Rows.Add(dr4)
                                                    Else
                                                        '比Esdate小就不秀
                                                        If CDate(tmpDateStr) >= CDate(ToolsFun.WebDateFun.StrToDate(svYearMonthE, 31)) Then
                                                            DataDT1.Rows.Add(dr4)
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' For a start that is not 1 January, a fully used
                                                ' carried first row is kept.
                                                DataDT1.Rows.Add(dr4)
                                            End If
                                        End If
                                    Else
                                        ' A carried row with a non-zero balance is kept.
                                        DataDT1.Rows.Add(dr4)
                                    End If

                                End If
                            Else
                                'ChkV2ResFlag=True
                                '顯示全部結轉後餘額為0的件數
                                If Val(.Item(jj)("標餘款") & "") > 0 Then
                                    ' With ChkV2ResFlag only rows with a positive 標餘款 are listed.
                                    DataDT1.Rows.Add(dr4)
                                End If
                            End If
                            ' After the last detail row of a group, two total rows are added. The
                            ' period total (DataNo jj+1) comes from ##TB01 with the start date and
                            ' both months. The year-to-date total (DataNo jj+2) comes from ##TA01
                            ' with no start month.
                            If jj = DT2.DefaultView.Count - 1 Then
                                Dim tDT2 As DataTable
                                Dim Date1 As String = svYearMonthB
                                If Date1 IsNot Nothing Then
                                    If Date1.Length > 0 Then
                                        ' Split with CChar("/") splits on the character form of
                                        ' the separator.
                                        Dim tvals() As String = Date1.Split(CChar("/"))
                                        If tvals.Length = 3 Then
                                            ' The Minguo start date becomes Gregorian. If it is 1
                                            ' January, Date1 becomes Nothing so the period total
                                            ' covers the year from its start. For example
                                            ' "113/1/1" gives "2024/1/1" and then Nothing, while
                                            ' "113/3/1" stays "2024/3/1". The year part must be
                                            ' numeric or Integer.Parse throws.
                                            Date1 = String.Format("{0}/{1}/{2}", (Integer.Parse(tvals(0)) + 1911).ToString, tvals(1), tvals(2))
                                            If IsDate(Date1) Then
                                                Dim d1 As DateTime = DateTime.Parse(Date1)
                                                If d1.Month = 1 And d1.Day = 1 Then
                                                    Date1 = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                'Task2427 Founds\dataOutLayBgt
                                tDT2 = ReportFun.GetPayGroupDT(Nothing, svYearMonthE, Date1, ToolsFun.StrFun.atoi(acmYear), Nothing, ToolsFun.StrFun.atoi(strOutlayYear),
                                                        IIf(acvBgtSourceCode & "" <> "", acvBgtSourceCode, acvBgtSourceCodeStr),
                                                        IIf(acvAccKind & "" <> "", acvAccKind, acvAccKindStr),
                                                        IIf(acmBgtUnitNo & "" <> "", acmBgtUnitNo, acmBgtUnitNoStr),
                                                        IIf(acmWorkUnitNo & "" <> "", acmWorkUnitNo, acmWorkUnitNoStr),
                                                        IIf(acvBizCode & "" <> "", acvBizCode, acvBizCodeStr),
                                                        IIf(plnPlanCode & "" <> "", plnPlanCode, acvPlanCodeStr),
                                                        IIf(oulOutlayCode & "" <> "", oulOutlayCode, acvOutlayCodeStr),
                                                        acmWorkUserNo, acmMemo, acmPayName,
                                                        acmWordNum, acmProdCaseNum,
                                                        ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing,
                                                        CInt(svYearMonthE.Split("/")(1)), CInt(svYearMonthB.Split("/")(1)), Filter,
                                                        True, True, True, True, True, 1, Nothing, 3, 0, True,
                                                        parAccNoFlag, "-1", tDTtmpnameB, tmpConn, Nothing, False, parPassMod, parBgtWhereTxt, "1")

                                ' A new row replaces dr4. The detail row already added keeps its
                                ' values, and one that was not added is simply discarded.
                                dr4 = DataDT1.NewRow()
                                dr4("DataGroupNo") = Format(GroupNum, "00#")
                                ' The period total takes DataNo one past the last view position.
                                dr4("DataNo") = jj + 1
                                dr4("DataDate") = "中華民國" & svYearMonthB.Split("/")(0) & "年" & _
                                                               svYearMonthB.Split("/")(1) & "月" & _
                                                               svYearMonthB.Split("/")(2) & "日  至 " & _
                                                  svYearMonthE.Split("/")(0) & "年" & _
                                                               svYearMonthE.Split("/")(1) & "月" & _
                                                               svYearMonthE.Split("/")(2) & "日"
                                ' These budget figures and names repeat the detail-row formulas.
                                ' The same formulas appear for the second total row and for both
                                ' rows of an empty group, so a change must be made in all five
                                ' places.
                                dr4("增減調整數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + _
                                                    Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                                dr4("全年預算數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(0))
                                dr4("凍結數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(0))
                                dr4("節約數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(1))
                                dr4("刪減數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(2))
                                dr4("全年簽證數") = tbOrder.Rows(rr)("會簽數")
                                dr4("全年可用數") = Val(dr4("全年預算數") & "") + Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                                dr4("保留標餘款") = tbOrder.Rows(rr)("標餘款")
                                dr4("剩餘可用數") = Val(dr4("全年可用數") & "") - _
                                                    Val(dr4("全年簽證數") & "") - _
                                                    Val(dr4("保留標餘款") & "") - _
                                                    Val(dr4("凍結數") & "") - _
                                                    Val(dr4("節約數") & "") - _
                                                    Val(dr4("刪減數") & "") '這裡要扣除 保留標餘款
                                dr4("預算來源") = strBgtSourceName
                                dr4("承辦業務") = strBizName
                                dr4("支出性質") = strAccKindName
                                dr4("計畫名稱") = strPlanName
                                dr4("計畫名稱1") = strPlanName1
                                dr4("計畫名稱2") = strPlanName2
                                dr4("計畫名稱3") = strPlanName3
                                dr4("用途別科目") = strOutlayName
                                dr4("預算單位") = strBgtUnitName
                                dr4("執行單位") = strWorkUnitName
                                ' The label says "本月(M月)合計" only when the range is exactly one
                                ' whole calendar month. For example 113/2/1 to 113/2/29 qualifies,
                                ' since 2024 has 29 days in February. Any other range is labelled
                                ' "本期間合計".
                                If Val(svYearMonthB.Split("/")(0)) = Val(svYearMonthE.Split("/")(0)) And _
                                   Val(svYearMonthB.Split("/")(1)) = Val(svYearMonthE.Split("/")(1)) And _
                                   Val(svYearMonthB.Split("/")(2)) = 1 And _
                                   Val(svYearMonthE.Split("/")(2)) = DateTime.DaysInMonth(CDbl(svYearMonthE.Split("/")(0)) + 1911, svYearMonthE.Split("/")(1)) Then
                                    dr4("摘要") = "        本月(" & " " & svYearMonthB.Split("/")(1) & "月" & " " & ")" & "合計"
                                Else
                                    dr4("摘要") = "        本期間合計"
                                End If
                                ' The total rows reuse detail columns for totals. 動支編號 holds the
                                ' allocated amount, 決標日期 holds 標餘款, 暫付日期 holds allocated minus 標餘款
                                ' minus 會簽數, and 實支日期 holds the refunds. Rows(0) must exist.
                                dr4("動支編號") = Format(Val(tDT2.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")

                                ' 簽證金額 on the total row is 會簽數 plus 標餘款. For 3000 and 200 it shows
                                ' 3,200.
                                dr4("簽證金額") = Format(Val(tDT2.Rows(0)("會簽數") & "") + _
                                                         Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                                dr4("決標日期") = Format(Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                                ' 決標數 fills the award column on the total row.
                                dr4("決標金額") = Format(Val(tDT2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                                ' 會簽數 alone fills the draw column.
                                dr4("動支金額") = Format(Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")

                                ' For allocated 5000, 標餘款 200 and 會簽數 3000, this shows 1,800.
                                dr4("暫付日期") = Format(Val(tDT2.Rows(0)("累計分配數") & "") - _
                                                         Val(tDT2.Rows(0)("標餘款") & "") - _
                                                         Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                                ' 暫付數 and 繳回款 are shown directly from the total query.
                                dr4("暫付金額") = Format(Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                dr4("實支日期") = Format(Val(tDT2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")

                                ' Carried payments in the period are added. For 實支數 1200 and
                                ' PaySumMoney 500 it shows 1,700.
                                dr4("實支金額") = Format(Val(tDT2.Rows(0)("實支數") & "") + PaySumMoney, "#,##0;(#,##0);""")
                                ' 支付金額 adds 暫付數 on top of the paid amount used just above.
                                dr4("支付金額") = Format(Val(tDT2.Rows(0)("實支數") & "") + _
                                                         PaySumMoney + _
                                                         Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                ' For 會簽數 3000, paid 1200 and advanced 300, the balance is 1,500.
                                dr4("動支餘額") = Format(Val(tDT2.Rows(0)("會簽數") & "") - _
                                                  Val(tDT2.Rows(0)("實支數") & "") - _
                                                  Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                ' The period total row is added before the year-to-date query
                                ' runs.
                                DataDT1.Rows.Add(dr4)
                                '截至本月累計數
                                tDT2 = ReportFun.GetPayGroupDT(Nothing, svYearMonthE, Nothing, ToolsFun.StrFun.atoi(acmYear), Nothing, ToolsFun.StrFun.atoi(strOutlayYear),
                                                     IIf(acvBgtSourceCode & "" <> "", acvBgtSourceCode, acvBgtSourceCodeStr),
                                                     IIf(acvAccKind & "" <> "", acvAccKind, acvAccKindStr),
                                                     IIf(acmBgtUnitNo & "" <> "", acmBgtUnitNo, acmBgtUnitNoStr),
                                                     IIf(acmWorkUnitNo & "" <> "", acmWorkUnitNo, acmWorkUnitNoStr),
                                                     IIf(acvBizCode & "" <> "", acvBizCode, acvBizCodeStr),
                                                     IIf(plnPlanCode & "" <> "", plnPlanCode, acvPlanCodeStr),
                                                     IIf(oulOutlayCode & "" <> "", oulOutlayCode, acvOutlayCodeStr),
                                                     acmWorkUserNo, acmMemo, acmPayName,
                                                     acmWordNum, acmProdCaseNum,
                                                     ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing,
                                                     CInt(svYearMonthE.Split("/")(1)), -1, Filter,
                                                     True, True, True, True, True, 1, Nothing, 3, 0, True,
                                                     parAccNoFlag, "-1", tDTtmpnameA, tmpConn, Nothing, False, parPassMod, parBgtWhereTxt, "1")

                                'Group by 為 動支編號;暫付金額(實付數UNion暫付數);決標金額(決標數);動支金額(會簽數);剩餘可用數(會簽數-標金額) 截至本期間止累計數
                                dr4 = DataDT1.NewRow()
                                ' This is the year-to-date row from ##TA01 with no start month.
                                dr4("DataGroupNo") = Format(GroupNum, "00#")
                                ' The year-to-date row follows the period row with DataNo jj+2.
                                dr4("DataNo") = jj + 2
                                ' The header still shows the period bounds, although the figures
                                ' run from the start of the year.
                                dr4("DataDate") = "中華民國" & svYearMonthB.Split("/")(0) & "年" & _
                                                               svYearMonthB.Split("/")(1) & "月" & _
                                                               svYearMonthB.Split("/")(2) & "日  至 " & _
                                                  svYearMonthE.Split("/")(0) & "年" & _
                                                               svYearMonthE.Split("/")(1) & "月" & _
                                                               svYearMonthE.Split("/")(2) & "日"
                                dr4("增減調整數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + _
                                                    Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                                dr4("全年預算數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(0))
                                dr4("凍結數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(0))
                                dr4("節約數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(1))
                                dr4("刪減數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(2))
                                dr4("全年簽證數") = tbOrder.Rows(rr)("會簽數")
                                dr4("全年可用數") = Val(dr4("全年預算數") & "") + Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                                dr4("保留標餘款") = tbOrder.Rows(rr)("標餘款")
                                dr4("剩餘可用數") = Val(dr4("全年可用數") & "") - _
                                                    Val(dr4("全年簽證數") & "") - _
                                                    Val(dr4("保留標餘款") & "") - _
                                                    Val(dr4("凍結數") & "") - _
                                                    Val(dr4("節約數") & "") - _
                                                    Val(dr4("刪減數") & "") '這裡要扣除 保留標餘款
                                dr4("預算來源") = strBgtSourceName
                                dr4("承辦業務") = strBizName
                                dr4("支出性質") = strAccKindName
                                dr4("計畫名稱") = strPlanName
                                dr4("計畫名稱1") = strPlanName1
                                dr4("計畫名稱2") = strPlanName2
                                dr4("計畫名稱3") = strPlanName3
                                dr4("用途別科目") = strOutlayName
                                dr4("預算單位") = strBgtUnitName
                                dr4("執行單位") = strWorkUnitName
                                If Val(svYearMonthB.Split("/")(0)) = Val(svYearMonthE.Split("/")(0)) And _
                                   Val(svYearMonthB.Split("/")(1)) = Val(svYearMonthE.Split("/")(1)) And _
                                   Val(svYearMonthB.Split("/")(2)) = 1 And _
                                   Val(svYearMonthE.Split("/")(2)) = DateTime.DaysInMonth(CDbl(svYearMonthE.Split("/")(0)) + 1911, svYearMonthE.Split("/")(1)) Then
                                    ' This label pairs with "本月(M月)合計" on the row above when the
                                    ' range is one whole month.
                                    dr4("摘要") = "        截至本月止累計數 "
                                Else
                                    dr4("摘要") = "        截至本期間止累計數 "
                                End If
                                ' Allocated amount, 會簽數, 標餘款 and 決標數 are placed in the same cells
                                ' as on the period row.
                                dr4("動支編號") = Format(Val(tDT2.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                                dr4("簽證金額") = Format(Val(tDT2.Rows(0)("會簽數") & "") + _
                                                         Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                                dr4("決標日期") = Format(Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                                dr4("決標金額") = Format(Val(tDT2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                                dr4("動支金額") = Format(Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                                dr4("暫付日期") = Format(Val(tDT2.Rows(0)("累計分配數") & "") - _
                                                         Val(tDT2.Rows(0)("標餘款") & "") - _
                                                         Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                                dr4("暫付金額") = Format(Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                dr4("實支日期") = Format(Val(tDT2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                                ' In this row 實支金額 is 實支數 alone, while 支付金額 below still adds
                                ' PaySumMoney.
                                dr4("實支金額") = Format(Val(tDT2.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                                ' 支付金額 adds PaySumMoney here too, so the period's carried payments
                                ' appear in the year-to-date payment figure.
                                dr4("支付金額") = Format(Val(tDT2.Rows(0)("實支數") & "") + PaySumMoney + _
                                                         Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                ' The year-to-date balance is 會簽數 minus paid minus advanced, as on
                                ' the period row.
                                dr4("動支餘額") = Format(Val(tDT2.Rows(0)("會簽數") & "") - Val(tDT2.Rows(0)("實支數") & "") - Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                ' After this row the group is finished, and the next group gets a
                                ' new GroupNum.
                                DataDT1.Rows.Add(dr4)
                            End If
                        Next
                    Else '空的 20070119
                        ' A group with no detail rows still gets both total rows, with DataNo 1
                        ' and 2, so every group from tbOrder appears in the report. The row
                        ' created here is replaced before use.
                        dr4 = DataDT1.NewRow()
                        ' The empty group still takes the next group number.
                        GroupNum += 1

                        Dim tDT2 As DataTable
                        Dim Date1 As String = svYearMonthB
                        If Date1 IsNot Nothing Then
                            If Date1.Length > 0 Then
                                Dim tvals() As String = Date1.Split(CChar("/"))
                                If tvals.Length = 3 Then
                                    ' The start date becomes Gregorian and is dropped on 1
                                    ' January, as in the detail path.
                                    Date1 = String.Format("{0}/{1}/{2}", (Integer.Parse(tvals(0)) + 1911).ToString, tvals(1), tvals(2))
                                    If IsDate(Date1) Then
                                        Dim d1 As DateTime = DateTime.Parse(Date1)
                                        If d1.Month = 1 And d1.Day = 1 Then
                                            Date1 = Nothing
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'Task2427 Founds\dataOutLayBgt
                        tDT2 = ReportFun.GetPayGroupDT(Nothing, svYearMonthE, Date1, ToolsFun.StrFun.atoi(acmYear), Nothing, ToolsFun.StrFun.atoi(strOutlayYear),
                                                IIf(acvBgtSourceCode & "" <> "", acvBgtSourceCode, acvBgtSourceCodeStr),
                                                IIf(acvAccKind & "" <> "", acvAccKind, acvAccKindStr),
                                                IIf(acmBgtUnitNo & "" <> "", acmBgtUnitNo, acmBgtUnitNoStr),
                                                IIf(acmWorkUnitNo & "" <> "", acmWorkUnitNo, acmWorkUnitNoStr),
                                                IIf(acvBizCode & "" <> "", acvBizCode, acvBizCodeStr),
                                                IIf(plnPlanCode & "" <> "", plnPlanCode, acvPlanCodeStr),
                                                IIf(oulOutlayCode & "" <> "", oulOutlayCode, acvOutlayCodeStr),
                                                acmWorkUserNo, acmMemo, acmPayName,
                                                acmWordNum, acmProdCaseNum,
                                                ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing,
                                                CInt(svYearMonthE.Split("/")(1)), CInt(svYearMonthB.Split("/")(1)), Filter,
                                                True, True, True, True, True, 1, Nothing, 3, 0, True,
                                                parAccNoFlag, "-1", tDTtmpnameB, tmpConn, Nothing, False, parPassMod, parBgtWhereTxt, "1")

                        dr4 = DataDT1.NewRow()
                        dr4("DataGroupNo") = Format(GroupNum, "00#")
                        ' With no detail rows, the total rows are numbered 1 and 2.
                        dr4("DataNo") = 1
                        dr4("DataDate") = "中華民國" & svYearMonthB.Split("/")(0) & "年" & _
                                                       svYearMonthB.Split("/")(1) & "月" & _
                                                       svYearMonthB.Split("/")(2) & "日  至 " & _
                                          svYearMonthE.Split("/")(0) & "年" & _
                                                       svYearMonthE.Split("/")(1) & "月" & _
                                                       svYearMonthE.Split("/")(2) & "日"
                        ' This branch sets ReportTitle on both of its total rows.
                        dr4("ReportTitle") = parReportTitle
                        dr4("增減調整數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + _
                                            Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                        dr4("全年預算數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(0))
                        dr4("凍結數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(0))
                        dr4("節約數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(1))
                        dr4("刪減數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(2))
                        dr4("全年簽證數") = tbOrder.Rows(rr)("會簽數")
                        dr4("全年可用數") = Val(dr4("全年預算數") & "") + Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                        dr4("保留標餘款") = tbOrder.Rows(rr)("標餘款")
                        dr4("剩餘可用數") = Val(dr4("全年可用數") & "") - _
                                                      Val(dr4("全年簽證數") & "") - _
                                                      Val(dr4("保留標餘款") & "") - _
                                                      Val(dr4("凍結數") & "") - _
                                                      Val(dr4("節約數") & "") - _
                                                      Val(dr4("刪減數") & "") '這裡要扣除 保留標餘款
                        dr4("預算來源") = strBgtSourceName
                        dr4("承辦業務") = strBizName
                        dr4("支出性質") = strAccKindName
                        dr4("計畫名稱") = strPlanName
                        dr4("計畫名稱1") = strPlanName1
                        dr4("計畫名稱2") = strPlanName2
                        dr4("計畫名稱3") = strPlanName3
                        dr4("用途別科目") = strOutlayName
                        dr4("預算單位") = strBgtUnitName
                        dr4("執行單位") = strWorkUnitName
                        If Val(svYearMonthB.Split("/")(0)) = Val(svYearMonthE.Split("/")(0)) And _
                           Val(svYearMonthB.Split("/")(1)) = Val(svYearMonthE.Split("/")(1)) And _
                           Val(svYearMonthB.Split("/")(2)) = 1 And _
                           Val(svYearMonthE.Split("/")(2)) = DateTime.DaysInMonth(CDbl(svYearMonthE.Split("/")(0)) + 1911, svYearMonthE.Split("/")(1)) Then
                            dr4("摘要") = "        本月(" & " " & svYearMonthB.Split("/")(1) & "月" & " " & ")" & "合計"
                        Else
                            dr4("摘要") = "        本期間合計"
                        End If
                        ' The allocated amount is formatted from the raw cell here, without Val.
                        dr4("動支編號") = Format(tDT2.Rows(0)("累計分配數"), "#,##0;(#,##0);""")
                        dr4("簽證金額") = Format(Val(tDT2.Rows(0)("會簽數") & "") + _
                                                 Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                        dr4("決標日期") = Format(Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                        dr4("決標金額") = Format(Val(tDT2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                        dr4("動支金額") = Format(Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                        dr4("暫付日期") = Format(Val(tDT2.Rows(0)("累計分配數") & "") - _
                                                 Val(tDT2.Rows(0)("標餘款") & "") - _
                                                 Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                        dr4("暫付金額") = Format(Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        dr4("實支日期") = Format(Val(tDT2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")

                        ' PaySumMoney is 0 for an empty group, since it was reset and no detail
                        ' row added to it, so it adds nothing in 支付金額 below.
                        dr4("實支金額") = Format(Val(tDT2.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                        dr4("動支餘額") = Format(Val(tDT2.Rows(0)("會簽數") & "") - _
                                                 Val(tDT2.Rows(0)("實支數") & "") - _
                                                 Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                        dr4("支付金額") = Format(Val(tDT2.Rows(0)("實支數") & "") + _
                                                 PaySumMoney + _
                                                 Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        ' The empty group's period row is added before its year-to-date query.
                        DataDT1.Rows.Add(dr4)

                        ' The year-to-date query for the empty group passes Nothing as the start
                        ' date, -1 as the start month, and ##TA01.
                        tDT2 = ReportFun.GetPayGroupDT(Nothing, svYearMonthE, Nothing, ToolsFun.StrFun.atoi(acmYear), Nothing, ToolsFun.StrFun.atoi(strOutlayYear),
                                             IIf(acvBgtSourceCode & "" <> "", acvBgtSourceCode, acvBgtSourceCodeStr),
                                             IIf(acvAccKind & "" <> "", acvAccKind, acvAccKindStr),
                                             IIf(acmBgtUnitNo & "" <> "", acmBgtUnitNo, acmBgtUnitNoStr),
                                             IIf(acmWorkUnitNo & "" <> "", acmWorkUnitNo, acmWorkUnitNoStr),
                                             IIf(acvBizCode & "" <> "", acvBizCode, acvBizCodeStr),
                                             IIf(plnPlanCode & "" <> "", plnPlanCode, acvPlanCodeStr),
                                             IIf(oulOutlayCode & "" <> "", oulOutlayCode, acvOutlayCodeStr),
                                             acmWorkUserNo, acmMemo, acmPayName,
                                             acmWordNum, acmProdCaseNum,
                                             ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing,
                                             CInt(svYearMonthE.Split("/")(1)), -1, Filter,
                                             True, True, True, True, True, 1, Nothing, 3, 0, True,
                                             parAccNoFlag, "-1", tDTtmpnameA, tmpConn, Nothing, False, parPassMod, parBgtWhereTxt, "1")

                        dr4 = DataDT1.NewRow()
                        dr4("DataGroupNo") = Format(GroupNum, "00#")
                        ' DataNo 2 marks the year-to-date row of an empty group.
                        dr4("DataNo") = 2
                        dr4("DataDate") = "中華民國" & svYearMonthB.Split("/")(0) & "年" & _
                                                             svYearMonthB.Split("/")(1) & "月" & _
                                                             svYearMonthB.Split("/")(2) & "日  至 " & _
                                                svYearMonthE.Split("/")(0) & "年" & _
                                                             svYearMonthE.Split("/")(1) & "月" & _
                                                             svYearMonthE.Split("/")(2) & "日"
                        ' The year-to-date row of an empty group also carries the title.
                        dr4("ReportTitle") = parReportTitle

                        dr4("增減調整數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + _
                                            Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                        dr4("全年預算數") = Val(tbOrder.Rows(rr)("預算金額").Split(";")(0))
                        dr4("凍結數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(0))
                        dr4("節約數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(1))
                        dr4("刪減數") = Val(tbOrder.Rows(rr)("凍結節約刪減數").Split(";")(2))
                        dr4("全年簽證數") = tbOrder.Rows(rr)("會簽數")
                        dr4("全年可用數") = Val(dr4("全年預算數") & "") + Val(tbOrder.Rows(rr)("預算金額").Split(";")(1)) + Val(tbOrder.Rows(rr)("預算金額").Split(";")(2))
                        dr4("保留標餘款") = tbOrder.Rows(rr)("標餘款")
                        dr4("剩餘可用數") = Val(dr4("全年可用數") & "") - _
                                                    Val(dr4("全年簽證數") & "") - _
                                                    Val(dr4("保留標餘款") & "") - _
                                                    Val(dr4("凍結數") & "") - _
                                                    Val(dr4("節約數") & "") - _
                                                    Val(dr4("刪減數") & "") '這裡要扣除 保留標餘款
                        dr4("預算來源") = strBgtSourceName
                        dr4("承辦業務") = strBizName
                        dr4("支出性質") = strAccKindName
                        dr4("計畫名稱") = strPlanName
                        dr4("計畫名稱1") = strPlanName1
                        dr4("計畫名稱2") = strPlanName2
                        dr4("計畫名稱3") = strPlanName3
                        dr4("用途別科目") = strOutlayName
                        dr4("預算單位") = strBgtUnitName
                        dr4("執行單位") = strWorkUnitName
                        If Val(svYearMonthB.Split("/")(0)) = Val(svYearMonthE.Split("/")(0)) And _
                           Val(svYearMonthB.Split("/")(1)) = Val(svYearMonthE.Split("/")(1)) And _
                           Val(svYearMonthB.Split("/")(2)) = 1 And _
                           Val(svYearMonthE.Split("/")(2)) = DateTime.DaysInMonth(CDbl(svYearMonthE.Split("/")(0)) + 1911, svYearMonthE.Split("/")(1)) Then
                            dr4("摘要") = "        截至本月止累計數 "
                        Else
                            dr4("摘要") = "        截至本期間止累計數 "
                        End If

                        ' The year-to-date figures fill the same cells as the period row above.
                        dr4("動支編號") = Format(Val(tDT2.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")
                        dr4("簽證金額") = Format(Val(tDT2.Rows(0)("會簽數") & "") + _
                                                 Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")

                        dr4("決標日期") = Format(Val(tDT2.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                        dr4("決標金額") = Format(Val(tDT2.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                        dr4("動支金額") = Format(Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                        dr4("暫付日期") = Format(Val(tDT2.Rows(0)("累計分配數") & "") - _
                                                 Val(tDT2.Rows(0)("標餘款") & "") - _
                                                 Val(tDT2.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")
                        dr4("暫付金額") = Format(Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        dr4("實支日期") = Format(Val(tDT2.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")

                        ' A trailing space is added after the year-to-date paid amount.
                        dr4("實支金額") = Format(Val(tDT2.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "
                        dr4("動支餘額") = Format(Val(tDT2.Rows(0)("會簽數") & "") - _
                                                 Val(tDT2.Rows(0)("實支數") & "") - _
                                                 Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        '(本期實支數+本期累計支付數+本期暫付數+本期累計暫付數)=原 實支日期+實支金額+支付金額+動支餘額
                        dr4("支付金額") = Format(Val(tDT2.Rows(0)("實支數") & "") + _
                                                       PaySumMoney + _
                                                       Val(tDT2.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        ' After this row the empty group is complete.
                        DataDT1.Rows.Add(dr4)

                    End If
                End With
            Next
        Next

        ' The table built above is what the function returns.
            tbOrder = DataDT1
            DataDT1.Dispose()

            ' The result holds every group of every month pass in order: detail rows, then the
            ' period row, then the year-to-date row.
            Return tbOrder

        Catch ex As System.Exception
            ' Throw without an argument rethrows the same exception with its stack trace, and the
            ' Finally block still runs.
            Throw
        Finally
            ' Closing tmpConn ends the SQL Server session that created ##TA01 and ##TB01.
            ToolsFun.MsDbFun.CloseConn(tmpConn)
            ' This final call uses True, and every call before it uses False with the same key.
            ToolsFun.WebScriptFun.OnlyRunCheck(rStr, "_OnlyRunCheck_", True) '傳入的CheckStr 一定是String 型態
        End Try
    End Function

End Class
