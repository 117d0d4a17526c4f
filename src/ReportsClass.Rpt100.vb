' Builds the grouped budget-control ledger as one DataTable. ShowRpt100 defines a string-column
' output table, works out a month range from the date strings, and opens one SQL connection that
' every later query uses. For each month pass it builds detail temp tables, fetches one row per
' budget group (RptDT1) and the ledger detail rows (RptDT), then walks the groups in order. Each
' group narrows RptDT.DefaultView with a row filter built from the group's key values. It then
' emits heading rows per commitment number, detail rows whose money columns depend on running
' state, and a closing cumulative row from a second group query. DataGroupNo and DataNo number the
' rows so a layout can group and order them.
Imports Microsoft.VisualBasic
Imports System
Imports ExcelHelper
Imports System.Data
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebScriptFun
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports MyLibrary


Partial Public Class ReportsClass
#Region "動支控制備查簿 組式"

    ''' <summary>
    ''' Returns the filled output table. Dates are slash-separated strings, normally year/month/day,
    ''' and the year may sit below 1911; it is shifted by 1911 wherever a Gregorian date is needed.
    ''' With parMonthFlag False one pass covers SDateStr to EDateStr; with True the range is split
    ''' into one pass per month. acvBgtSourceCode, acvAccKind, acmWorkUnitNo, acmBgtUnitNo and
    ''' acvBizCode either fix that level for all groups or, when empty, let each group supply it.
    ''' ChkV2ResFlag changes which detail rows are kept, and parOrderFlag chooses where month and
    ''' day come from.
    ''' </summary>
    Public Shared Function ShowRpt100(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing, Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByVal plnLevel As String = Nothing, Optional ByVal oulLevel As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing, Optional ByVal parEMonth As Integer = -1, Optional ByVal parSMonth As Integer = -1, Optional ByVal Filter As String = Nothing, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = Nothing, Optional ByVal SubPlanLevel As Integer = 3, Optional ByVal TopCnt As Integer = Nothing, Optional ByVal SDateChkMarkFlag As Boolean = False, Optional ByVal parMonthFlag As Boolean = False, Optional ByVal parDownloadFlag As Boolean = True, Optional ByVal parAccNoFlag As String = "0", Optional ByVal parBgtKind As String = "-1", Optional ByVal parReloadFlag As Boolean = False, Optional ByVal parOrderFlag As String = "0", Optional ByVal parReportTitle As String = "預算控制備查簿", Optional ByVal parPassMod As String = Nothing) As System.Data.DataTable
        ' Nothing compares equal to "" in Visual Basic string comparison, so an omitted title and
        ' a blank title both fall back to the default text.
        If parReportTitle = "" Then
            parReportTitle = "預算控制備查簿"
        End If
        Dim RunFlag As String
        ' RunFlag is passed to OnlyRunCheck here, again between the heavy query steps, and once
        ' more with a third argument of True in the Finally block, so that last call runs whether
        ' the report completes or throws.
        OnlyRunCheck(RunFlag, "_OnlyRunCheck_")

        Dim i, ii, jj, sMonth, eMonth, bMonth As Integer
        Dim msDate, meDate, mBgtSourceName, mBgtUnitName, mAccKindName, mExecUnitName, mAcvBizName, mAcvOutlayYear As String
        Dim mBgtSourceCode, mBgtUnitNo, mAccKind, mExecUnitNo, mAcvBizCode, mAcvOutlayCode As String
        Dim mAcvPlanName1, mAcvPlanName2, mAcvPlanName3 As String
        Dim mAcvPlanCode As String
        Dim mPlanName, mAcvOutlayName As String
        Dim GroupRow As DataRow
        Dim ReportDataTable As DataTable
        Dim RptDT1, RptDT As DataTable
        Dim GroupNo As Integer = 0
        ' Columns are added without a type, so every cell holds a string. Numbers written to them
        ' are stored as text, and the later subtractions for 剩餘可用數 rely on Visual Basic converting
        ' those strings back to numbers. Heading, detail and cumulative rows all share this one
        ' schema; the cumulative row reuses date and number columns for other totals.
        Dim TmpRptDT As New DataTable
        ' AllID keys each detail row as acmNo:acvNo:acmNo1:acvNo1:acmNo2. Heading rows use
        ' 0:0:0:0:0, and cumulative rows leave it empty.
        TmpRptDT.Columns.Add("AllID")    '群組碼
        TmpRptDT.Columns.Add("DataDate") '群組期間
        TmpRptDT.Columns.Add("acvOutlayYear")
        TmpRptDT.Columns.Add("acvBgtSourceCode")
        TmpRptDT.Columns.Add("acvAccKind")
        TmpRptDT.Columns.Add("acmBgtUnitNo")
        TmpRptDT.Columns.Add("acvBizCode")
        TmpRptDT.Columns.Add("plnPlanCode")
        TmpRptDT.Columns.Add("oulOutlayCode")
        ' DataGroupNo is the running group counter formatted to three digits. DataNo is the detail
        ' index within the group's filtered view, and the cumulative row is placed after the last
        ' detail.
        TmpRptDT.Columns.Add("DataGroupNo")
        TmpRptDT.Columns.Add("DataNo") '明細筆號
        TmpRptDT.Columns.Add("全年預算數")
        TmpRptDT.Columns.Add("增減調整數")
        TmpRptDT.Columns.Add("全年可用數")
        TmpRptDT.Columns.Add("全年簽證數")
        TmpRptDT.Columns.Add("保留標餘款")
        TmpRptDT.Columns.Add("剩餘可用數")
        TmpRptDT.Columns.Add("預算來源")
        TmpRptDT.Columns.Add("承辦業務")
        TmpRptDT.Columns.Add("支出性質")
        TmpRptDT.Columns.Add("計畫名稱")
        TmpRptDT.Columns.Add("用途別科目")
        TmpRptDT.Columns.Add("預算單位")
        TmpRptDT.Columns.Add("執行單位")
        TmpRptDT.Columns.Add("acmMonth")
        TmpRptDT.Columns.Add("acmDay")
        TmpRptDT.Columns.Add("摘要")
        TmpRptDT.Columns.Add("動支編號")
        TmpRptDT.Columns.Add("簽證日期") '簽證日期
        TmpRptDT.Columns.Add("簽證金額")
        TmpRptDT.Columns.Add("簽證金額1")
        TmpRptDT.Columns.Add("決標日期")
        TmpRptDT.Columns.Add("決標金額")
        TmpRptDT.Columns.Add("廠商名稱") '廠商名稱
        TmpRptDT.Columns.Add("動支金額")
        TmpRptDT.Columns.Add("暫付日期")
        TmpRptDT.Columns.Add("暫付金額")
        TmpRptDT.Columns.Add("實支日期")
        TmpRptDT.Columns.Add("報支日期") '報支日期
        TmpRptDT.Columns.Add("實支金額")
        TmpRptDT.Columns.Add("實支金額1")
        TmpRptDT.Columns.Add("暫付金額1")
        TmpRptDT.Columns.Add("動支餘額")
        TmpRptDT.Columns.Add("轉正日期")
        TmpRptDT.Columns.Add("轉正金額")
        TmpRptDT.Columns.Add("繳回金額")

        TmpRptDT.Columns.Add("計畫名稱1")
        TmpRptDT.Columns.Add("計畫名稱2")
        TmpRptDT.Columns.Add("計畫名稱3")

        TmpRptDT.Columns.Add("acpPayNo")
        TmpRptDT.Columns.Add("ReportTitle")
        Dim rowKK As DataRow
        ' PrevRowKK, NowTotalMoney, NowSumRowNo and NowRcNo2 are declared at method level, so
        ' their values carry from one group and one month pass into the next. The other running
        ' keys are declared inside the group loop and restart empty for each group.
        Dim PrevRowKK As DataRow

        Dim PayedMoney As Double = 0
        Dim NowTotalMoney As Double
        Dim NowSumRowNo As Integer
        Dim NowRcNo2 As String
        ' One connection serves every temp-table build, lookup and query below, and it is closed
        ' in the Finally block.
        Dim mConn As SqlClient.SqlConnection
        Dim sAccNoTmpTable, sPayedNoTmpTable As String

        ' Month mode takes the month from the second slash part when the string has at least three
        ' parts, otherwise from CDate; for 113/3/15, sMonth is 3. SDateStr and EDateStr must both
        ' be non-empty here because Split is called on them directly.
        If parMonthFlag = True Then
            Dim SDateStr_Array() As String = SDateStr.Split("/")
            If UBound(SDateStr_Array) > 1 Then '時間為數字格式
                sMonth = SDateStr.Split("/")(1)
            Else
                sMonth = Month(CDate(SDateStr))
            End If
            Dim EDateStr_Array() As String = EDateStr.Split("/")
            If UBound(EDateStr_Array) > 1 Then '時間為數字格式
                eMonth = EDateStr.Split("/")(1)
            Else
                eMonth = Month(CDate(EDateStr))
            End If
        Else
            ' In period mode, sMonth and eMonth both come from the end date,
            ' so the loop below runs once.
            Dim EDateStr_Array() As String = EDateStr.Split("/")
            If UBound(EDateStr_Array) > 1 Then '時間為數字格式
                sMonth = EDateStr.Split("/")(1)
                eMonth = EDateStr.Split("/")(1)
            Else
                sMonth = Month(CDate(EDateStr))
                eMonth = Month(CDate(EDateStr))
            End If
        End If

        mConn = NewConn()
        mConn.Open()
        Try
        ' Runs one pass per month from sMonth to eMonth. If eMonth is smaller than sMonth, as when
        ' the range crosses a year end, the loop body never runs and an empty table is returned.
        For bMonth = sMonth To eMonth
            ' In month mode each pass gets its own sub-range. The first pass starts at SDateStr
            ' and later passes start on day 1; the last pass ends at EDateStr and earlier passes
            ' end on the last day of the month. For 113/2/10 to 113/4/20 the passes are 113/2/10
            ' to 113/2/29, 113/3/1 to 113/3/31 and 113/4/1 to 113/4/20.
            If parMonthFlag = True Then
                If bMonth = sMonth Then
                    If SDateStr <> "" Then
                        msDate = SDateStr
                    Else
                        msDate = Nothing
                    End If
                Else
                    ' Later months and their month-end dates are built from SDateStr's year part,
                    ' so every pass in month mode uses the start year. The month length comes from
                    ' DaysInMonth with that year shifted by 1911: for 113 and month 2 that is
                    ' DaysInMonth(2024, 2) = 29.
                    msDate = SDateStr.Split("/")(0) & "/" & bMonth & "/" & "1"
                End If

                If bMonth = eMonth Then
                    meDate = EDateStr
                Else
                    meDate = SDateStr.Split("/")(0) & "/" & bMonth & "/" & DateTime.DaysInMonth((SDateStr.Split("/")(0) + 1911), bMonth)
                End If
            Else
                ' Period mode uses the caller's two dates unchanged, and the loop runs once.
                msDate = SDateStr
                meDate = EDateStr
            End If

            OnlyRunCheck(RunFlag, "_OnlyRunCheck_")
            ' Two detail temp tables are built per pass. The first (##TA01) receives only meDate;
            ' the second (##TB01) receives both meDate and msDate. The name returned by the first
            ' call is the one handed to every later GetPayGroupDT and GetPayBookDT call.
            ' parReloadFlag and parPassMod are passed straight through.
            sPayedNoTmpTable = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(meDate, Nothing, 4, atoi(acmYear), True, True, True, True, True, "##TA01", mConn, parReloadFlag, parPassMod)
            sAccNoTmpTable = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(meDate, msDate, 4, atoi(acmYear), True, True, True, True, True, "##TB01", mConn, parReloadFlag, parPassMod)
            OnlyRunCheck(RunFlag, "_OnlyRunCheck_")

            '*=== 執行查詢
            RptDT1 = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(GroupOrder & "群", meDate, Nothing, atoi(acmYear), Nothing, atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, False, False, False, False, Nothing, plnLevel, oulLevel, 2, Nothing, Nothing, -1, -1, Filter, True, True, True, True, True, ShowLevelFlag, Nothing, 3, TopCnt, False, "0", parBgtKind, sPayedNoTmpTable, mConn, Nothing, False, parPassMod)
            OnlyRunCheck(RunFlag, "_OnlyRunCheck_")
            ' RptDT1 now holds one row per group, with the grouping key columns and the 預算金額, 會簽數
            ' and 標餘款 values read below. SflagDate marks a January 1 start in a three-part msDate:
            ' 113/1/1 and 113/01/01 both set it, while 113/2/1 does not.
            Dim ArraymSDateStr As String() = msDate.Split("/")
            Dim SflagDate As Boolean = False
            If UBound(ArraymSDateStr) = 2 Then
                If Val(ArraymSDateStr(1)) = 1 And Val(ArraymSDateStr(2)) = 1 Then
                    SflagDate = True
                End If
            End If
            ' A January 1 start calls GetPayBookDT with no start date, so the detail rows are not
            ' cut at msDate. Any other start passes msDate as the lower bound. Both calls receive
            ' the same filters and the ##TA01 table name.
            If SflagDate = True Then
                RptDT = DB.LSBAct.DAT.ReportFun.GetPayBookDT(Nothing, meDate, Nothing, atoi(acmYear), Nothing, atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, ", * ", Nothing, Nothing, -1, -1, Filter, parAccNoFlag, , sPayedNoTmpTable, mConn, , parPassMod)
            Else
                RptDT = DB.LSBAct.DAT.ReportFun.GetPayBookDT(Nothing, meDate, msDate, atoi(acmYear), Nothing, atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, ", * ", Nothing, Nothing, -1, -1, Filter, parAccNoFlag, , sPayedNoTmpTable, mConn, , parPassMod)
            End If

            Dim ii1 As Integer
            ' mAcvOutlayYear is reset for each month pass. It is then filled by a fixed business,
            ' plan or outlay filter, or per group by slots 1, 6, 7 and 8.
            mAcvOutlayYear = ""
            ' LevelColumns maps a fixed slot number (1 to 8) to a column index in RptDT1. Slots
            ' 2 to 6 are added only when the caller left that filter empty; a fixed filter keeps
            ' the name resolved once below and adds no clause per group. SortedList returns keys
            ' in order, so filter clauses are appended in slot order 1 to 8.
            Dim LevelColumns As New SortedList
            ' KeyColumns maps each grouping column name found in RptDT1 to its index. It is
            ' used to copy the group's key values into every detail row.
            Dim KeyColumns As New SortedList
            Dim RowA As DataRow
            '80 分配金額(類別1;類別2) 取代分配數與調整數
            For ii1 = 0 To RptDT1.Columns.Count - 1 '取卡位索引
                Select Case RptDT1.Columns(ii1).ColumnName
                    Case "acvOutlayYear"
                        LevelColumns.Add(1, ii1)
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "acvBgtSourceCode"
                        If acvBgtSourceCode = Nothing Then
                            LevelColumns.Add(2, ii1)
                        End If
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "acvAccKind"
                        If acvAccKind = Nothing Then
                            LevelColumns.Add(3, ii1)
                        End If
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "acmWorkUnitNo"
                        If acmWorkUnitNo = Nothing Then ' 承辦單位代碼 acmWorkUnitNo
                            LevelColumns.Add(4, ii1)
                        End If
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "acmBgtUnitNo"
                        If acmBgtUnitNo = Nothing Then ' 業管單位代碼 acmBgtUnitNo
                            LevelColumns.Add(5, ii1)
                        End If
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "acvBizCode"
                        If acvBizCode = Nothing Then ' 作業類別 acvBizCode
                            LevelColumns.Add(6, ii1)
                        End If
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "plnPlanCode"
                        LevelColumns.Add(7, ii1)
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                    Case "oulOutlayCode"
                        LevelColumns.Add(8, ii1)
                        KeyColumns.Add(RptDT1.Columns(ii1).ColumnName, ii1)
                End Select
            Next
            ' These lookups run only for filters the caller fixed. Those slots are absent from
            ' LevelColumns, so the names set here hold for every group.
            If acvBgtSourceCode <> Nothing Then
                ' Each lookup first builds SQL text with a BasicData helper and then reads one
                ' value through GetDbVal on the shared connection. The same two-step pattern
                ' repeats in the per-group slots below.
                mBgtSourceName = DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select orgName ", Nothing, acvBgtSourceCode, Nothing, 1)
                mBgtSourceName = MsDbFun.GetDbVal(mBgtSourceName, Nothing, mConn)
                mBgtSourceCode = acvBgtSourceCode
            End If
            If acvAccKind <> Nothing Then
                mAccKindName = DB.BasicData.DAT.BasicData.GetAccKindSql(" Select accKindName ", acvAccKind)
                mAccKindName = MsDbFun.GetDbVal(mAccKindName, Nothing, mConn)
                mAccKind = acvAccKind
            End If
            If acmWorkUnitNo <> Nothing Then '執行單位
                mExecUnitName = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmWorkUnitNo)
                mExecUnitName = MsDbFun.GetDbVal(mExecUnitName, Nothing, mConn)
                mExecUnitNo = acmWorkUnitNo
            End If
            If acmBgtUnitNo <> Nothing Then '業管單位
                mBgtUnitName = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", acmBgtUnitNo)
                mBgtUnitName = MsDbFun.GetDbVal(mBgtUnitName, Nothing, mConn)
                mBgtUnitNo = acmBgtUnitNo
            End If
            If acvBizCode <> Nothing Then '承辦業務
                ' The business name lookup is keyed by outlay year as well as code. A fixed
                ' business filter also fixes mAcvOutlayYear to acvOutlayYear.
                mAcvBizName = DB.BasicData.DAT.BasicData.GetBizNameSql(" Select BizName ", acvOutlayYear, acvBizCode, Nothing, Nothing, Nothing, Nothing)
                mAcvBizName = MsDbFun.GetDbVal(mAcvBizName, Nothing, mConn)
                mAcvBizCode = acvBizCode
                mAcvOutlayYear = acvOutlayYear
            End If

            If plnPlanCode <> Nothing Then '計畫
                ' The extra clause reverses the usual LIKE: it selects plans whose own code is a
                ' prefix of plnPlanCode, so plan code 0102 matches rows coded 01 and 0102. Single
                ' quotes in the code are doubled to keep the SQL literal valid.
                Dim dtPlan As DataTable = BasicDataDT.GetPlanDT("", acvOutlayYear, Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(plnPlanCode, "'", "''") & "' Like A.plnPlanCode + '%' ")
                '* 計畫層次
                mPlanName = ""
                mAcvPlanName1 = "" : mAcvPlanName2 = "" : mAcvPlanName3 = ""
                ' A plan from an earlier outlay year than the report year gets that year in
                ' brackets in front: outlay year 112 in report year 113 gives (112) followed by
                ' the plan name.
                If acvOutlayYear < acmYear Then
                    mPlanName &= "(" & acvOutlayYear & ")"
                End If
                ' Row 0 of the plan lookup supplies 計畫名稱 and rows 1 to 3 fill the three level
                ' names. Rows past index 3 are ignored, and fewer rows leave the remaining level
                ' names empty.
                For i = 0 To dtPlan.Rows.Count - 1
                    Select Case i
                        Case 0
                            mPlanName &= dtPlan.Rows(i).Item("plnPlanName")
                        Case 1
                            mAcvPlanName1 = dtPlan.Rows(i).Item("plnPlanName")
                        Case 2
                            mAcvPlanName2 = dtPlan.Rows(i).Item("plnPlanName")
                        Case 3
                            mAcvPlanName3 = dtPlan.Rows(i).Item("plnPlanName")
                    End Select
                Next
                mAcvOutlayYear = CStr(acvOutlayYear)
                mAcvPlanCode = plnPlanCode
            End If

            If oulOutlayCode <> Nothing Then '科目
                mAcvOutlayName = DB.BasicData.DAT.BasicData.GetOutlaySql(" select oulOutlayName ", acvOutlayYear, oulOutlayCode, Nothing, 1)
                mAcvOutlayName = MsDbFun.GetDbVal(mAcvOutlayName, Nothing, mConn)
                mAcvOutlayCode = oulOutlayCode
                ' The outlay year is set here only when no business or plan filter has already set
                ' it.
                If mAcvOutlayYear = "" Then
                    mAcvOutlayYear = acvOutlayYear
                End If
            End If

            jj = RptDT1.Rows.Count - 1 '第一層資料串
            ' Each RptDT1 row is one group. The codes and display names resolved for it are kept
            ' in the m-prefixed variables, which then feed its heading, detail and cumulative
            ' rows.
            For i = 0 To RptDT1.Rows.Count - 1
                OnlyRunCheck(RunFlag, "_OnlyRunCheck_")
                ' wFilter becomes a DataView RowFilter expression. Each slot with a value appends
                ' a clause ending in And, and the month clause added after the slot loop closes
                ' the expression.
                Dim wFilter As String = ""

                GroupRow = RptDT1.Rows(i)
                ' Slots come back in ascending key order, so year is handled before source, kind,
                ' units, business, plan and outlay. An empty group value sets the display name to
                ' 全部 and adds no clause, which leaves that level unrestricted for the group.
                For ii = 0 To LevelColumns.Count - 1
                    Dim it As Double = Val(LevelColumns.GetKey(ii))
                    Select Case it
                        Case 1 '年別
                            mAcvOutlayYear = Val(GroupRow.Item(LevelColumns.GetByIndex(ii)) & "")
                            ' Val turns an empty or non-numeric year into 0, and a zero year adds
                            ' no clause. For 113 the clause is acvOutlayYear = 113.
                            If mAcvOutlayYear <> 0 Then
                                wFilter &= " acvOutlayYear = " & mAcvOutlayYear & " And "
                            End If
                        Case 2 '預算來源
                            mBgtSourceCode = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mBgtSourceCode <> "" Then
                                wFilter &= " acvBgtSourceCode = " & mBgtSourceCode & " And "
                                Dim mySql As String = DB.BasicData.DAT.BasicData.GetBgtSourceSql(" Select orgName ", Nothing, mBgtSourceCode, Nothing, 1)
                                mBgtSourceName = MsDbFun.GetDbVal(mySql, Nothing, mConn)
                            Else
                                mBgtSourceName = "全部"
                            End If
                        Case 3 '支出性質
                            mAccKind = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mAccKind <> "" Then
                                wFilter &= " acvAccKind = " & mAccKind & " And "
                                mAccKindName = DB.BasicData.DAT.BasicData.GetAccKindSql(" Select accKindName ", mAccKind)
                                mAccKindName = MsDbFun.GetDbVal(mAccKindName, Nothing, mConn)
                            Else
                                mAccKindName = "全部"
                            End If
                        Case 4 '執行單位
                            mExecUnitNo = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mExecUnitNo <> "" Then
                                wFilter &= " acmWorkUnitNo = " & mExecUnitNo & " And "
                                mExecUnitName = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", mExecUnitNo)
                                mExecUnitName = MsDbFun.GetDbVal(mExecUnitName, Nothing, mConn)
                            Else
                                mExecUnitName = "全部"
                            End If
                        Case 5 '業管單位
                            mBgtUnitNo = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mBgtUnitNo <> "" Then
                                ' IsNull in the RowFilter falls back to acmWorkUnitNo when
                                ' acmBgtUnitNo is null, so detail rows without a budget unit are
                                ' matched on their work unit instead.
                                wFilter &= " IsNull(acmBgtUnitNo, acmWorkUnitNo) = " & mBgtUnitNo & " And "
                                mBgtUnitName = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", mBgtUnitNo)
                                mBgtUnitName = MsDbFun.GetDbVal(mBgtUnitName, Nothing, mConn)
                            ElseIf RptDT1.Columns.Contains("acmWorkUnitNo") Then
                                mBgtUnitName = DB.BasicData.DAT.BasicData.GetDepSql(" Select dptName ", RptDT1.Rows(i)("acmWorkUnitNo"))
                                mBgtUnitName = MsDbFun.GetDbVal(mBgtUnitName, Nothing, mConn)
                            Else
                                mBgtUnitName = "全部"
                            End If
                        Case 6 '承辦業務
                            ' Slots 6, 7 and 8 read acvOutlayYear straight from the group row
                            ' because their name lookups depend on the year. RptDT1 must therefore
                            ' have that column whenever any of these slots is present.
                            mAcvOutlayYear = Val(GroupRow("acvOutlayYear") & "")
                            mAcvBizCode = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mAcvBizCode <> "" Then
                                wFilter &= " acvBizCode = " & mAcvBizCode & " And "
                                mAcvBizName = DB.BasicData.DAT.BasicData.GetBizNameSql(" Select BizName ", mAcvOutlayYear, mAcvBizCode, Nothing, Nothing, Nothing, Nothing)
                                mAcvBizName = MsDbFun.GetDbVal(mAcvBizName, Nothing, mConn)
                            Else
                                mAcvBizName = "全部"
                            End If

                        Case 7 '計畫
                            mAcvOutlayYear = Val(GroupRow("acvOutlayYear") & "")
                            mAcvPlanCode = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mAcvPlanCode <> "" Then
                                ' The plan clause is a prefix match, so the group also takes
                                ' detail rows of sub-plans: group plan 01 matches acvPlanCode
                                ' 0102.
                                wFilter &= " acvPlanCode Like '" & RptDT1.Rows(i)("plnPlanCode") & "%' And "

                                '* 計畫層次
                                Dim dtPlan As DataTable = BasicDataDT.GetPlanDT("", mAcvOutlayYear, Nothing, Nothing, "2", Nothing, Nothing, False, " and '" & Replace(RptDT1.Rows(i)("plnPlanCode") & "", "'", "''") & "' Like A.plnPlanCode + '%' ", Nothing, mConn)
                                ' Uses the same plan-name resolution as a fixed plan filter, but
                                ' keyed by the group's own plan code and outlay year and run on
                                ' the shared connection.
                                Dim PlanRowNo As Integer
                                mPlanName = ""
                                mAcvPlanName1 = "" : mAcvPlanName2 = "" : mAcvPlanName3 = ""
                                If mAcvOutlayYear < acmYear Then
                                    mPlanName &= "(" & mAcvOutlayYear & ")"
                                End If
                                For PlanRowNo = 0 To dtPlan.Rows.Count - 1
                                    Select Case PlanRowNo
                                        Case 0
                                            mPlanName &= dtPlan.Rows(PlanRowNo).Item("plnPlanName")
                                        Case 1
                                            mAcvPlanName1 = dtPlan.Rows(PlanRowNo).Item("plnPlanName")
                                        Case 2
                                            mAcvPlanName2 = dtPlan.Rows(PlanRowNo).Item("plnPlanName")
                                        Case 3
                                            mAcvPlanName3 = dtPlan.Rows(PlanRowNo).Item("plnPlanName")
                                    End Select
                                Next
                            Else
                                mPlanName = "全部"
                            End If

                        Case 8 '用途別科目
                            mAcvOutlayYear = Val(GroupRow("acvOutlayYear") & "")
                            mAcvOutlayCode = GroupRow.Item(LevelColumns.GetByIndex(ii)) & ""
                            If mAcvOutlayCode <> "" Then
                                ' The outlay clause is also a prefix match, so outlay code 12
                                ' takes 1201 and 1202.
                                wFilter &= " acvOutlayCode Like '" & mAcvOutlayCode & "%' And "
                                mAcvOutlayName = DB.BasicData.DAT.BasicData.GetOutlaySql(" select oulOutlayName ", mAcvOutlayYear, mAcvOutlayCode, Nothing, 1)
                                mAcvOutlayName = MsDbFun.GetDbVal(mAcvOutlayName, Nothing, mConn)
                            Else
                                mAcvOutlayName = "全部"
                            End If
                    End Select
                Next

                ' The month clause limits the view to acmMonth at or before the end month; for
                ' meDate 113/3/31 it is acmMonth <= 3. The lower bound comes from the GetPayBookDT
                ' call, not from this filter.
                Dim meDate_Array As String() = meDate.Split("/")
                If UBound(meDate_Array) > 1 Then '時間為數字格式
                    wFilter &= "  acmMonth <= " & meDate.Split("/")(1)
                Else
                    wFilter &= "  acmMonth <= " & Month(CDate(meDate))
                End If
                ' Filter and sort are set on RptDT.DefaultView, and rs below is that same view, so
                ' rs(jj) and RptDT.DefaultView(jj) address the same row. The sort keeps rows of
                ' one 動支編號 and one key chain next to each other, and the key comparisons in the
                ' detail loop depend on that.
                RptDT.DefaultView.RowFilter = wFilter
                RptDT.DefaultView.Sort = " 簽證日期, 動支編號, acmNo, acvNo, acmNo1, acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1 "

                ' Per-group running state: NowRecNo keys the commitment line, NowRecNo2 the award
                ' line, NowRcNo the 動支編號 that last received heading rows, and NowMNo an output row
                ' index once a continuation row appears. All start empty or at -1 for every group.
                Dim NowTotalPlanMoney As Double = 0
                Dim NowRecNo2 As String = ""
                Dim NowMNo As Integer = -1
                Dim PerformFlag As Boolean = False
                Dim IsResultReport As Boolean = False
                Dim NowRcNo As String = ""
                Dim rs As System.Data.DataView

                rs = RptDT.DefaultView
                Dim NowRecNo, NowRcNo1 As String
                NowRecNo = ""
                NowRcNo1 = ""
                ' A group with matching detail rows gets heading, detail and cumulative rows. A
                ' group with none gets only the cumulative row from the Else branch. GroupNo
                ' advances in both branches, so group numbers stay consecutive.
                If RptDT.DefaultView.Count > 0 Then
                    ' GroupNo counts groups across all month passes and is written with format
                    ' 00#, so group 7 becomes 007.
                    GroupNo = GroupNo + 1
                    ' PayedMoney restarts for every group that has detail rows.
                    PayedMoney = 0
                    For jj = 0 To RptDT.DefaultView.Count - 1
                        ' NowAccumSubMoney restarts at 0 for every detail row and is filled only
                        ' when the row starts a new commitment line, so continuation rows subtract
                        ' nothing from their 暫付金額.
                        Dim NowAccumSubMoney As Double = 0
                        rowKK = TmpRptDT.NewRow
                        Dim ActMain1No As Integer
                        ' Each name in KeyColumns is assigned by name, so it must also be a
                        ' TmpRptDT column.
                        For ii = 0 To KeyColumns.Count - 1
                            rowKK(KeyColumns.GetKey(ii)) = GroupRow.Item(KeyColumns.GetByIndex(ii))
                        Next
                        ActMain1No = 0
                        ' ActMain1No is the acmNo1 of the actMain1 record whose commitment has this 動支編號
                        ' as its effective word number (top, else source, else own) in the same
                        ' year. Quotes are doubled for the literal, and no match reads as 0. It is
                        ' used only for the kind 1, ResFlag 2 adjustment line below.
                        ActMain1No = Val(MsDbFun.GetDbVal(" Select acmNo1 From actMain1 M1 " & _
                                                     " Where M1.acmYear =" & RptDT.DefaultView(jj)("acmYear") & _
                                                     " And M1.acmNo In ( Select acmNo From actMain Where actMain.acmYear=M1.acmYear And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & _
                                                        Replace(RptDT.DefaultView(jj)("動支編號") & "", "'", "''") & "')") & "")
                        ' Heading rows are emitted once per change of 動支編號 in the sorted view.
                        ' NowRcNo starts empty for each group, so the first row of every group
                        ' always reaches this check as a change.
                        If NowRcNo <> RptDT.DefaultView(jj)("動支編號") & "" Then
                            Dim rowVisa As DataTable
                            ' Only detail rows with a positive acmNo1 get heading rows. One
                            ' heading row is added per row that GetActVisaDataByRpt100 returns for
                            ' the year and word number; when it returns none, a single heading row
                            ' is built from the detail row itself.
                            If Val(RptDT.DefaultView(jj)("acmNo1") & "") > 0 Then
                                rowVisa = GetActVisaDataByRpt100(RptDT.DefaultView(jj)("acmYear"), RptDT.DefaultView(jj)("acmWordNum"), 0)
                                If rowVisa.Rows.Count > 0 Then
                                    Dim VisaNo As Integer
                                    For VisaNo = 0 To rowVisa.Rows.Count - 1
                                        rowA = TmpRptDT.NewRow
                                        ' Heading rows use an all-zero AllID and a 動支編號 suffix of
                                        ' -0-0-0-0. This keeps them apart from detail rows, whose
                                        ' suffix carries acmNo1, acmNo2, acpPayNo and acpPayNo1.
                                        rowA("AllID") = "0:0:0:0:0"
                                        ' The period text needs msDate and meDate to have three
                                        ' slash parts: 113/3/1 and 113/3/31 give 中華民國113年3月1日  至
                                        ' 113年3月31日.
                                        rowA("DataDate") = "中華民國" & msDate.Split("/")(0) & "年" & msDate.Split("/")(1) & "月" & msDate.Split("/")(2) & "日  至 " & meDate.Split("/")(0) & "年" & meDate.Split("/")(1) & "月" & meDate.Split("/")(2) & "日"
                                        rowA("acvOutlayYear") = rowVisa.Rows(VisaNo)("acvOutlayYear") '年度
                                        rowA("acvBgtSourceCode") = rowVisa.Rows(VisaNo)("acvBgtSourceCode") '預算來源
                                        rowA("acvAccKind") = rowVisa.Rows(VisaNo)("acvAccKind") '支出性質
                                        ' The budget unit comes from the group row, while the
                                        ' other key columns come from the visa row.
                                        rowA("acmBgtUnitNo") = RptDT1.Rows(i)("acmBgtUnitNo") '業管單位
                                        rowA("acvBizCode") = rowVisa.Rows(VisaNo)("acvBizCode")
                                        rowA("plnPlanCode") = rowVisa.Rows(VisaNo)("acvPlanCode")
                                        rowA("oulOutlayCode") = rowVisa.Rows(VisaNo)("acvOutlayCode")
                                        rowA("DataGroupNo") = Format(GroupNo, "00#") '群組筆號
                                        rowA("DataNo") = jj '明細筆號
                                        ' 預算金額 is a semicolon-separated string: the first part is
                                        ' the budget and the second and third parts are
                                        ' adjustments. For 1000;200;-50 the row gets 全年預算數 1000,
                                        ' 增減調整數 150 and 全年可用數 1150. With 會簽數 400 and 標餘款 30, 剩餘可用數
                                        ' is 1150 - 400 - 30 = 720. The same four figures repeat
                                        ' on every row of the group.
                                        rowA("增減調整數") = Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))
                                        rowA("全年預算數") = Val(RptDT1.Rows(i)("預算金額").split(";")(0))  '全年分配數
                                        rowA("全年簽證數") = RptDT1.Rows(i)("會簽數") '全年簽證數
                                        rowA("全年可用數") = Val(rowA("全年預算數") & "") + Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))  '全年可用數
                                        rowA("保留標餘款") = RptDT1.Rows(i)("標餘款")  '標餘款
                                        rowA("剩餘可用數") = rowA("全年可用數") - rowA("全年簽證數") - rowA("保留標餘款") '剩餘可用數
                                        rowA("預算來源") = mBgtSourceName '預算來源
                                        rowA("承辦業務") = mAcvBizName
                                        rowA("支出性質") = mAccKindName
                                        rowA("計畫名稱") = mPlanName
                                        rowA("計畫名稱1") = mAcvPlanName1
                                        rowA("計畫名稱2") = mAcvPlanName2
                                        rowA("計畫名稱3") = mAcvPlanName3
                                        rowA("用途別科目") = mAcvOutlayName
                                        rowA("預算單位") = mBgtUnitName
                                        rowA("執行單位") = mExecUnitName
                                        ' When 簽證日期 has a value, month and day are cut from it
                                        ' after formatting as yyyy/MM/dd. Otherwise the detail
                                        ' row's own acmMonth and acmDay are used.
                                        If rs(jj).Item("簽證日期") & "" <> "" Then
                                            rowA("acmMonth") = Format(RptDT.DefaultView(jj)("簽證日期"), "yyyy/MM/dd").Split("/")(1)
                                            rowA("acmDay") = Format(RptDT.DefaultView(jj)("簽證日期"), "yyyy/MM/dd").Split("/")(2)
                                        Else
                                            rowA("acmMonth") = RptDT.DefaultView(jj)("acmMonth")
                                            rowA("acmDay") = RptDT.DefaultView(jj)("acmDay")
                                        End If
                                        rowA("摘要") = RptDT.DefaultView(jj)("acmMemo")
                                        rowA("動支編號") = RptDT.DefaultView(jj)("動支編號") & "-0-0-0-0"
                                        rowA("簽證日期") = RptDT.DefaultView(jj)("acmMarkDate")
                                        ' The amount format shows positives with thousands
                                        ' separators and negatives in brackets: 1234567 gives
                                        ' 1,234,567 and -500 gives (500).
                                        rowA("簽證金額") = Format(Val(rs(jj).Item("VMoney") & ""), "" & "#,##0;(#,##0);""")
                                        ' 簽證金額1 holds two lines joined by a line feed. The first
                                        ' is the visa row's amount; the second is the
                                        ' GetSumAdjustMoney result for that visa line's year,
                                        ' acmNo and acvNo, called with EDateStr rather than the
                                        ' pass end meDate.
                                        rowA("簽證金額1") = Format(Val(rowVisa.Rows(VisaNo)("acvMoney") & ""), "" & "#,##0;(#,##0);""") & vbLf & Format(ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rowVisa.Rows(VisaNo)("acmYear"), rowVisa.Rows(VisaNo)("acmNo"), rowVisa.Rows(VisaNo)("acvNo"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, mConn), "" & "#,##0;(#,##0);""")
                                        rowA("決標日期") = ""
                                        rowA("決標金額") = ""
                                        rowA("廠商名稱") = ""
                                        rowA("動支金額") = ""
                                        rowA("暫付日期") = ""
                                        rowA("暫付金額") = ""
                                        rowA("實支日期") = ""
                                        rowA("報支日期") = ""
                                        rowA("實支金額") = ""
                                        rowA("實支金額1") = ""
                                        rowA("暫付金額1") = ""
                                        rowA("動支餘額") = ""
                                        rowA("轉正日期") = ""
                                        rowA("轉正金額") = ""
                                        rowA("繳回金額") = ""
                                        rowA("acpPayNo") = 0
                                        rowA("ReportTitle") = parReportTitle
                                        TmpRptDT.Rows.Add(rowA)
                                    Next
                                Else
                                    ' Fallback heading built from the detail row when the visa
                                    ' lookup returns no rows. All its key columns, including the
                                    ' budget unit, come from the detail row.
                                    rowA = TmpRptDT.NewRow
                                    rowA("AllID") = "0:0:0:0:0"
                                    rowA("DataDate") = "中華民國" & msDate.Split("/")(0) & "年" & msDate.Split("/")(1) & "月" & msDate.Split("/")(2) & "日  至 " & meDate.Split("/")(0) & "年" & meDate.Split("/")(1) & "月" & meDate.Split("/")(2) & "日"
                                    rowA("acvOutlayYear") = RptDT.DefaultView(jj)("acvOutlayYear") '年度
                                    rowA("acvBgtSourceCode") = RptDT.DefaultView(jj)("acvBgtSourceCode") '預算來源
                                    rowA("acvAccKind") = RptDT.DefaultView(jj)("acvAccKind") '支出性質
                                    rowA("acmBgtUnitNo") = RptDT.DefaultView(jj)("acmBgtUnitNo") '業管單位
                                    rowA("acvBizCode") = RptDT.DefaultView(jj)("acvBizCode")
                                    rowA("plnPlanCode") = RptDT.DefaultView(jj)("acvPlanCode")
                                    rowA("oulOutlayCode") = RptDT.DefaultView(jj)("acvOutlayCode")
                                    rowA("DataGroupNo") = Format(GroupNo, "00#") '群組筆號
                                    rowA("DataNo") = jj '明細筆號
                                    rowA("增減調整數") = Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))
                                    rowA("全年預算數") = Val(RptDT1.Rows(i)("預算金額").split(";")(0))  '全年分配數
                                    rowA("全年簽證數") = RptDT1.Rows(i)("會簽數") '全年簽證數
                                    rowA("全年可用數") = Val(rowA("全年預算數") & "") + Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2)) '全年可用數
                                    rowA("保留標餘款") = RptDT1.Rows(i)("標餘款")  '標餘款
                                    rowA("剩餘可用數") = rowA("全年可用數") - rowA("全年簽證數") - rowA("保留標餘款") '剩餘可用數
                                    rowA("預算來源") = mBgtSourceName '預算來源
                                    rowA("承辦業務") = mAcvBizName
                                    rowA("支出性質") = mAccKindName
                                    rowA("計畫名稱") = mPlanName
                                    rowA("計畫名稱1") = mAcvPlanName1
                                    rowA("計畫名稱2") = mAcvPlanName2
                                    rowA("計畫名稱3") = mAcvPlanName3
                                    rowA("用途別科目") = mAcvOutlayName
                                    rowA("預算單位") = mBgtUnitName
                                    rowA("執行單位") = mExecUnitName
                                    If rs(jj).Item("簽證日期") & "" <> "" Then
                                        rowA("acmMonth") = Format(rs(jj).Item("簽證日期"), "yyyy/MM/dd").Split("/")(1)
                                        rowA("acmDay") = Format(rs(jj).Item("簽證日期"), "yyyy/MM/dd").Split("/")(2)
                                    Else
                                        rowA("acmMonth") = RptDT.DefaultView(jj)("acmMonth")
                                        rowA("acmDay") = RptDT.DefaultView(jj)("acmDay")
                                    End If
                                    rowA("摘要") = RptDT.DefaultView(jj)("acmMemo")
                                    rowA("動支編號") = RptDT.DefaultView(jj)("動支編號") & "-0-0-0-0"
                                    rowA("簽證日期") = RptDT.DefaultView(jj)("acmMarkDate")
                                    rowA("簽證金額") = Format(Val(rs(jj).Item("VMoney") & ""), "" & "#,##0;(#,##0);""")
                                    ' Here both lines of 簽證金額1 use the detail row: first VMoney,
                                    ' then the adjustment total for its acmYear, acmNo and acvNo.
                                    rowA("簽證金額1") = Format(Val(rs(jj).Item("VMoney") & ""), "" & "#,##0;(#,##0);""") & vbLf & Format(ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rs(jj)("acmYear"), rs(jj)("acmNo"), rs(jj)("acvNo"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, mConn), "" & "#,##0;(#,##0);""")
                                    rowA("決標日期") = ""
                                    rowA("決標金額") = ""
                                    rowA("廠商名稱") = ""
                                    rowA("動支金額") = ""
                                    rowA("暫付日期") = ""
                                    rowA("暫付金額") = ""
                                    rowA("實支日期") = ""
                                    rowA("報支日期") = ""
                                    rowA("實支金額") = ""
                                    rowA("實支金額1") = ""
                                    rowA("暫付金額1") = ""
                                    rowA("動支餘額") = ""
                                    rowA("轉正日期") = ""
                                    rowA("轉正金額") = ""
                                    rowA("繳回金額") = ""
                                    rowA("acpPayNo") = 0
                                    rowA("ReportTitle") = parReportTitle
                                    TmpRptDT.Rows.Add(rowA)
                                End If
                            End If
                            ' NowRcNo moves on even when acmNo1 is not positive and no heading row
                            ' was added, so later rows with the same 動支編號 skip this block.
                            NowRcNo = RptDT.DefaultView(jj)("動支編號") & ""
                        End If

                        ' For kind 1 with ResFlag 2, VMoney is written into the view row's 簽證金額.
                        ' This changes RptDT itself, so any later read of 簽證金額 for the same row
                        ' sees VMoney.
                        If rs(jj)("acvMoney_Kind") = "1" AndAlso rs(jj)("acvMoney_ResFlag") = "2" Then rs(jj)("簽證金額") = rs(jj)("VMoney")

                        ' PerformFlag is set only when the row has a positive acpPayYear and
                        ' acpPayNo1 and CheckPlanChanged returns true for its full key. It
                        ' switches the money columns below to values based on 實支金額.
                        If Val(rs(jj).Item("acpPayYear") & "") > 0 AndAlso Val(rs(jj).Item("acpPayNo1") & "") > 0 AndAlso CheckPlanChanged(Val(rs(jj).Item("acmYear") & ""), Val(rs(jj).Item("acmNo") & ""), Val(rs(jj).Item("acvNo") & ""), Val(rs(jj).Item("acmNo1") & ""), Val(rs(jj).Item("acvNo1") & ""), Val(rs(jj).Item("acmNo2") & ""), Val(rs(jj).Item("acvNo2") & ""), Val(rs(jj).Item("acpPayYear") & ""), Val(rs(jj).Item("acpPayNo") & ""), Val(rs(jj).Item("acvSubNo") & ""), Val(rs(jj).Item("acpPayNo1") & ""), Val(rs(jj).Item("acvSubNo1") & ""), Nothing) Then
                            PerformFlag = True
                        Else
                            PerformFlag = False
                        End If

                        Dim NowAllID As String
                        NowAllID = rs(jj)("acmNo") & ":" & rs(jj)("acvNo") & ":" & rs(jj)("acmNo1") & ":" & rs(jj)("acvNo1") & ":" & rs(jj)("acmNo2")

                        rowKK("AllID") = NowAllID
                        rowKK("DataGroupNo") = Format(GroupNo, "00#")
                        rowKK("DataNo") = jj
                        rowKK("DataDate") = "中華民國" & msDate.Split("/")(0) & "年" & msDate.Split("/")(1) & "月" & msDate.Split("/")(2) & "日  至 " & meDate.Split("/")(0) & "年" & meDate.Split("/")(1) & "月" & meDate.Split("/")(2) & "日"
                        rowKK("ReportTitle") = parReportTitle

                        rowKK("增減調整數") = Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))
                        rowKK("全年預算數") = Val(RptDT1.Rows(i)("預算金額").split(";")(0))  '全年分配數
                        rowKK("全年簽證數") = RptDT1.Rows(i)("會簽數") '全年簽證數
                        rowKK("全年可用數") = Val(rowKK("全年預算數") & "") + Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))  '全年可用數
                        rowKK("保留標餘款") = RptDT1.Rows(i)("標餘款")  '標餘款
                        rowKK("剩餘可用數") = rowKK("全年可用數") - rowKK("全年簽證數") - rowKK("保留標餘款") '剩餘可用數
                        rowKK("預算來源") = mBgtSourceName '預算來源
                        rowKK("承辦業務") = mAcvBizName
                        rowKK("支出性質") = mAccKindName
                        rowKK("計畫名稱") = mPlanName
                        rowKK("計畫名稱1") = mAcvPlanName1
                        rowKK("計畫名稱2") = mAcvPlanName2
                        rowKK("計畫名稱3") = mAcvPlanName3
                        rowKK("用途別科目") = mAcvOutlayName
                        rowKK("預算單位") = mBgtUnitName
                        rowKK("執行單位") = mExecUnitName
                        ' With parOrderFlag 1 the date comes from 簽證日期 when present, with acmMonth
                        ' and acmDay as the fallback. Any other value uses acmMonth and acmDay
                        ' directly.
                        Select Case parOrderFlag
                            Case "1"
                                rowKK("acmMonth") = RptDT.DefaultView(jj)("acmMonth")
                                rowKK("acmDay") = RptDT.DefaultView(jj)("acmDay")
                                If rs(jj).Item("簽證日期") & "" <> "" Then
                                    rowKK("acmMonth") = Format(rs(jj).Item("簽證日期"), "yyyy/MM/dd").Split("/")(1)
                                    rowKK("acmDay") = Format(rs(jj).Item("簽證日期"), "yyyy/MM/dd").Split("/")(2)
                                End If
                            Case Else
                                rowKK("acmMonth") = rs(jj)("acmMonth") ' 月 acmMonth
                                rowKK("acmDay") = rs(jj)("acmDay") ' 日 acmDay
                        End Select
                        ' 摘要 joins 結轉, the 承辦人 value in brackets, and the memo that GetMasterMemo
                        ' returns for the row's key.
                        rowKK("摘要") = rs(jj)("結轉") & "(" & rs(jj)("承辦人") & ")" & GetMasterMemo(rs(jj)("acmYear"), rs(jj)("acmNoPrv"), Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acmNo2") & ""), Val(rs(jj)("acpPayYear") & ""), Val(rs(jj)("acpPayNo") & ""), Val(rs(jj)("acpPayNo1") & ""), Nothing)
                        ' The detail 動支編號 appends acmNo1, acmNo2, acpPayNo and acpPayNo1 with
                        ' dashes, and Val turns blanks into 0. For 動支編號 X with values 2, 0, 5 and
                        ' 0 the cell reads X-2-0-5-0.
                        rowKK("動支編號") = rs(jj)("動支編號") & "-" & Val(rs(jj)("acmNo1") & "") & "-" & Val(rs(jj)("acmNo2") & "") & "-" & Val(rs(jj)("acpPayNo") & "") & "-" & Val(rs(jj)("acpPayNo1") & "") '動支編號
                        rowKK("簽證日期") = rs(jj)("簽證日期") & "" '簽證日期
                        rowKK("決標日期") = BaseBiz.WDateToCDate(rs(jj)("決標日期") & "") '決標日期
                        rowKK("廠商名稱") = rs(jj)("廠商") & "" '廠商
                        Dim dCDate As String
                        dCDate = "" '暫付日期
                        ' A 暫付日期 that is blank or not a date leaves the column empty instead of
                        ' being passed to WDateToCDate.
                        If rs(jj)("暫付日期") & "" <> "" Then
                            If IsDate(rs(jj)("暫付日期")) = True Then
                                dCDate = BaseBiz.WDateToCDate(rs(jj)("暫付日期") & "")
                            Else
                                dCDate = ""
                            End If
                        Else
                            dCDate = ""
                        End If

                        rowKK("暫付日期") = dCDate '暫付日期
                        rowKK("報支日期") = BaseBiz.WDateToCDate(rs(jj)("acpMarkDateP") & "") '報支日期
                        rowKK("實支日期") = BaseBiz.WDateToCDate(rs(jj)("實支日期") & "")
                        rowKK("實支金額1") = rs(jj)("實支金額") & "" '實支金額1
                        rowKK("暫付金額1") = rs(jj)("暫付金額") & "" '暫付金額1
                        rowKK("繳回金額") = Format(Val(rs(jj)("繳回款") & ""), "" & "#,##0;(#,##0);""") '繳回金額

                        ' Carried-over rows (non-empty 結轉) that have a 實支日期 add their 實支金額 to
                        ' PayedMoney when that date lies inside the pass range. A year part of
                        ' 1911 or less is shifted by 1911 first, so 113/3/1 becomes 2024/3/1 for
                        ' the comparison.
                        If rs(jj)("結轉") & "" <> "" And rs(jj)("實支日期") & "" <> "" Then
                            Dim sx1, sx2 As String
                            If msDate.Split("/")(0) > 1911 Then
                                sx1 = msDate
                                sx2 = meDate
                            Else
                                sx1 = (Val(msDate.Split("/")(0)) + 1911) & "/" & msDate.Split("/")(1) & "/" & msDate.Split("/")(2)
                                sx2 = (Val(meDate.Split("/")(0)) + 1911) & "/" & meDate.Split("/")(1) & "/" & meDate.Split("/")(2)
                            End If
                            If rs(jj)("實支日期") >= sx1 And rs(jj)("實支日期") <= sx2 Then
                                PayedMoney = PayedMoney + Val(rs(jj).Item("實支金額") & "")
                            End If
                        End If

                        ' ReportReNo starts as the row's 繳回號 and is reused below as a scratch
                        ' string for adjustment amounts.
                        Dim ReportReNo As String = rs(jj)("繳回號") & ""
                        rowKK("實支金額") = Format(Val(rs(jj)("實支金額") & ""), "" & "#,##0;(#,##0);""")

                        ' NowRecNo is the year:acmNo:acvNo:acmNo1:acvNo1 key of the current
                        ' commitment line and is set only in the Else branch. A match means this
                        ' row continues that line: its 簽證金額 is blanked and 簽證金額1 carries only the
                        ' adjustment.
                        If NowRecNo = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") Then
                            ' On the first continuation row, NowMNo records the index of the last
                            ' row in the output table at that moment. It keeps that value until a
                            ' new commitment line resets it to -1.
                            If NowMNo < 0 Then
                                NowMNo = TmpRptDT.Rows.Count - 1
                            End If
                            rowKK("簽證金額") = System.DBNull.Value
                            rowKK("簽證金額1") = vbLf & Format(Val(rs(jj).Item("調整數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("暫付金額") = ""
                            ' NowRcNo1 is the acmNo2:acvNo2 award key. A repeat of the same award
                            ' leaves 動支金額 null and 決標金額 empty; a new award computes its amount.
                            If NowRcNo1 = Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "") Then
                                rowKK("動支金額") = System.DBNull.Value
                                rowKK("決標金額") = "" '決標金額
                            Else
                                If PerformFlag = True Then '* 本年度執行
                                    rowKK("動支金額") = Format(Val(rs(jj).Item("實支金額") & ""), "" & "#,##0;(#,##0);""")
                                    NowTotalMoney = Val(rs(jj).Item("實支金額") & "")
                                Else
                                    ' When acmNo1 is 0 and CheckActMain1Data finds records for the
                                    ' commitment, no adjustment is subtracted. Otherwise the
                                    ' adjustment total down to the award level is fetched.
                                    ' NowTotalMoney is then 動支金額 minus that total: 5000 with an
                                    ' adjustment of 1200 gives 3800 after commas are stripped.
                                    If Val(rs(jj)("acmNo1") & "") = 0 And CheckActMain1Data(rs(jj)("acmYear"), rs(jj)("acmNo")) > 0 Then
                                        ReportReNo = ""
                                    Else
                                        ReportReNo = ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rs(jj)("acmYear"), rs(jj)("acmNo"), rs(jj)("acvNo"), Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acvNo1") & ""), Val(rs(jj)("acmNo2") & ""), Val(rs(jj)("acvNo2") & ""), , , , , , True)
                                    End If
                                    NowTotalMoney = Val(Replace(ReportReNo, ",", ""))
                                    NowTotalMoney = Val(rs(jj)("動支金額") & "") - NowTotalMoney
                                    ' If the row at NowMNo still shows no 動支金額, the amount is
                                    ' written there instead of on this row. The index check skips
                                    ' this when NowMNo no longer points inside the table.
                                    If NowMNo >= 0 AndAlso NowMNo <= TmpRptDT.Rows.Count - 1 Then
                                        If Val(Replace(TmpRptDT.Rows(NowMNo)("動支金額") & "", ",", "")) = 0 Then
                                            TmpRptDT.Rows(NowMNo)("動支金額") = Format(Val(rs(jj)("動支金額") & ""), "" & "#,##0;(#,##0);""")
                                        Else
                                            rowKK("動支金額") = Format(Val(rs(jj)("動支金額") & ""), "" & "#,##0;(#,##0);""")
                                        End If
                                    End If

                                End If
                                ' Award amount and vendor are shown only for rows with a positive
                                ' acmNo2.
                                If Val(rs(jj)("acmNo2") & "") > 0 Then
                                    rowKK("決標金額") = Format(Val(rs(jj)("決標金額") & ""), "" & "#,##0;(#,##0);""") '決標金額
                                    rowKK("廠商名稱") = rs(jj)("廠商") & "" '廠商
                                End If
                                NowRcNo1 = Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "")
                            End If

                            ' For PerformFlag rows, NowRcNo2 keys the payment line down to
                            ' acvSubNo. A repeat adds this row's 實支金額 into NowTotalMoney and sets
                            ' IsResultReport, so the row at NowSumRowNo is later rewritten with
                            ' the sum. A new key instead records the index the next added row will
                            ' take.
                            If PerformFlag = True Then
                                If NowRcNo2 = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") & ":" & Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "") & ":" & Val(rs(jj)("acpPayYear") & "") & ":" & Val(rs(jj)("acpPayNo") & "") & ":" & Val(rs(jj)("acvSubNo") & "") Then
                                    '在原來增加一筆顯示
                                    NowTotalMoney = NowTotalMoney + Val(rs(jj).Item("實支金額") & "")
                                    IsResultReport = True
                                Else
                                    NowRcNo2 = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") & ":" & Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "") & ":" & Val(rs(jj)("acpPayYear") & "") & ":" & Val(rs(jj)("acpPayNo") & "") & ":" & Val(rs(jj)("acvSubNo") & "")
                                    NowSumRowNo = TmpRptDT.Rows.Count
                                End If
                            End If

                            ' On the last row of the group, the pending sum is written into 簽證金額
                            ' and 動支金額 of the row at NowSumRowNo. The bound check skips this when
                            ' that row was never added.
                            If jj = rs.Count - 1 Then
                                If IsResultReport = True And TmpRptDT.Rows.Count > 0 And NowSumRowNo <= TmpRptDT.Rows.Count - 1 Then
                                    TmpRptDT.Rows(NowSumRowNo)("簽證金額") = NowTotalMoney
                                    TmpRptDT.Rows(NowSumRowNo)("動支金額") = NowTotalMoney
                                End If
                            End If
                        Else
                            ' A row that starts a new commitment line fetches its offset total
                            ' from GetOffSetTotal for the full key. That total is subtracted from
                            ' 簽證金額, 動支金額 and 暫付金額 below.
                            NowAccumSubMoney = GetOffSetTotal(Val(rs(jj)("acmYear") & ""), Val(rs(jj)("acmNo") & ""), Val(rs(jj)("acvNo") & ""), _
                                                              Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acvNo1") & ""), Val(rs(jj)("acmNo2") & ""), Val(rs(jj)("acvNo2") & ""), _
                                                              Val(rs(jj)("acpPayYear") & ""), Val(rs(jj)("acpPayNo") & ""), Val(rs(jj)("acvSubNo") & ""), Val(rs(jj)("acpPayNo1") & ""), Val(rs(jj)("acvSubNo1") & ""), mConn)
                            ' Before the new line starts, the previous view row is checked. If its
                            ' kind is above 11 and its PVMoney equals V1Money (or VMoney when
                            ' V1Money is not positive), the last output row's 動支餘額 becomes 0.
                            ' V1Money 0, VMoney 800, PVMoney 800 and kind 12 meet this test.
                            If jj > 0 Then
                                Dim ACMMONEY As Double = 0
                                If Val(RptDT.DefaultView(jj - 1)("V1Money") & "") > 0 Then
                                    ACMMONEY = Val(rs(jj - 1)("V1Money") & "")
                                Else
                                    ACMMONEY = Val(rs(jj - 1)("VMoney") & "")
                                End If
                                If Val(rs(jj - 1)("PVMoney") & "") = ACMMONEY And rs(jj - 1)("acvMoney_Kind") > 11 Then '大於11歲預算數
                                    If TmpRptDT.Rows.Count > 0 Then
                                        TmpRptDT.Rows(TmpRptDT.Rows.Count - 1)("動支餘額") = 0
                                    End If
                                End If
                            End If
                            ' Any payment sum pending from the previous line is written out before
                            ' the running keys are reset for this one.
                            If IsResultReport = True And TmpRptDT.Rows.Count > 0 And NowSumRowNo <= TmpRptDT.Rows.Count - 1 Then
                                TmpRptDT.Rows(NowSumRowNo)("簽證金額") = NowTotalMoney
                                TmpRptDT.Rows(NowSumRowNo)("動支金額") = NowTotalMoney
                            End If

                            IsResultReport = False
                            ' The keys restart from this row. NowSumRowNo is the index this row
                            ' will take if it is added, NowMNo waits for a continuation row, and
                            ' NowRcNo1 holds this row's award.
                            NowRcNo2 = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") & ":" & Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "") & ":" & Val(rs(jj)("acpPayYear") & "") & ":" & Val(rs(jj)("acpPayNo") & "") & ":" & Val(rs(jj)("acvSubNo") & "")
                            NowSumRowNo = TmpRptDT.Rows.Count
                            NowMNo = -1
                            NowRcNo1 = Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "")
                            ' PerformFlag lines show 實支金額 as both the visa amount and the
                            ' commitment amount, and 簽證金額1 adds 調整數 as its second line.
                            If PerformFlag = True Then
                                rowKK("簽證金額") = Trim(Format(Val(rs(jj).Item("實支金額") & ""), "" & "#,##0;(#,##0);"""))
                                rowKK("簽證金額1") = Trim(Format(Val(rs(jj).Item("實支金額") & ""), "" & "#,##0;(#,##0);""")) & vbLf & Format(Val(rs(jj).Item("調整數") & ""), "" & "#,##0;(#,##0);""")
                                rowKK("動支金額") = Format(Val(rs(jj).Item("實支金額") & ""), "" & "#,##0;(#,##0);""")
                                NowTotalMoney = Val(rs(jj).Item("實支金額") & "")
                            Else
                                ' ReportReNo is the formatted adjustment total down to the award
                                ' level, and ReportReMoney is the numeric total down to acmNo1 and
                                ' acvNo1. Both stay empty or 0 when acmNo1 is 0 and
                                ' CheckActMain1Data finds records.
                                Dim ReportReMoney As Double = 0
                                If Val(rs(jj)("acmNo1") & "") = 0 And CheckActMain1Data(rs(jj)("acmYear"), rs(jj)("acmNo")) > 0 Then
                                    ReportReNo = ""
                                Else
                                    ReportReNo = Format(ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rs(jj)("acmYear"), rs(jj)("acmNo"), rs(jj)("acvNo"), Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acvNo1") & ""), Val(rs(jj)("acmNo2") & ""), Val(rs(jj)("acvNo2") & ""), , , , , , True, mConn), "" & "#,##0;(#,##0);""")
                                    ReportReMoney = ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rs(jj)("acmYear"), rs(jj)("acmNo"), rs(jj)("acvNo"), Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acvNo1") & ""), , , , , , , , True, mConn)
                                End If
                                ' The visa amount is net of adjustment and offset: 簽證金額 10000,
                                ' ReportReMoney 1500 and an offset of 500 give 8,000.
                                rowKK("簽證金額") = Trim(Format((Val(rs(jj).Item("簽證金額") & "") - Val(ReportReMoney) - NowAccumSubMoney), "" & "#,##0;(#,##0);"""))
                                ' Kind 1 with ResFlag 2 and a found actMain1 record shows, as the
                                ' second line, the negated adjustment total at commitment level
                                ' (year, acmNo, acvNo). Other rows show negated ReportReMoney, so
                                ' 1500 appears as (1,500).
                                If ActMain1No > 0 AndAlso rs(jj)("acvMoney_Kind") = "1" AndAlso rs(jj)("acvMoney_ResFlag") = "2" Then
                                    rowKK("簽證金額1") = Format(Val(rs(jj).Item("簽證金額") & ""), "" & "#,##0;(#,##0);""") + vbLf + Format(ReportFun.GetSumAdjustMoney(EDateStr, Nothing, rs(jj)("acmYear"), rs(jj)("acmNo"), rs(jj)("acvNo"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, mConn) * (-1), "" & "#,##0;(#,##0);""")
                                Else
                                    rowKK("簽證金額1") = Format(Val(rs(jj).Item("簽證金額") & ""), "" & "#,##0;(#,##0);""") + vbLf + Format(Val(ReportReMoney & "") * (-1), "" & "#,##0;(#,##0);""")
                                End If

                                ' 動支金額 is net of the award-level adjustment and the offset: 9000
                                ' minus 1,200 minus 500 gives 7,300. An empty ReportReNo counts as
                                ' 0 through Val.
                                NowTotalMoney = Val(Replace(ReportReNo, ",", ""))
                                Dim allMoney As Double = Val(rs(jj).Item("動支金額") & "")
                                NowTotalMoney = allMoney - NowTotalMoney - NowAccumSubMoney
                                rowKK("動支金額") = Format(NowTotalMoney, "" & "#,##0;(#,##0);""")
                            End If
                            If Val(rs(jj)("acmNo2") & "") > 0 Then
                                rowKK("決標金額") = Format(Val(rs(jj)("決標金額") & ""), "" & "#,##0;(#,##0);""") '決標金額
                                rowKK("廠商名稱") = rs(jj)("廠商") & "" '廠商
                            End If
                            ' 決標日期 gets the row's 標餘款 as a second line after a line feed.
                            ReportReNo = Format(Val(rs(jj)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("決標日期") = rowKK("決標日期") & vbLf & ReportReNo ' 保留標餘款

                            NowRecNo = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "")
                        End If

                        ReportReNo = Format(Val(rs(jj)("轉正數") & "") * (-1), "" & "#,##0;(#,##0);""")

                        rowKK("轉正日期") = rs(jj)("轉正日期") & ""
                        ' 轉正日期 and 轉正金額 are copied as text from the row, with 轉正金額 taken from
                        ' PV1Money.
                        rowKK("轉正金額") = rs(jj)("PV1Money") & ""

                        ' 暫付金額 keeps its raw value only for PerformFlag rows of kind above 11.
                        ' Every other row subtracts NowAccumSubMoney, which is 0 on continuation
                        ' rows.
                        If PerformFlag = True And rs(jj)("acvMoney_Kind") > 11 Then '大於11歲預算數
                            rowKK("暫付金額") = Format(Val(rs(jj)("暫付金額") & ""), "" & "#,##0;(#,##0);""")
                        Else
                            If PerformFlag = True Then
                                Dim TmpMoney As String = Val(rs(jj)("暫付金額") & "")
                                TmpMoney = TmpMoney - NowAccumSubMoney
                                rowKK("暫付金額") = Format(Val((TmpMoney) & ""), "" & "#,##0;(#,##0);""")
                            Else
                                Dim TmpMoney As String = Val(rs(jj)("暫付金額") & "")
                                TmpMoney = TmpMoney - NowAccumSubMoney
                                rowKK("暫付金額") = Format(Val((TmpMoney) & ""), "" & "#,##0;(#,##0);""")
                            End If
                        End If
                        ' NowRecNo2 keys the award line as
                        ' year:acmNo:acvNo:acmNo1:acvNo1:acmNo2:acvNo2. For rows of kind 11 or
                        ' more, acvMoney is summed into NowTotalPlanMoney across the line. Each
                        ' repeat also clears the previous row's 動支餘額, so only the latest row of
                        ' the line shows a balance.
                        If NowRecNo2 = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") & ":" & Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "") Then
                            If rs(jj)("acvMoney_Kind") >= 11 Then
                                NowTotalPlanMoney = NowTotalPlanMoney + Val(rs(jj)("acvMoney") & "")
                            End If
                            If Not PrevRowKK Is Nothing Then
                                PrevRowKK("動支餘額") = "" '動支餘額
                            End If
                            PrevRowKK = rowKK
                        Else
                            ' A new award line restarts NowTotalPlanMoney from this row's acvMoney
                            ' for kind 11 or more, and from 0 otherwise.
                            PrevRowKK = rowKK
                            If rs(jj)("acvMoney_Kind") >= 11 Then
                                NowTotalPlanMoney = Val(rs(jj)("acvMoney") & "")
                            Else
                                NowTotalPlanMoney = 0
                            End If
                            NowRecNo2 = Val(rs(jj)("acmYear") & "") & ":" & Val(rs(jj)("acmNo") & "") & ":" & Val(rs(jj)("acvNo") & "") & ":" & Val(rs(jj)("acmNo1") & "") & ":" & Val(rs(jj)("acvNo1") & "") & ":" & Val(rs(jj)("acmNo2") & "") & ":" & Val(rs(jj)("acvNo2") & "")
                        End If
                        ' 動支餘額 is NowTotalMoney minus NowTotalPlanMoney; 7300 - 2000 gives 5,300.
                        ' PerformFlag rows of kind 11 or less also subtract GetOffSetTotal. Kind
                        ' 11 is summed into NowTotalPlanMoney above but falls outside the first
                        ' branch here, which needs kind above 11.
                        If PerformFlag = True And rs(jj)("acvMoney_Kind") > 11 Then
                            rowKK("動支餘額") = Format(Val(NowTotalMoney) - NowTotalPlanMoney, "" & "#,##0;(#,##0);""")
                        Else
                            If PerformFlag = True Then
                                rowKK("動支餘額") = Format(Val(NowTotalMoney) - NowTotalPlanMoney - GetOffSetTotal(Val(rs(jj)("acmYear") & ""), Val(rs(jj)("acmNo") & ""), Val(rs(jj)("acvNo") & ""), Val(rs(jj)("acmNo1") & ""), Val(rs(jj)("acvNo1") & ""), Val(rs(jj)("acmNo2") & ""), Val(rs(jj)("acvNo2") & ""), Val(rs(jj)("acpPayYear") & ""), Val(rs(jj)("acpPayNo") & ""), Val(rs(jj)("acvSubNo") & ""), Val(rs(jj)("acpPayNo1") & ""), Val(rs(jj)("acvSubNo1") & ""), mConn), "" & "#,##0;(#,##0);""")
                            Else
                                rowKK("動支餘額") = Format(Val(NowTotalMoney) - NowTotalPlanMoney, "" & "#,##0;(#,##0);""")
                            End If
                        End If
                        ' With ChkV2ResFlag False, rows without 結轉 are always kept, and
                        ' carried-over rows are kept when their balance is not zero. Carried-over
                        ' rows with a zero balance go through the date rules below. With
                        ' ChkV2ResFlag True, only rows with a positive 標餘款 are kept.
                        If ChkV2ResFlag = False Then
                            If rs(jj)("結轉") & "" = "" Then
                                TmpRptDT.Rows.Add(rowKK)
                            Else
                                If Val(NowTotalMoney) - NowTotalPlanMoney = 0 Then
                                    Dim dCxDate As String = ""
                                    ' When a continuation row was seen (NowMNo set), a
                                    ' zero-balance carried-over line uses the row's 實支日期, else its
                                    ' 暫付日期. With neither date, output rows from the end back to
                                    ' NowMNo are deleted. Rows added to a table and then deleted
                                    ' are removed at once, so the loop runs downward to keep the
                                    ' remaining indexes valid.
                                    If NowMNo > -1 Then
                                        If rs(jj)("實支日期") & "" <> "" Then
                                            dCxDate = Format(rs(jj)("實支日期"), "yyyy/MM/dd")
                                        Else
                                            If rs(jj)("暫付日期") & "" <> "" Then
                                                dCxDate = Format(rs(jj)("暫付日期"), "yyyy/MM/dd")
                                            Else
                                                dCxDate = ""
                                            End If
                                        End If
                                        If dCxDate = "" Then
                                            For ii = TmpRptDT.Rows.Count - 1 To NowMNo Step -1
                                                TmpRptDT.Rows(ii).Delete()
                                            Next
                                        Else
                                            ' If the row's date is before the date StrToDate
                                            ' returns for msDate, the line's rows are removed when
                                            ' their first 實支日期 line also falls before it; rows
                                            ' with a blank first line stay. A date on or after
                                            ' that start keeps this row.
                                            Dim sD1 As String = ToolsFun.WebDateFun.StrToDate(msDate, 1)
                                            If CDate(sD1) > CDate(dCxDate) Then
                                                Dim PayDate As String
                                                For ii = TmpRptDT.Rows.Count - 1 To NowMNo Step -1
                                                    PayDate = TmpRptDT.Rows(ii)("實支日期").ToString.Split(vbLf)(0)
                                                    If PayDate <> "" Then
                                                        PayDate = ToolsFun.WebDateFun.StrToDate(PayDate)
                                                        If CDate(sD1) > CDate(PayDate) Then
                                                            TmpRptDT.Rows(ii).Delete()
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                TmpRptDT.Rows.Add(rowKK)
                                            End If
                                        End If
                                    Else
                                        ' EndsWith looks for one of these month/day patterns
                                        ' after the year part of msDate, a January 1 start. A
                                        ' match keeps the row.
                                        If msDate.EndsWith("/01/01") OrElse msDate.EndsWith("/1/1") OrElse msDate.EndsWith("/1/01") OrElse msDate.EndsWith("/01/1") Then
                                            TmpRptDT.Rows.Add(rowKK)
                                        Else
                                            ' Without a January 1 start, a zero-balance
                                            ' carried-over row with no continuation is kept in
                                            ' three cases: the view's own 動支餘額 is positive, the
                                            ' row has no 實支 or 暫付 date, or that date is before the
                                            ' pass end as converted by StrToDate. Otherwise it is
                                            ' dropped.
                                            If Val(rs(jj)("動支餘額") & "") > 0 Then
                                                TmpRptDT.Rows.Add(rowKK)
                                            Else
                                                If rs(jj)("實支日期") & "" <> "" Then
                                                    dCxDate = Format(rs(jj)("實支日期"), "yyyy/MM/dd")
                                                Else
                                                    If rs(jj)("暫付日期") & "" <> "" Then
                                                        dCxDate = Format(rs(jj)("暫付日期"), "yyyy/MM/dd")
                                                    Else
                                                        dCxDate = ""
                                                    End If
                                                End If
                                                If dCxDate = "" Then
                                                    TmpRptDT.Rows.Add(rowKK)
                                                Else
                                                    If CDate(dCxDate) < CDate(StrToDate(meDate, 31)) Then
                                                        TmpRptDT.Rows.Add(rowKK)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    TmpRptDT.Rows.Add(rowKK)
                                End If
                            End If
                        Else
                            If Val(rs(jj)("標餘款") & "") > 0 Then TmpRptDT.Rows.Add(rowKK)
                        End If

                        ' After the last detail row, a second group query supplies the cumulative
                        ' figures, restricted to this group's resolved codes and to meDate's
                        ' month. Its first row is read, so the query must return at least one row.
                        If jj = RptDT.DefaultView.Count - 1 Then
                            Dim RptDT2 As DataTable
                            RptDT2 = ReportFun.GetPayGroupDT(Nothing, meDate, Nothing, atoi(acmYear), Nothing, atoi(mAcvOutlayYear), mBgtSourceCode, mAccKind, mBgtUnitNo, mExecUnitNo, mAcvBizCode, mAcvPlanCode, mAcvOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing, CInt(meDate.Split("/")(1)), -1, Filter, True, True, True, True, True, 1, Nothing, 3, 0, False, parAccNoFlag, "-1", sPayedNoTmpTable, mConn, , False, parPassMod)

                            rowKK = TmpRptDT.NewRow
                            rowKK("DataGroupNo") = Format(GroupNo, "00#")
                            ' DataNo jj + 2 sorts the cumulative row after the last detail row,
                            ' whose DataNo is jj.
                            rowKK("DataNo") = jj + 2
                            rowKK("DataDate") = "中華民國" & msDate.Split("/")(0) & "年" & msDate.Split("/")(1) & "月" & msDate.Split("/")(2) & "日  至 " & meDate.Split("/")(0) & "年" & meDate.Split("/")(1) & "月" & meDate.Split("/")(2) & "日"
                            rowKK("增減調整數") = Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))
                            rowKK("全年預算數") = Val(RptDT1.Rows(i)("預算金額").split(";")(0))  '全年分配數
                            rowKK("全年簽證數") = RptDT1.Rows(i)("會簽數") '全年簽證數
                            rowKK("全年可用數") = Val(rowKK("全年預算數") & "") + Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))  '全年可用數
                            rowKK("保留標餘款") = RptDT1.Rows(i)("標餘款")  '標餘款
                            rowKK("剩餘可用數") = rowKK("全年可用數") - rowKK("全年簽證數") - rowKK("保留標餘款") '剩餘可用數
                            rowKK("預算來源") = mBgtSourceName '預算來源
                            rowKK("承辦業務") = mAcvBizName
                            rowKK("支出性質") = mAccKindName
                            rowKK("計畫名稱") = mPlanName
                            rowKK("計畫名稱1") = mAcvPlanName1
                            rowKK("計畫名稱2") = mAcvPlanName2
                            rowKK("計畫名稱3") = mAcvPlanName3
                            rowKK("用途別科目") = mAcvOutlayName
                            rowKK("預算單位") = mBgtUnitName
                            ' The month label is used when the pass covers exactly one whole
                            ' month: same year and month, start day 1, and end day equal to the
                            ' month length with the year shifted by 1911. 113/2/1 to 113/2/29 gets
                            ' the month label; 113/2/1 to 113/2/28 gets the period label.
                            If Val(msDate.Split("/")(0)) = Val(meDate.Split("/")(0)) And Val(msDate.Split("/")(1)) = Val(meDate.Split("/")(1)) And Val(msDate.Split("/")(2)) = 1 And Val(meDate.Split("/")(2)) = System.DateTime.DaysInMonth((CType(meDate.Split("/")(0), Integer) + 1911), CType(meDate.Split("/")(1), Integer)) Then
                                rowKK("摘要") = "        截至本月止累計數 "
                            Else
                                rowKK("摘要") = "        截至本期間止累計數 "
                            End If

                            ' The cumulative row reuses detail columns for totals: 動支編號 holds
                            ' 累計分配數, 決標日期 holds 標餘款, 暫付日期 holds 累計分配數 - 標餘款 - 會簽數, and 實支日期 holds
                            ' 繳回款. With 累計分配數 5000, 標餘款 300 and 會簽數 3000, 暫付日期 shows 1,700.
                            rowKK("動支編號") = Format(Val(RptDT2.Rows(0)("累計分配數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("簽證金額") = Format(Val(RptDT2.Rows(0)("會簽數") & "") + Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("決標日期") = Format(Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("決標金額") = Format(Val(RptDT2.Rows(0)("決標數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("動支金額") = Format(Val(RptDT2.Rows(0)("會簽數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("暫付日期") = Format(Val(RptDT2.Rows(0)("累計分配數") & "") - Val(RptDT2.Rows(0)("標餘款") & "") - Val(RptDT2.Rows(0)("會簽數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("暫付金額") = Format(Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("實支日期") = Format(Val(RptDT2.Rows(0)("繳回款") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("實支金額") = Format(Val(RptDT2.Rows(0)("實支數") & ""), "" & "#,##0;(#,##0);""") & " "
                            ' 動支餘額 here is 會簽數 - 實支數 - 暫付數, so 3000 - 2000 - 400 gives 600.
                            rowKK("動支餘額") = Format(Val(RptDT2.Rows(0)("會簽數") & "") - Val(RptDT2.Rows(0)("實支數") & "") - Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("暫付金額1") = Format(Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("實支金額1") = Format(Val(RptDT2.Rows(0)("實支數") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("繳回金額") = Format(Val(RptDT2.Rows(0)("繳回款") & ""), "" & "#,##0;(#,##0);""")
                            rowKK("簽證金額1") = Format(Val(RptDT2.Rows(0)("會簽數") & "") + Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                            TmpRptDT.Rows.Add(rowKK)
                        End If
                    Next
                Else
                    ' *no data
                    rowKK = TmpRptDT.NewRow
                    ' A group with no matching detail rows still takes a group number and outputs
                    ' a single cumulative row with DataNo 2.
                    GroupNo = GroupNo + 1
                    Dim RptDT2 As DataTable
                    ' The codes passed are those resolved for this group in the slot loop or set
                    ' from fixed filters.
                    RptDT2 = ReportFun.GetPayGroupDT(Nothing, meDate, Nothing, atoi(acmYear), Nothing, atoi(mAcvOutlayYear), mBgtSourceCode, mAccKind, mBgtUnitNo, mExecUnitNo, mAcvBizCode, mAcvPlanCode, mAcvOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Nothing, Nothing, Nothing, 2, Nothing, Nothing, CInt(meDate.Split("/")(1)), -1, Filter, True, True, True, True, True, 1, Nothing, 3, 0, False, parAccNoFlag, "-1", sPayedNoTmpTable, mConn, , False, parPassMod)
                    rowKK = TmpRptDT.NewRow

                    rowKK("DataGroupNo") = Format(GroupNo, "00#")
                    rowKK("DataNo") = 2
                    rowKK("DataDate") = "中華民國" & msDate.Split("/")(0) & "年" & msDate.Split("/")(1) & "月" & msDate.Split("/")(2) & "日  至 " & meDate.Split("/")(0) & "年" & meDate.Split("/")(1) & "月" & meDate.Split("/")(2) & "日"
                    rowKK("ReportTitle") = parReportTitle
                    rowKK("增減調整數") = Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))
                    rowKK("全年預算數") = Val(RptDT1.Rows(i)("預算金額").split(";")(0))  '全年分配數
                    rowKK("全年簽證數") = RptDT1.Rows(i)("會簽數") '全年簽證數
                    rowKK("全年可用數") = Val(rowKK("全年預算數") & "") + Val(RptDT1.Rows(i)("預算金額").split(";")(1)) + Val(RptDT1.Rows(i)("預算金額").split(";")(2))  '全年可用數
                    rowKK("保留標餘款") = RptDT1.Rows(i)("標餘款")  '標餘款
                    rowKK("剩餘可用數") = rowKK("全年可用數") - rowKK("全年簽證數") - rowKK("保留標餘款") '剩餘可用數
                    rowKK("預算來源") = mBgtSourceName '預算來源
                    rowKK("承辦業務") = mAcvBizName
                    rowKK("支出性質") = mAccKindName
                    rowKK("計畫名稱") = mPlanName
                    rowKK("計畫名稱1") = mAcvPlanName1
                    rowKK("計畫名稱2") = mAcvPlanName2
                    rowKK("計畫名稱3") = mAcvPlanName3
                    rowKK("用途別科目") = mAcvOutlayName
                    rowKK("預算單位") = mBgtUnitName
                    If Val(msDate.Split("/")(0)) = Val(meDate.Split("/")(0)) And Val(msDate.Split("/")(1)) = Val(meDate.Split("/")(1)) And Val(msDate.Split("/")(2)) = 1 And Val(meDate.Split("/")(2)) = System.DateTime.DaysInMonth((CType(meDate.Split("/")(0), Integer) + 1911), CType(meDate.Split("/")(1), Integer)) Then
                        rowKK("摘要") = "        截至本月止累計數 "
                    Else
                        rowKK("摘要") = "        截至本期間止累計數 "
                    End If
                    rowKK("動支編號") = Format(Val(RptDT2.Rows(0)("累計分配數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("簽證金額") = Format(Val(RptDT2.Rows(0)("會簽數") & "") + Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("決標日期") = Format(Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("決標金額") = Format(Val(RptDT2.Rows(0)("決標數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("動支金額") = Format(Val(RptDT2.Rows(0)("會簽數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("暫付日期") = Format(Val(RptDT2.Rows(0)("累計分配數") & "") - Val(RptDT2.Rows(0)("標餘款") & "") - Val(RptDT2.Rows(0)("會簽數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("暫付金額") = Format(Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("實支日期") = Format(Val(RptDT2.Rows(0)("繳回款") & ""), "" & "#,##0;(#,##0);""")

                    rowKK("暫付金額1") = Format(Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("實支金額1") = Format(Val(RptDT2.Rows(0)("實支數") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("繳回金額") = Format(Val(RptDT2.Rows(0)("繳回款") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("簽證金額1") = Format(Val(RptDT2.Rows(0)("會簽數") & "") + Val(RptDT2.Rows(0)("標餘款") & ""), "" & "#,##0;(#,##0);""")
                    rowKK("實支金額") = Format(Val(RptDT2.Rows(0)("實支數") & ""), "" & "#,##0;(#,##0);""") & " "
                    rowKK("動支餘額") = Format(Val(RptDT2.Rows(0)("會簽數") & "") - Val(RptDT2.Rows(0)("實支數") & "") - Val(RptDT2.Rows(0)("暫付數") & ""), "" & "#,##0;(#,##0);""")

                    TmpRptDT.Rows.Add(rowKK)
                End If
                ' Releasing rs leaves RptDT.DefaultView as it is; the next group replaces its
                ' filter and sort.
                rs = Nothing
            Next
        Next
            ' The returned table is the same object as TmpRptDT, built up across all month passes
            ' and groups.
            ReportDataTable = TmpRptDT
            TmpRptDT.Dispose()
            Return ReportDataTable
        Catch ex As Exception
            ' Throw rethrows the original exception with its stack trace intact, and the Finally
            ' block still runs.
            Throw
        Finally
            CloseConn(mConn)
            OnlyRunCheck(RunFlag, "_OnlyRunCheck_", True)
        End Try
    End Function

#End Region '動支控制備查簿組式



End Class
