' Builds a budget execution detail report as a DataTable of text columns, one month slice at a
' time. For each slice it prepares pay-detail data on one shared SqlConnection, reads grouped
' budget figures with GetPayGroupDT and ledger rows with GetPayBookDT, then narrows the ledger
' view to each group in turn. Each group gives its detail rows, which are kept or dropped by
' carry-over and balance rules, and then one cumulative total row from a second GetPayGroupDT
' call. Running keys and row indexes carry state from one ledger row to the next, so the view's
' sort order must hold.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports System.Web.HttpContext
Imports DB.Base.BIZ
Imports System.Math
Imports DB.LSBAct.DAT
Imports DB.LSBAct.DAT.ReportFun
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports System.Web
Imports ComponentArt.Web.UI
Imports ToolsFun.WebScriptFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebObjectFun
Imports ExcelHelper
Imports ToolsFun
Imports DB.LSBAct.BIZ

Partial Public Class ReportsClass

    '100年橫式v3
    Public Shared Function ShowRpt100V3(Optional GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing _
                                        , Optional ByVal SDateStr As String = Nothing _
                                        , Optional ByVal acmYear As Integer = 0 _
                                        , Optional ByVal acmTeaCode As String = Nothing _
                                        , Optional ByVal acvOutlayYear As Integer = Nothing _
                                        , Optional ByVal acvBgtSourceCode As String = Nothing _
                                        , Optional ByVal acvAccKind As String = Nothing _
                                        , Optional ByVal acmBgtUnitNo As String = Nothing _
                                        , Optional ByVal acmWorkUnitNo As String = Nothing _
                                        , Optional ByVal acvBizCode As String = Nothing _
                                        , Optional ByVal plnPlanCode As String = Nothing _
                                        , Optional ByVal oulOutlayCode As String = Nothing _
                                        , Optional ByVal acmWorkUserNo As String = Nothing _
                                        , Optional ByVal acmMemo As String = Nothing _
                                        , Optional ByVal acmPayName As String = Nothing _
                                        , Optional ByVal acmWordNum As String = Nothing _
                                        , Optional ByVal acmProdCaseNum As String = Nothing _
                                        , Optional ByVal ChkV2Flag As Boolean = False _
                                        , Optional ByVal ChkV2ResFlag As Boolean = False _
                                        , Optional ByVal ChkPrePayFlag As Boolean = False _
                                        , Optional ByVal ChkNoFinalFlag As Boolean = False _
                                        , Optional ByVal SelectField As String = Nothing _
                                        , Optional ByVal plnLevel As String = Nothing _
                                        , Optional ByVal oulLevel As String = Nothing _
                                        , Optional ByVal OtherFieldKind As Integer = 0 _
                                        , Optional ByRef SQL As String = Nothing _
                                        , Optional ByRef Params As IDataParameterCollection = Nothing _
                                        , Optional ByVal parEMonth As Integer = -1 _
                                        , Optional ByVal parSMonth As Integer = -1 _
                                        , Optional ByVal Filter As String = Nothing _
                                        , Optional ByVal UserRes1Flag As Boolean = True _
                                        , Optional ByVal Kind1Res2_3_11Flag As Boolean = True _
                                        , Optional ByVal Kind2Res3_11Flag As Boolean = True _
                                        , Optional ByVal Kind3Res11Flag As Boolean = True _
                                        , Optional ByVal Kind11Res12Flag As Boolean = True _
                                        , Optional ByVal ShowLevelFlag As Integer = 1 _
                                        , Optional ByVal GroupFilter As String = Nothing _
                                        , Optional ByVal SubPlanLevel As Integer = 3 _
                                        , Optional ByVal TopCnt As Integer = 0 _
                                        , Optional ByVal SDateChkMarkFlag As Boolean = False _
                                        , Optional ByVal parMonthFlag As Boolean = False _
                                        , Optional ByVal parDownloadFlag As Boolean = True _
                                        , Optional ByVal parAccNoFlag As String = "0" _
                                        , Optional ByVal parBgtKind As String = "-1" _
                                        , Optional ByVal parReloadFlag As Boolean = False _
                                        ) As DataTable
        ' OnlyRunCheck is called here before any work, again before each data stage and for each
        ' group, and last from the Finally block with True as its third argument. The date parsing
        ' below runs before the Try. A failure there, such as a Nothing EDateStr reaching Split,
        ' throws before the connection exists, so neither CloseConn nor that final call runs.
        OnlyRunCheck()
        ' DataGroupNo is declared once for the whole call and is only ever incremented, so group
        ' numbers run on across month slices: if the first month gives groups 001 to 003, the next
        ' month's first group is 004.
        Dim i, j, SMonth, EMonth, DataGroupNo As Integer
        Dim PayBookDT As DataTable
        Dim V2Str As String
        Dim DataRow As DataRow
        Dim acvBgtSourceName, acvAccKindName, acmWorkUnitName, acmBgtUnitName, acvBizName, plnPlanName, oulOutlayName As String
        Dim acvBgtSourceNo, acvAccKindNo, acmWorkUnitNo1, acmBgtUnitNo1, acvBizCode1, plnPlanCode1, oulOutlayCode1 As String
        Dim acvOutlayYear1 As String
        Dim plnPlanName1, plnPlanName2, plnPlanName3 As String
        ' DataDT is the table handed back to the caller. Every column is added by name only, so
        ' each is a String column. Amounts are stored as text, most already formatted with
        ' thousands separators, and several cells hold two values joined by a line feed.
        Dim DataDT As New DataTable
        ' AllID is filled only on detail rows, with acmNo:acvNo:acmNo1:acvNo1:acmNo2 of the ledger
        ' row; total rows leave it empty.
        DataDT.Columns.Add("AllID")
        DataDT.Columns.Add("DataDate")

        DataDT.Columns.Add("acvOutlayYear")
        DataDT.Columns.Add("acvBgtSourceCode")
        DataDT.Columns.Add("acvAccKind")
        DataDT.Columns.Add("acmBgtUnitNo")
        DataDT.Columns.Add("acvBizCode")
        DataDT.Columns.Add("plnPlanCode")
        DataDT.Columns.Add("oulOutlayCode")


        ' DataGroupNo holds the group counter as padded text. DataNo holds the row's position: the
        ' view index j for detail rows, one more than the last index plus one for the group's
        ' total row, and 2 when the group has no ledger rows.
        DataDT.Columns.Add("DataGroupNo")
        DataDT.Columns.Add("DataNo")

        ' These six summary columns are copied from the group's PayGroupDT row onto every row of
        ' the group, total row included, so each printed group carries its own budget header.
        DataDT.Columns.Add("全年預算數")
        DataDT.Columns.Add("增減調整數")
        DataDT.Columns.Add("全年可用數")
        DataDT.Columns.Add("全年簽證數")
        DataDT.Columns.Add("保留標餘款")
        DataDT.Columns.Add("剩餘可用數")

        ' The name columns hold the names looked up for the group's dimensions, or 全部 when the
        ' group's key value for that level is empty.
        DataDT.Columns.Add("預算來源")
        DataDT.Columns.Add("承辦業務")
        DataDT.Columns.Add("支出性質")
        DataDT.Columns.Add("計畫名稱")
        DataDT.Columns.Add("用途別科目")
        DataDT.Columns.Add("預算單位")
        DataDT.Columns.Add("執行單位")


        ' On detail rows several of these hold two lines: 暫付日期 is a date plus a full-width space,
        ' 實支日期 is a date plus the returned amount, 實支金額 is an amount plus 繳回號, 決標金額 is an amount
        ' plus 廠商, and 決標日期 gets the 標餘款 on new-commitment rows. Total rows reuse the same columns
        ' for cumulative amounts.
        DataDT.Columns.Add("acmMonth")
        DataDT.Columns.Add("acmDay")
        DataDT.Columns.Add("摘要")
        DataDT.Columns.Add("動支編號")
        DataDT.Columns.Add("簽證金額")
        DataDT.Columns.Add("決標日期")
        DataDT.Columns.Add("決標金額")
        DataDT.Columns.Add("動支金額")

        DataDT.Columns.Add("暫付日期")
        DataDT.Columns.Add("暫付金額")

        DataDT.Columns.Add("實支日期")
        DataDT.Columns.Add("實支金額")
        DataDT.Columns.Add("動支餘額")

        ' 計畫名稱1 to 計畫名稱3 take the second to fourth rows of the plan lookup; 計畫名稱 takes the first,
        ' with the year prefix when one applies.
        DataDT.Columns.Add("計畫名稱1")
        DataDT.Columns.Add("計畫名稱2")
        DataDT.Columns.Add("計畫名稱3")
        DataDT.Columns.Add("acpPayNo")

        ' These four columns are set only on total rows, as plain formatted amounts without the
        ' second line that some detail columns carry.
        DataDT.Columns.Add("暫付金額1")
        DataDT.Columns.Add("實支金額1")
        DataDT.Columns.Add("繳回金額")
        DataDT.Columns.Add("簽證金額1")
        Dim DataNewRow As DataRow


        Dim DateParts As Array
        Dim layer As Integer
        Dim lastLayer As Integer

        ' totFenBeiNum is declared outside all loops and carries the current commitment's or
        ' payment's running amount from one ledger row to the next. Rows that start a commitment
        ' or an award set it, and repeated payment rows add to it.
        Dim totFenBeiNum As Double
        Dim TotMoney As Double = 0
        ''分別取得每月 DataList

        If parMonthFlag = True Then
            ' A date with at least three slash parts, such as 112/03/15, splits to UBound 2, and
            ' its middle part 03 becomes month 3 through implicit conversion. Any other text goes
            ' to Month, which needs a date string the current culture can convert.
            DateParts = SDateStr.Split("/")
            If UBound(DateParts, 1) > 1 Then
                SMonth = SDateStr.Split("/")(1)
            Else
                SMonth = Month(SDateStr)
            End If

            DateParts = EDateStr.Split("/")
            If UBound(DateParts, 1) > 1 Then
                EMonth = EDateStr.Split("/")(1)
            Else
                EMonth = Month(EDateStr)
            End If
        Else
            ' Without parMonthFlag, a three-part EDateStr sets both SMonth and EMonth to its
            ' month. The month loop then makes one pass, and that pass uses the full SDateStr to
            ' EDateStr range as its slice.
            DateParts = EDateStr.Split("/")
            If UBound(DateParts, 1) > 1 Then
                SMonth = EDateStr.Split("/")(1)
                EMonth = EDateStr.Split("/")(1)
            Else
                EMonth = Month(EDateStr)
                EMonth = Month(EDateStr)
            End If
        End If

        ' One connection serves every lookup and helper call below. It is opened before the Try
        ' and closed by CloseConn in the Finally block, whether the report succeeds or fails.
        Dim myConn As SqlConnection
        myConn = NewConn(Nothing, Nothing)
        myConn.Open()
        Try
        Dim DetailAry() As String
        ' Each pass handles one month slice: it prepares its own data, groups and ledger view, and
        ' appends its rows to the same DataDT. If SMonth is greater than EMonth the loop body
        ' never runs and a table with no rows is returned.
        For m As Integer = SMonth To EMonth

            Dim TmpDate(1), TmpStr, TmpStr1, TmpStr2, TmpTable1, TmpTable2 As String

            Dim PayGroupDT As DataTable


            ' In month mode the first slice starts at SDateStr and later ones at day 1; the last
            ' ends at EDateStr and earlier ones at the month's last day. Example: 112/2/15 to
            ' 112/4/10 gives 112/2/15–112/2/28, 112/3/1–112/3/31 and 112/4/1–112/4/10. Month
            ' starts and ends built here take their year from SDateStr, so the whole range must
            ' lie within one year.
            If parMonthFlag = True Then
                If m = SMonth Then
                    If SDateStr <> "" Then
                        TmpDate(0) = SDateStr
                    Else
                        TmpDate(0) = Nothing
                    End If

                Else
                    TmpDate(0) = SDateStr.Split("/")(0) & "/" & m & "/1"
                End If

                If m = EMonth Then
                    TmpDate(1) = EDateStr
                Else
                    ' DaysInMonth needs a Gregorian year, so 1911 is added to the year part, which
                    ' the report prints after 中華民國: 112 becomes 2023, and February then gives 28.
                    TmpDate(1) = SDateStr.Split("/")(0) & "/" & m & "/" & DateTime.DaysInMonth(SDateStr.Split("/")(0) + 1911, m)
                End If
            Else
                TmpDate(0) = SDateStr
                TmpDate(1) = EDateStr
            End If

            OnlyRunCheck()
            ' Both calls prepare detail data up to the slice end on the shared connection, the
            ' first with no start date and the second from the slice start. The string the first
            ' call returns is what is passed as the table argument to every GetPayGroupDT and
            ' GetPayBookDT call for this slice.
            TmpTable1 = CreatePayDetailTmpDT(TmpDate(1), Nothing, 2, atoi(acmYear), True, True, True, True, True, "TA01", myConn, parReloadFlag)  '全年
            TmpTable2 = CreatePayDetailTmpDT(TmpDate(1), TmpDate(0), 2, atoi(acmYear), True, True, True, True, True, "TB01", myConn, parReloadFlag) '期間

            OnlyRunCheck()
            ' GetPayGroupDT returns one row per group at the GroupOrder levels, up to the slice
            ' end. Its column names decide which levels are read below. Each row needs 預算金額 as
            ' text with at least three semicolon-separated parts, plus 會簽數 and 標餘款, because every
            ' row built for the group reads them.
            PayGroupDT = GetPayGroupDT(GroupOrder & "群", TmpDate(1), , atoi(acmYear), , atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo,
                                         acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, acmWorkUserNo,
                                         acmMemo, acmPayName, acmWordNum, acmProdCaseNum,
                                         , , , , , plnLevel, oulLevel, 2, , , -1, -1, Filter, True, True, True, True, True _
                                         , ShowLevelFlag, , 3, TopCnt _
                                         , False, "0", parBgtKind, TmpTable1, myConn, , False)


            OnlyRunCheck()

            ' A slice starting on 1 January reads the ledger with no start date; any other slice
            ' passes its start date. Example: 112/1/1 takes the first call, 112/3/1 the second.
            ' Both read up to the slice end, and TmpDate(0) must have three parts or the read of
            ' index 2 fails.
            DetailAry = TmpDate(0).Split("/")

            If Val(DetailAry(1)) = 1 AndAlso Val(DetailAry(2)) = 1 Then
                '全年帳冊資料
                PayBookDT = GetPayBookDT(Nothing, TmpDate(1), Nothing, atoi(acmYear), Nothing, atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode,
                                            plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag,
                                            ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, ", * ",
                                            , , -1, -1, Filter, parAccNoFlag _
                                          , , TmpTable1, myConn, False, Nothing)
            Else

                '期間帳冊資料
                PayBookDT = GetPayBookDT(Nothing, TmpDate(1), TmpDate(0), atoi(acmYear), Nothing, atoi(acvOutlayYear), acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode,
                                            plnPlanCode, oulOutlayCode, acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag,
                                            ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, ", * ",
                                            , , -1, -1, Filter, parAccNoFlag _
                                          , , TmpTable1, myConn, False, Nothing)
            End If

            ' LevelColumns maps level numbers 1–8 to the column index of each grouping dimension
            ' the caller left open. KeyColumns maps every dimension column name to its index, so the
            ' group keys can be copied onto each detail row. SortedList keeps LevelColumns in level
            ' order, so the outlay year (level 1) is read before levels 6–8.
            Dim LevelColumns As New SortedList
            Dim KeyColumns As New SortedList

            '取回針對 plnLevel 欄位的選項
            For varI As Integer = 0 To PayGroupDT.Columns.Count - 1
                ' Only the eight dimension columns are matched; any other column of PayGroupDT,
                ' such as 預算金額, stays out of both lists. The outlay year always becomes level 1,
                ' even when acvOutlayYear was passed.
                Select Case PayGroupDT.Columns(varI).ColumnName
                    Case "acvOutlayYear"
                        LevelColumns.Add(1, varI)
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "acvBgtSourceCode"
                        ' In Visual Basic a String compared with = Nothing is also equal when it
                        ' is empty, so both Nothing and an empty string leave this dimension open
                        ' as a level.
                        If acvBgtSourceCode = Nothing Then
                            LevelColumns.Add(2, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "acvAccKind"
                        If acvAccKind = Nothing Then
                            LevelColumns.Add(3, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "acmWorkUnitNo"
                        If acmWorkUnitNo = Nothing Then
                            LevelColumns.Add(4, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "acmBgtUnitNo"
                        If acmBgtUnitNo = Nothing Then
                            LevelColumns.Add(5, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "acvBizCode"
                        If acvBizCode = Nothing Then
                            LevelColumns.Add(6, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "plnPlanCode"
                        If plnPlanCode = Nothing Then
                            LevelColumns.Add(7, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                    Case "oulOutlayCode"
                        If oulOutlayCode = Nothing Then
                            LevelColumns.Add(8, varI)
                        End If
                        KeyColumns.Add(PayGroupDT.Columns(varI).ColumnName, varI)
                End Select
            Next

            '已指定之條件先取回名稱
            acvOutlayYear1 = ""
            ' Names for dimensions the caller fixed are looked up once per month here. Those
            ' dimensions are not in LevelColumns, so these names stay the same for every group.
            If acvBgtSourceCode <> Nothing Then
                ' GetDbVal returns the single name for the fixed code. The No variable keeps the
                ' code so that the closing total row can pass it on.
                acvBgtSourceName = GetDbVal(BasicData.GetBgtSourceSql(" Select orgName ", , acvBgtSourceCode, , 1, , , , 1), Nothing, myConn)
                acvBgtSourceNo = acvBgtSourceCode
            End If
            If acvAccKind <> Nothing Then
                acvAccKindName = GetDbVal(BasicData.GetAccKindSql(" Select accKindName ", acvAccKind, , , , 1), Nothing, myConn)
                acvAccKindNo = acvAccKind
            End If
            If acmWorkUnitNo <> Nothing Then
                acmWorkUnitName = GetDbVal(BasicData.GetDepSql(" Select dptName ", acmWorkUnitNo, , , 0, False, , 1), Nothing, myConn)
                acmWorkUnitNo1 = acmWorkUnitNo
            End If
            If acmBgtUnitNo <> Nothing Then
                acmBgtUnitName = GetDbVal(BasicData.GetDepSql(" Select dptName ", acmBgtUnitNo, , , 0, False, , 1), Nothing, myConn)
                acmBgtUnitNo1 = acmBgtUnitNo
            End If
            If acvBizCode <> Nothing Then
                ' The business name is looked up for the passed outlay year, and that year is kept
                ' in acvOutlayYear1 for the total row.
                acvBizName = GetDbVal(BasicData.GetBizNameSql(" Select BizName ", acvOutlayYear, acvBizCode, , , , , 1), Nothing, myConn)
                acvBizCode1 = acvBizCode
                acvOutlayYear1 = acvOutlayYear
            End If
            If plnPlanCode <> Nothing Then
                Dim PlanDT As DataTable
                ' A plan row matches when the given code starts with that row's plnPlanCode, so
                ' the plan and every plan whose code is a prefix of it come back. Single quotes in
                ' the code are doubled for the SQL literal. Row 0 fills 計畫名稱, rows 1 to 3 fill
                ' 計畫名稱1 to 計畫名稱3, and further rows are not read.
                PlanDT = BasicDataDT.GetPlanDT("", acvOutlayYear, , , "2", , , , " and '" & Replace(plnPlanCode, "'", "''") & "' Like A.plnPlanCode + '%' ", , , "codPlanCode")
                plnPlanName = ""
                plnPlanName1 = ""
                plnPlanName2 = ""
                plnPlanName3 = ""
                ' The name gets the outlay year in brackets when that year is earlier than
                ' acmYear: outlay year 111 with acmYear 112 gives (111) followed by the plan name.
                If acvOutlayYear < acmYear Then
                    plnPlanName = plnPlanName & "(" & acvOutlayYear & ")"
                End If
                For varI As Integer = 0 To PlanDT.Rows.Count - 1
                    Select Case varI
                        Case 0
                            plnPlanName = plnPlanName & PlanDT.Rows(varI)("plnPlanName")
                        Case 1
                            plnPlanName1 = PlanDT.Rows(varI)("plnPlanName")
                        Case 2
                            plnPlanName2 = PlanDT.Rows(varI)("plnPlanName")
                        Case 3
                            plnPlanName3 = PlanDT.Rows(varI)("plnPlanName")
                    End Select
                Next
                acvOutlayYear1 = acvOutlayYear
                plnPlanCode1 = plnPlanCode
            End If
            If oulOutlayCode <> Nothing Then
                oulOutlayName = GetDbVal(BasicData.GetOutlaySql(" select oulOutlayName ", acvOutlayYear, oulOutlayCode, , 1, , , " 1", "codOutlayCode"), Nothing, myConn)
                oulOutlayCode1 = oulOutlayCode
                ' The outlay year is set here only if the business or plan lookup above has not
                ' already set it.
                If acvOutlayYear1 & "" = "" Then acvOutlayYear1 = acvOutlayYear
            End If

            Dim tmpFilter As String
            Dim tmpFilter1 As String

            ' Each group row of PayGroupDT gets its own row filter, names, detail rows and total
            ' row. tmpFilter is built as a chain of terms, each ending in And, and for example
            ' becomes acvOutlayYear = 112 And acvBgtSourceCode = 3 And acmMonth <= 4.
            For i = 0 To PayGroupDT.Rows.Count - 1
                OnlyRunCheck()
                tmpFilter = ""
                DataRow = PayGroupDT.Rows(i)

                Dim PKey As Integer
                Dim tmpPKey As Double

                For PKey = 0 To LevelColumns.Count - 1

                    ' Levels are visited in ascending order. For each open level the group's value
                    ' is read from its column. An empty value adds no filter term and sets the
                    ' name to 全部, so the view is not narrowed on that dimension. Levels 6 to 8
                    ' read acvOutlayYear by column name, so their lookups use the group row's own
                    ' year.
                    tmpPKey = Val(LevelColumns.GetKey(PKey))
                    Select Case tmpPKey
                        Case 1  '預算年度
                            ' A year of 0, which Val gives for an empty value, adds no filter
                            ' term.
                            acvOutlayYear1 = Val(DataRow.Item(LevelColumns.GetByIndex(PKey)))
                            If acvOutlayYear1 <> 0 Then
                                tmpFilter = tmpFilter & " acvOutlayYear = " & acvOutlayYear1 & " And "
                            End If
                        Case 2  '預算來源
                            acvBgtSourceNo = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If acvBgtSourceNo <> "" Then
                                tmpFilter = tmpFilter & " acvBgtSourceCode = " & acvBgtSourceNo & " And "
                                acvBgtSourceName = GetDbVal(BasicData.GetBgtSourceSql(" Select orgName ", , acvBgtSourceNo, , 1, , , , 1), Nothing, myConn)
                            Else
                                acvBgtSourceName = "全部"
                            End If
                        Case 3  '支出性質
                            acvAccKindNo = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If acvAccKindNo <> "" Then
                                tmpFilter = tmpFilter & " acvAccKind = " & acvAccKindNo & " And "
                                acvAccKindName = GetDbVal(BasicData.GetAccKindSql(" Select accKindName ", acvAccKindNo, , , , 1), Nothing, myConn)
                            Else
                                acvAccKindName = "全部"
                            End If
                        Case 4  '執行單位
                            acmWorkUnitNo1 = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If acmWorkUnitNo1 <> "" Then
                                tmpFilter = tmpFilter & " acmWorkUnitNo = " & acmWorkUnitNo1 & " And "
                                acmWorkUnitName = GetDbVal(BasicData.GetDepSql(" Select dptName ", acmWorkUnitNo1, , , 0, False, , 1), Nothing, myConn)
                            Else
                                acmWorkUnitName = "全部"
                            End If
                        Case 5  '預算單位
                            acmBgtUnitNo1 = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            ' When the group has a budget unit, the term uses the DataView IsNull
                            ' function, so a ledger row with no budget unit is matched on its work
                            ' unit instead.
                            If acmBgtUnitNo1 <> "" Then
                                'Bug#1292 動支明細表-未製動支時選取預算單位未顯示餘額
                                tmpFilter = tmpFilter & " IsNull(acmBgtUnitNo, acmWorkUnitNo) = " & acmBgtUnitNo1 & " And "

                                'Bug#927 動支明細表-執行與預算單位名稱顯示時略顯不完整
                                If acmBgtUnitNo1 = "" Then
                                    acmBgtUnitName = GetDbVal(BasicData.GetDepSql(" Select dptName ", PayGroupDT.Rows(i)("acmWorkUnitNo"), , , 0, False, , 1), Nothing, myConn)
                                Else
                                    acmBgtUnitName = GetDbVal(BasicData.GetDepSql(" Select dptName ", acmBgtUnitNo1, , , 0, False, , 1), Nothing, myConn)
                                End If
                            Else
                                acmBgtUnitName = "全部"
                            End If
                        Case 6  '承辦業務
                            acvOutlayYear1 = Val(DataRow.Item("acvOutlayYear"))
                            acvBizCode1 = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If acvBizCode1 <> "" Then
                                tmpFilter = tmpFilter & " acvBizCode = " & acvBizCode1 & " And "
                                acvBizName = GetDbVal(BasicData.GetBizNameSql(" Select BizName ", acvOutlayYear1, acvBizCode1, , , , , 1), Nothing, myConn)
                            Else
                                acvBizName = "全部"
                            End If
                        Case 7  '計畫
                            acvOutlayYear1 = Val(DataRow.Item("acvOutlayYear"))
                            plnPlanCode1 = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If plnPlanCode1 <> "" Then
                                ' Plan and outlay codes filter with Like and a trailing %, so
                                ' group code A1 also takes ledger rows whose code starts with A1,
                                ' such as A1B2.
                                tmpFilter = tmpFilter & " acvPlanCode Like '" & PayGroupDT.Rows(i)("plnPlanCode") & "%' And "
                                Dim PlanDT As DataTable

                                PlanDT = BasicDataDT.GetPlanDT("", acvOutlayYear1, , , "2", , , , " and '" & Replace(plnPlanCode1, "'", "''") & "' Like A.plnPlanCode + '%' ", , myConn, "codPlanCode")
                                plnPlanName = ""
                                plnPlanName1 = ""
                                plnPlanName2 = ""
                                plnPlanName3 = ""
                                If acvOutlayYear1 < acmYear Then
                                    plnPlanName = plnPlanName & "(" & acvOutlayYear1 & ")"
                                End If
                                For varI As Integer = 0 To PlanDT.Rows.Count - 1
                                    '計畫名稱1, 計畫名稱2, 計畫名稱3, 計畫名稱4,
                                    Select Case varI
                                        Case 0
                                            plnPlanName = plnPlanName & PlanDT.Rows(varI)("plnPlanName")
                                        Case 1
                                            plnPlanName1 = PlanDT.Rows(varI)("plnPlanName")
                                        Case 2
                                            plnPlanName2 = PlanDT.Rows(varI)("plnPlanName")
                                        Case 3
                                            plnPlanName3 = PlanDT.Rows(varI)("plnPlanName")
                                    End Select
                                Next
                            Else
                                plnPlanName = "全部"
                            End If
                        Case 8  '用途別科目
                            acvOutlayYear1 = Val(DataRow.Item("acvOutlayYear"))
                            oulOutlayCode1 = DataRow.Item(LevelColumns.GetByIndex(PKey)) & ""
                            If oulOutlayCode1 <> "" Then
                                tmpFilter = tmpFilter & " acvOutlayCode Like '" & oulOutlayCode1 & "%' And "
                                oulOutlayName = GetDbVal(BasicData.GetOutlaySql(" select oulOutlayName ", acvOutlayYear1, oulOutlayCode1, , 1, , , " 1", "codOutlayCode"), Nothing, myConn)
                            Else
                                oulOutlayName = "全部"
                            End If
                    End Select
                Next
                ' The month cap is always the last term. It closes the trailing And left by any
                ' level term and keeps the expression valid even when no level term was added.
                ' Example: slice end 112/4/10 gives acmMonth <= 4.
                DetailAry = TmpDate(1).Split("/")
                If UBound(DetailAry, 1) > 1 Then
                    tmpFilter = tmpFilter & "  acmMonth <= " & TmpDate(1).Split("/")(1)
                Else
                    tmpFilter = tmpFilter & "  acmMonth <= " & Month(TmpDate(1))
                End If

                ' The filter and sort are set on the DefaultView of the one PayBookDT for each
                ' group, replacing the previous group's. Every read below through .Item(j) or
                ' DefaultView(j) sees only this group's rows, in this order.
                PayBookDT.DefaultView.RowFilter = tmpFilter
                ' This sort keeps all rows of one commitment, award and payment next to each
                ' other. The tmpStr, tmpStr1, tmpStr2 and AwardKey checks below compare each row
                ' only with the row before it. With any other order, continuation rows would be
                ' treated as new commitments and the amounts would be counted twice.
                PayBookDT.DefaultView.Sort = " 動支編號, 簽證日期, acmNo, acmNo1, 決標日期, acmNo2, 報支日期, acpPayNo, 轉正日期, acpPayNo1 "

                ' LastMoney, DataLastRow and AwardKey track the current award for the 動支餘額 rules
                ' below and start empty for each group.
                Dim LastMoney = 0.0
                Dim DataLastRow As DataRow = Nothing
                Dim AwardKey As String = ""

                ' layer is the DataDT index of the current commitment's head row, or -1 while none
                ' is known. It is reset for each group and whenever a new commitment starts.
                layer = -1
                Dim PayDataFlag As Boolean = False
                Dim V1Flag As Boolean = False


                With PayBookDT.DefaultView

                    TmpStr = ""
                    TmpStr1 = ""

                    ' A group with ledger rows gets its detail rows and then its total row; a
                    ' group with none gets only a total row in the Else branch. In both cases
                    ' DataGroupNo goes up by one.
                    If .Count > 0 Then
                        DataGroupNo = DataGroupNo + 1

                        TotMoney = 0
                        ' Each view row builds one candidate row, and the rules at the end of this
                        ' loop decide whether it is added to DataDT.
                        For j = 0 To .Count - 1
                            ' tmpV1Money starts at 0 for each row and is set only on rows that
                            ' start a new commitment, so continuation rows take nothing off 暫付金額.
                            Dim tmpV1Money As Double = 0
                            DataNewRow = DataDT.NewRow
                            ' Detail rows carry the group row's key values, copied column by
                            ' column through KeyColumns.
                            For varI As Integer = 0 To KeyColumns.Count - 1
                                DataNewRow(KeyColumns.GetKey(varI)) = DataRow.Item(KeyColumns.GetByIndex(varI))
                            Next

                            ' A row counts as a payment row only when acpPayYear and acpPayNo1 are
                            ' both positive and CheckPlanChanged returns True. AndAlso skips that
                            ' call when either number is 0.
                            If Val(PayBookDT.DefaultView(j)("acpPayYear") & "") > 0 _
                                             AndAlso (Val(PayBookDT.DefaultView(j)("acpPayNo1") & "") > 0) _
                                            AndAlso CheckPlanChanged(Val(.Item(j)("acmYear") & ""), Val(.Item(j)("acmNo") & ""), Val(.Item(j)("acvNo") & ""), Val(.Item(j)("acmNo1") & ""), Val(.Item(j)("acvNo1") & ""), Val(.Item(j)("acmNo2") & ""), Val(.Item(j)("acvNo2") & ""), Val(.Item(j)("acpPayYear") & ""), Val(.Item(j)("acpPayNo") & ""), Val(.Item(j)("acvSubNo") & ""), Val(.Item(j)("acpPayNo1") & ""), Val(.Item(j)("acvSubNo1") & ""), Nothing) = True Then

                                PayDataFlag = True
                            Else
                                PayDataFlag = False
                            End If

                            If DataDT.Rows.Count - 1 >= 2 Then
                                V2Str = DataDT.Rows(2)("暫付金額") & ""
                            End If

                            tmpFilter1 = PayBookDT.DefaultView(j)("acmNo") & ":" &
                                PayBookDT.DefaultView(j)("acvNo") & ":" &
                                PayBookDT.DefaultView(j)("acmNo1") & ":" &
                                PayBookDT.DefaultView(j)("acvNo1") & ":" &
                                PayBookDT.DefaultView(j)("acmNo2")

                            DataNewRow("AllID") = tmpFilter1
                            ' The 00# format pads to at least three digits: 7 gives 007, 12 gives
                            ' 012, and 1234 stays 1234.
                            DataNewRow("DataGroupNo") = Format(DataGroupNo, "00#")
                            DataNewRow("DataNo") = j
                            ' The period label repeats the slice parts as written: 112/3/1 to
                            ' 112/3/31 gives 中華民國112年3月1日  至 112年3月31日.
                            DataNewRow("DataDate") = "中華民國" & TmpDate(0).Split("/")(0) & "年" & TmpDate(0).Split("/")(1) & "月" & TmpDate(0).Split("/")(2) & "日  至 " & TmpDate(1).Split("/")(0) & "年" & TmpDate(1).Split("/")(1) & "月" & TmpDate(1).Split("/")(2) & "日"

                            ' 預算金額 splits into three parts: base, then two adjustments. Example:
                            ' 1000;200;-50 gives 全年預算數 1000, 增減調整數 150 and 全年可用數 1150.
                            DataNewRow("增減調整數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                            DataNewRow("全年預算數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(0))


                            DataNewRow("全年簽證數") = PayGroupDT.Rows(i)("會簽數")
                            DataNewRow("全年可用數") = Val(DataNewRow("全年預算數") & "") + Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                            DataNewRow("保留標餘款") = PayGroupDT.Rows(i)("標餘款")
                            ' The three operands are String column values, so the subtraction
                            ' relies on late-bound numeric conversion, and 會簽數 and 標餘款 must hold
                            ' numbers. Example: 1150 − 600 − 50 = 500.
                            DataNewRow("剩餘可用數") = DataNewRow("全年可用數") - DataNewRow("全年簽證數") - DataNewRow("保留標餘款")
                            DataNewRow("預算來源") = acvBgtSourceName
                            DataNewRow("承辦業務") = acvBizName
                            DataNewRow("支出性質") = acvAccKindName
                            DataNewRow("計畫名稱") = plnPlanName
                            DataNewRow("計畫名稱1") = plnPlanName1
                            DataNewRow("計畫名稱2") = plnPlanName2
                            DataNewRow("計畫名稱3") = plnPlanName3
                            DataNewRow("用途別科目") = oulOutlayName
                            DataNewRow("預算單位") = acmBgtUnitName
                            DataNewRow("執行單位") = acmWorkUnitName
                            DataNewRow("acmMonth") = PayBookDT.DefaultView(j)("acmMonth")
                            DataNewRow("acmDay") = PayBookDT.DefaultView(j)("acmDay")
                            ' 摘要 joins the 結轉 mark, the 承辦人 value in brackets, and the memo that
                            ' GetMasterMemo returns for the row's commitment and payment numbers.
                            DataNewRow("摘要") = PayBookDT.DefaultView(j)("結轉") & "(" & PayBookDT.DefaultView(j)("承辦人") & ")" & GetMasterMemo(PayBookDT.DefaultView(j)("acmYear"), PayBookDT.DefaultView(j)("acmNoPrv"), Val(PayBookDT.DefaultView(j)("acmNo1") & ""), Val(PayBookDT.DefaultView(j)("acmNo2") & ""), Val(PayBookDT.DefaultView(j)("acpPayYear") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo1") & ""))


                            ' The four sub-numbers are appended to 動支編號, and missing parts show as
                            ' 0 through Val: 123-1-0-0-0 when only acmNo1 is 1.
                            DataNewRow("動支編號") = PayBookDT.DefaultView(j)("動支編號") & "-" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & "-" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & "-" & Val(PayBookDT.DefaultView(j)("acpPayNo") & "") & "-" & Val(PayBookDT.DefaultView(j)("acpPayNo1") & "")
                            DataNewRow("決標日期") = BaseBiz.WDateToCDate(PayBookDT.DefaultView(j)("決標日期") & "")

                            Dim tmppayMoney As String = ""
                            Dim payMoney As String

                            ' 暫付日期 is converted only when IsDate accepts it; otherwise the first
                            ' line stays blank. The line feed and full-width space added after it
                            ' give the cell a second line in every case.
                            If PayBookDT.DefaultView(j)("暫付日期") & "" <> "" Then
                                If IsDate(PayBookDT.DefaultView(j)("暫付日期")) Then tmppayMoney = BaseBiz.WDateToCDate(PayBookDT.DefaultView(j)("暫付日期") & "") Else tmppayMoney = ""
                            Else
                                tmppayMoney = ""
                            End If

                            DataNewRow("暫付日期") = tmppayMoney & vbLf & "　"
                            ' This format writes positive amounts with thousands separators and
                            ' negative amounts in brackets: 1234567 gives 1,234,567 and -2500
                            ' gives (2,500). The returned amount becomes the second line of 實支日期,
                            ' which the pre-period deletion below splits off again.
                            payMoney = Format(Val(PayBookDT.DefaultView(j)("繳回款") & ""), "#,##0;(#,##0);""")
                            DataNewRow("實支日期") = BaseBiz.WDateToCDate(PayBookDT.DefaultView(j)("實支日期") & "") & vbLf & payMoney
                            ' For a carried-over row with a payment date, the slice is put into
                            ' Gregorian form before comparing: a year of 1911 or less is shifted,
                            ' so 112/3/1 becomes 2023/3/1. A payment inside the slice adds its
                            ' 實支金額 to TotMoney, which starts at 0 for each group.
                            If PayBookDT.DefaultView(j)("結轉") & "" <> "" And PayBookDT.DefaultView(j)("實支日期") & "" <> "" Then
                                Dim SDateStr_, EDateStr_ As String

                                If TmpDate(0).Split("/")(0) > 1911 Then
                                    SDateStr_ = TmpDate(0)
                                    EDateStr_ = TmpDate(1)
                                Else
                                    SDateStr_ = Val(TmpDate(0).Split("/")(0)) + 1911 & "/" & TmpDate(0).Split("/")(1) & "/" & TmpDate(0).Split("/")(2)
                                    EDateStr_ = Val(TmpDate(1).Split("/")(0)) + 1911 & "/" & TmpDate(1).Split("/")(1) & "/" & TmpDate(1).Split("/")(2)
                                End If


                                If PayBookDT.DefaultView(j)("實支日期") >= SDateStr_ And PayBookDT.DefaultView(j)("實支日期") <= EDateStr_ Then
                                    TotMoney = TotMoney + Val(PayBookDT.DefaultView(j)("實支金額") & "")
                                End If

                            End If

                            payMoney = PayBookDT.DefaultView(j)("繳回號") & ""
                            DataNewRow("實支金額") = Format(Val(PayBookDT.DefaultView(j)("實支金額") & ""), "#,##0;(#,##0);""") & vbLf & payMoney

                            ' When the commitment key acmYear:acmNo:acvNo:acmNo1:acvNo1 matches
                            ' the previous row, this row continues the same commitment. Otherwise
                            ' the Else branch starts a new one and stores the key at its end.
                            ' tmpStr starts empty for each group, so a group's first row always
                            ' starts a commitment.
                            If tmpStr = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") Then
                                '同動支編號
                                If layer < 0 Then
                                    ' Records the index of the last row added, which is this
                                    ' commitment's head row. The back-fill of 動支金額 and the
                                    ' removal of rows before the period use it. It is reset to
                                    ' -1 whenever a new commitment starts.
                                    layer = DataDT.Rows.Count - 1
                                End If

                                DataNewRow("簽證金額") = DBNull.Value
                                DataNewRow("暫付金額") = ""

                                ' Within a commitment, an award key acmNo2:acvNo2 that matches the
                                ' previous row means the same award. 動支金額 and 決標金額 are then left
                                ' empty, so an award's amounts print only on its first row.
                                If tmpStr1 = Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "") Then
                                    DataNewRow("動支金額") = DBNull.Value
                                    DataNewRow("決標金額") = ""
                                Else
                                    ' On a payment row of a new award, the paid amount stands as
                                    ' 動支金額 and seeds totFenBeiNum.
                                    If PayDataFlag Then
                                        '這行有付訖
                                        DataNewRow("動支金額") = Format(Val(PayBookDT.DefaultView(j)("實支金額") & ""), "#,##0;(#,##0);""") & vbLf

                                        totFenBeiNum = Val(PayBookDT.DefaultView(j)("實支金額") & "")
                                    Else

                                        ' When acmNo1 is 0 and CheckActMain1Data returns more than
                                        ' 0, no adjustment is taken. Otherwise the amount
                                        ' GetSumAdjustMoney returns for EDateStr, the report end
                                        ' rather than the slice end, is used. Commas are stripped
                                        ' before Val, so 動支金額 50000 with an adjustment of 5,000
                                        ' leaves totFenBeiNum at 45000.
                                        If Val(PayBookDT.DefaultView(j)("acmNo1") & "") = 0 And CheckActMain1Data(PayBookDT.DefaultView(j)("acmYear"), PayBookDT.DefaultView(j)("acmNo")) > 0 Then
                                            payMoney = ""
                                        Else
                                            payMoney = DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(EDateStr, , PayBookDT.DefaultView(j)("acmYear"), PayBookDT.DefaultView(j)("acmNo"), PayBookDT.DefaultView(j)("acvNo"), Val(PayBookDT.DefaultView(j)("acmNo1") & ""), Val(PayBookDT.DefaultView(j)("acvNo1") & ""), Val(PayBookDT.DefaultView(j)("acmNo2") & ""), Val(PayBookDT.DefaultView(j)("acvNo2") & ""))
                                        End If

                                        totFenBeiNum = Val(Replace(payMoney, ",", ""))

                                        totFenBeiNum = Val(PayBookDT.DefaultView(j)("動支金額") & "") - totFenBeiNum

                                        '將前次所增加暫付金額欄位中有*則將其數字加入前一筆記錄的動支金額欄位
                                        If layer >= 0 AndAlso layer <= DataDT.Rows.Count - 1 Then

                                            ' If the head row's 動支金額 is still blank or 0, this
                                            ' row's 動支金額 is written back into the head row;
                                            ' otherwise this row shows its own 實支金額.
                                            If Val(DataDT.Rows(layer)("動支金額") & "") = 0 Then

                                                DataDT.Rows(layer)("動支金額") = Format(Val(PayBookDT.DefaultView(j)("動支金額") & ""), "#,##0;(#,##0);""")
                                            Else
                                                DataNewRow("動支金額") = Format(Val(PayBookDT.DefaultView(j)("實支金額") & ""), "#,##0;(#,##0);""")
                                            End If

                                        End If

                                    End If

                                    If payMoney <> "" Then payMoney = payMoney

                                    ' 決標金額 is filled only for rows with an award number, as the
                                    ' amount with 廠商 on a second line.
                                    If Val(PayBookDT.DefaultView(j)("acmNo2") & "") > 0 Then
                                        DataNewRow("決標金額") = Format(Val(PayBookDT.DefaultView(j)("決標金額") & ""), "#,##0;(#,##0);""") & vbLf & PayBookDT.DefaultView(j)("廠商")
                                    End If

                                    tmpStr1 = Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "")
                                End If

                                ' tmpStr2 is the payment key down to acvSubNo. A repeated key adds
                                ' this row's 實支金額 to totFenBeiNum and sets V1Flag. A new key is
                                ' stored, and lastLayer takes DataDT.Rows.Count, the index this
                                ' row gets if it is the next one added.
                                If PayDataFlag Then

                                    If tmpStr2 = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvSubNo") & "") Then
                                        totFenBeiNum = totFenBeiNum + Val(PayBookDT.DefaultView(j)("實支金額") & "")
                                        V1Flag = True
                                    Else
                                        tmpStr2 = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvSubNo") & "")

                                        lastLayer = DataDT.Rows.Count
                                    End If

                                End If

                                ' On the group's last row, a pending V1 total is written into 簽證金額
                                ' and 動支金額 of row lastLayer. This runs before the current row is
                                ' added, so when lastLayer still equals Rows.Count the bound check
                                ' skips the write.
                                If j = .Count - 1 Then
                                    '最後一筆
                                    If V1Flag And (DataDT.Rows.Count > 0 And lastLayer <= DataDT.Rows.Count - 1) Then
                                        DataDT.Rows(lastLayer)("簽證金額") = totFenBeiNum
                                        DataDT.Rows(lastLayer)("動支金額") = totFenBeiNum
                                    End If
                                End If

                            Else
                                '不同動支編號
                                tmpV1Money = GetOffSetTotal(Val(PayBookDT.DefaultView(j)("acmYear") & ""), Val(PayBookDT.DefaultView(j)("acmNo") & ""), Val(PayBookDT.DefaultView(j)("acvNo") & ""), Val(PayBookDT.DefaultView(j)("acmNo1") & ""), Val(PayBookDT.DefaultView(j)("acvNo1") & ""), Val(PayBookDT.DefaultView(j)("acmNo2") & ""), Val(PayBookDT.DefaultView(j)("acvNo2") & ""), Val(PayBookDT.DefaultView(j)("acpPayYear") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo") & ""), Val(PayBookDT.DefaultView(j)("acvSubNo") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo1") & ""), Val(PayBookDT.DefaultView(j)("acvSubNo1") & ""), myConn)

                                Dim toatlMoneyStr As Double = 0
                                Dim frontMonyStr As Integer

                                ' The previous view row decides whether the last row in DataDT has
                                ' its balance set to 0. Its V1Money, or its VMoney when V1Money is
                                ' not positive, must equal its PVMoney, and its acvMoney_Kind must
                                ' be above 11. Example: V1Money 0, VMoney 3000, PVMoney 3000 and
                                ' kind 12 set that row's 動支餘額 to 0.
                                If j > 0 Then
                                    If Val(PayBookDT.DefaultView(j - 1)("V1Money") & "") > 0 Then
                                        toatlMoneyStr = Val(PayBookDT.DefaultView(j - 1)("V1Money") & "")
                                    Else
                                        toatlMoneyStr = Val(PayBookDT.DefaultView(j - 1)("VMoney") & "")
                                    End If
                                    If ((Val(PayBookDT.DefaultView(j - 1)("PVMoney") & "") = toatlMoneyStr) And
                                        PayBookDT.DefaultView(j - 1)("acvMoney_Kind") > 11) Then
                                        If layer < 0 OrElse layer > DataDT.Rows.Count - 1 Then
                                            frontMonyStr = DataDT.Rows.Count - 1
                                        Else
                                            frontMonyStr = layer
                                        End If

                                        If frontMonyStr <> DataDT.Rows.Count - 1 Then

                                        End If
                                        If DataDT.Rows.Count > 0 Then DataDT.Rows(DataDT.Rows.Count - 1)("動支餘額") = 0

                                    End If
                                End If

                                ' Before the new commitment starts, any V1 total gathered for the
                                ' previous one is written to its row at lastLayer, and then V1Flag
                                ' is cleared.
                                If V1Flag And (DataDT.Rows.Count > 0 And lastLayer <= DataDT.Rows.Count - 1) Then


                                    DataDT.Rows(lastLayer)("簽證金額") = totFenBeiNum

                                    DataDT.Rows(lastLayer)("動支金額") = totFenBeiNum
                                End If
                                V1Flag = False


                                ' The payment key, row index, head marker and award key are all
                                ' reset to this row, so the next row is compared against the new
                                ' commitment.
                                tmpStr2 = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acpPayNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvSubNo") & "")

                                lastLayer = DataDT.Rows.Count
                                layer = -1

                                tmpStr1 = Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "")


                                ' On a payment row, both 簽證金額 and 動支金額 show 實支金額, which also seeds
                                ' totFenBeiNum.
                                If PayDataFlag Then
                                    DataNewRow("簽證金額") = Trim(Format(Val(PayBookDT.DefaultView(j)("實支金額") & ""), "#,##0;(#,##0);"""))
                                    DataNewRow("動支金額") = Format(Val(PayBookDT.DefaultView(j)("實支金額") & ""), "#,##0;(#,##0);""")
                                    totFenBeiNum = Val(PayBookDT.DefaultView(j)("實支金額") & "")
                                Else

                                    If Val(PayBookDT.DefaultView(j)("acmNo1") & "") = 0 And CheckActMain1Data(PayBookDT.DefaultView(j)("acmYear"), PayBookDT.DefaultView(j)("acmNo")) > 0 Then
                                        payMoney = ""
                                    Else
                                        payMoney = Format(DB.LSBAct.DAT.ReportFun.GetSumAdjustMoney(EDateStr, , PayBookDT.DefaultView(j)("acmYear"), PayBookDT.DefaultView(j)("acmNo"), PayBookDT.DefaultView(j)("acvNo"), Val(PayBookDT.DefaultView(j)("acmNo1") & ""), Val(PayBookDT.DefaultView(j)("acvNo1") & ""), Val(PayBookDT.DefaultView(j)("acmNo2") & ""), Val(PayBookDT.DefaultView(j)("acvNo2") & ""), , , , , , , myConn), "#,##0;(#,##0);""")
                                    End If
                                    ' 簽證金額 holds two lines: first 簽證金額 less the adjustment and the
                                    ' offset, then the adjustment plus the offset, marked (*) when
                                    ' there is an offset. Example: 100000 with adjustment 10,000
                                    ' and offset 2000 gives 88,000 over (*)12,000. 動支金額 is its own
                                    ' value less both amounts, so 90000 − 10000 − 2000 gives
                                    ' 78,000.
                                    DataNewRow("簽證金額") = Trim(Format(Val(PayBookDT.DefaultView(j)("簽證金額") & "") - Val(Replace(payMoney, ",", "")) - tmpV1Money, "#,##0;(#,##0);""")) & vbLf & IIf(tmpV1Money > 0, "(*)", "") & Format(Val(Replace(payMoney, ",", "")) + tmpV1Money, "#,##0;(#,##0)")
                                    totFenBeiNum = Val(Replace(payMoney, ",", ""))
                                    Dim tmpSignMoney As Double = Val(PayBookDT.DefaultView(j)("動支金額") & "")
                                    totFenBeiNum = tmpSignMoney - totFenBeiNum - tmpV1Money
                                    DataNewRow("動支金額") = Format(totFenBeiNum, "#,##0;(#,##0);""")
                                End If

                                If payMoney <> "" Then payMoney = payMoney

                                If Val(PayBookDT.DefaultView(j)("acmNo2") & "") > 0 Then
                                    DataNewRow("決標金額") = Format(Val(PayBookDT.DefaultView(j)("決標金額") & ""), "#,##0;(#,##0);""") & vbLf & PayBookDT.DefaultView(j)("廠商")
                                End If
                                ' On a new commitment, 決標日期 gets a second line holding the row's
                                ' 標餘款.
                                payMoney = Format(Val(PayBookDT.DefaultView(j)("標餘款") & ""), "#,##0;(#,##0);""")
                                DataNewRow("決標日期") = DataNewRow("決標日期") & vbLf & payMoney

                                tmpStr = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "")

                            End If
                            ' 轉正數 is negated and becomes the second line of 暫付金額, so 4000 prints
                            ' as (4,000).
                            payMoney = Format(Val(PayBookDT.DefaultView(j)("轉正數") & "") * -1, "#,##0;(#,##0);""")

                            ' Payment rows with acvMoney_Kind above 11 show 暫付金額 as read. Every
                            ' other row takes tmpV1Money off first: 5000 with an offset of 2000
                            ' shows 3,000.
                            If PayDataFlag And PayBookDT.DefaultView(j)("acvMoney_Kind") > 11 Then
                                DataNewRow("暫付金額") = Format(Val(PayBookDT.DefaultView(j)("暫付金額") & ""), "#,##0;(#,##0);""")
                                DataNewRow("暫付金額") &= vbLf & payMoney
                            Else
                                If PayDataFlag Then

                                    Dim tmpStr_ As String = Val(PayBookDT.DefaultView(j)("暫付金額") & "")
                                    tmpStr_ = CDbl(tmpStr_) - tmpV1Money
                                    DataNewRow("暫付金額") = Format(Val(tmpStr_ & ""), "#,##0;(#,##0);""")
                                    DataNewRow("暫付金額") &= vbLf & payMoney
                                Else
                                    Dim tmpStr_ As String = Val(PayBookDT.DefaultView(j)("暫付金額") & "")
                                    tmpStr_ = CDbl(tmpStr_) - tmpV1Money
                                    DataNewRow("暫付金額") = Format(Val(tmpStr_ & ""), "#,##0;(#,##0);""")
                                    DataNewRow("暫付金額") &= vbLf & payMoney
                                End If
                            End If

                            ' AwardKey identifies an award, down to acvNo2. Within one award,
                            ' amounts with acvMoney_Kind of 11 or more are added up in LastMoney.
                            ' The previous row's balance is cleared, so only the award's last row
                            ' shows 動支餘額.
                            If AwardKey = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "") Then
                                ' Within the same award, amounts with a kind of 11 or more are
                                ' added to LastMoney.
                                If PayBookDT.DefaultView(j)("acvMoney_Kind") >= 11 Then LastMoney = LastMoney + Val(PayBookDT.DefaultView(j)("acvMoney") & "")

                                If Not DataLastRow Is Nothing Then
                                    DataLastRow("動支餘額") = ""
                                End If

                                DataLastRow = DataNewRow

                            Else

                                ' The first row of an award starts LastMoney from its own amount
                                ' when its kind is 11 or more, and from 0 otherwise.
                                DataLastRow = DataNewRow

                                '此行最為金額
                                If PayBookDT.DefaultView(j)("acvMoney_Kind") >= 11 Then
                                    LastMoney = Val(PayBookDT.DefaultView(j)("acvMoney") & "")
                                Else
                                    LastMoney = 0
                                End If


                                AwardKey = Val(PayBookDT.DefaultView(j)("acmYear") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo1") & "") & ":" & Val(PayBookDT.DefaultView(j)("acmNo2") & "") & ":" & Val(PayBookDT.DefaultView(j)("acvNo2") & "")

                            End If

                            ' 動支餘額 is totFenBeiNum less LastMoney; for payment rows whose kind is
                            ' not above 11, the GetOffSetTotal amount is also taken off. Example:
                            ' 78000 − 30000 gives 48,000. A kind of exactly 11 counts toward
                            ' LastMoney but takes the offset branch.
                            If PayDataFlag And PayBookDT.DefaultView(j)("acvMoney_Kind") > 11 Then
                                DataNewRow("動支餘額") = Format(Val(totFenBeiNum) - LastMoney, "#,##0;(#,##0);""")

                            Else
                                If PayDataFlag Then
                                    DataNewRow("動支餘額") = Format(Val(totFenBeiNum) - LastMoney - GetOffSetTotal(Val(PayBookDT.DefaultView(j)("acmYear") & ""), Val(PayBookDT.DefaultView(j)("acmNo") & ""), Val(PayBookDT.DefaultView(j)("acvNo") & ""), Val(PayBookDT.DefaultView(j)("acmNo1") & ""), Val(PayBookDT.DefaultView(j)("acvNo1") & ""), Val(PayBookDT.DefaultView(j)("acmNo2") & ""), Val(PayBookDT.DefaultView(j)("acvNo2") & ""), Val(PayBookDT.DefaultView(j)("acpPayYear") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo") & ""), Val(PayBookDT.DefaultView(j)("acvSubNo") & ""), Val(PayBookDT.DefaultView(j)("acpPayNo1") & ""), Val(PayBookDT.DefaultView(j)("acvSubNo1") & ""), myConn), "#,##0;(#,##0);""")
                                Else
                                    DataNewRow("動支餘額") = Format(Val(totFenBeiNum) - LastMoney, "#,##0;(#,##0);""")
                                End If
                            End If

                            ' Rows without 結轉 are always added. A carried-over row is added when
                            ' its balance is not zero, and a zero-balance one follows the date
                            ' rules below. With ChkV2ResFlag set, only rows with a positive 標餘款
                            ' are added.
                            If ChkV2ResFlag = False Then
                                If PayBookDT.DefaultView(j)("結轉") & "" = "" Then
                                    DataDT.Rows.Add(DataNewRow)
                                Else
                                    If Val(totFenBeiNum) - LastMoney = 0 Then
                                        Dim chkDate As String = ""

                                        ' For a continuation row, the check date is 實支日期, or 暫付日期
                                        ' when 實支日期 is empty. With neither date, the whole
                                        ' commitment from its head row down is removed and this
                                        ' row is not added.
                                        If layer > -1 Then
                                            If PayBookDT.DefaultView(j)("實支日期") & "" <> "" Then
                                                chkDate = Format(PayBookDT.DefaultView(j)("實支日期"), "yyyy/MM/dd")
                                            Else
                                                If PayBookDT.DefaultView(j)("暫付日期") & "" <> "" Then
                                                    chkDate = Format(PayBookDT.DefaultView(j)("暫付日期"), "yyyy/MM/dd")
                                                Else
                                                    chkDate = ""
                                                End If
                                            End If
                                            If chkDate = "" Then
                                                ' Rows are deleted from the end down to layer. They
                                                ' were added in this call and never accepted, so
                                                ' Delete removes them from the table at once, and
                                                ' counting down keeps the lower indexes valid.
                                                For varI As Integer = DataDT.Rows.Count - 1 To layer Step -1
                                                    DataDT.Rows(varI).Delete()
                                                Next
                                            Else

                                                Dim SDateStr_ As String = StrToDate(TmpDate(0), 1)
                                                ' If the slice starts after the check date, rows
                                                ' from the end down to the head whose 實支日期 is before
                                                ' the slice start are removed, and this row is not
                                                ' added. Rows with an empty 實支日期 stay. Otherwise
                                                ' this row is added.
                                                If CDate(SDateStr_) > CDate(chkDate) Then
                                                    Dim SDateStr1_ As String
                                                    '將期初以前之資料刪除
                                                    For varI As Integer = DataDT.Rows.Count - 1 To layer Step -1
                                                        ' The first line of 實支日期 holds the date; the second
                                                        ' line holds the returned amount written with the detail row.
                                                        SDateStr1_ = DataDT.Rows(varI)("實支日期").ToString.Split(vbLf)(0)
                                                        If SDateStr1_ <> "" Then
                                                            SDateStr1_ = StrToDate(SDateStr1_, 0)
                                                            If CDate(SDateStr_) > CDate(SDateStr1_) Then DataDT.Rows(varI).Delete()
                                                        End If
                                                    Next
                                                Else
                                                    DataDT.Rows.Add(DataNewRow)
                                                End If
                                            End If
                                        Else
                                            'New Year
                                            If TmpDate(0).EndsWith("/01/01") _
                                                OrElse TmpDate(0).EndsWith("/1/1") _
                                                OrElse TmpDate(0).EndsWith("/1/01") _
                                                OrElse TmpDate(0).EndsWith("/01/1") Then

                                                ' A zero-balance row that starts a commitment is
                                                ' always kept when the slice starts on 1 January, in
                                                ' any of the four spellings tested.
                                                DataDT.Rows.Add(DataNewRow)
                                            Else
                                                ' Otherwise the row is kept when the ledger's own
                                                ' 動支餘額 is positive, when it has neither 實支日期 nor
                                                ' 暫付日期, or when that date is earlier than the value
                                                ' StrToDate gives for the slice end.
                                                If Val(PayBookDT.DefaultView(j)("動支餘額") & "") > 0 Then
                                                    DataDT.Rows.Add(DataNewRow)
                                                Else
                                                    If PayBookDT.DefaultView(j)("實支日期") & "" <> "" Then
                                                        chkDate = Format(PayBookDT.DefaultView(j)("實支日期"), "yyyy/MM/dd")
                                                    Else
                                                        If PayBookDT.DefaultView(j)("暫付日期") & "" <> "" Then
                                                            chkDate = Format(PayBookDT.DefaultView(j)("暫付日期"), "yyyy/MM/dd")
                                                        Else
                                                            chkDate = ""
                                                        End If
                                                    End If

                                                    If chkDate = "" Then
                                                        DataDT.Rows.Add(DataNewRow)
                                                    ElseIf CDate(chkDate) < CDate(StrToDate(TmpDate(1), 31)) Then
                                                        DataDT.Rows.Add(DataNewRow)
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Else
                                        DataDT.Rows.Add(DataNewRow)
                                    End If
                                End If

                            Else
                                If Val(PayBookDT.DefaultView(j)("標餘款") & "") > 0 Then DataDT.Rows.Add(DataNewRow)
                            End If
                            ' After the last detail candidate, the group's total row is added.
                            ' AccPayGroupDT is called with the key variables the level loop set
                            ' for this group, or the caller's fixed values, and with the slice
                            ' end's month. Its Rows(0) is read, so the call must return at least
                            ' one row.
                            If j = PayBookDT.DefaultView.Count - 1 Then
                                Dim AccPayGroupDT As DataTable

                                AccPayGroupDT = GetPayGroupDT(, TmpDate(1), , atoi(acmYear), , atoi(acvOutlayYear1), _
                                             acvBgtSourceNo, acvAccKindNo, acmBgtUnitNo1, _
                                             acmWorkUnitNo1, acvBizCode1, plnPlanCode1, oulOutlayCode1, acmWorkUserNo, _
                                             acmMemo, acmPayName, acmWordNum, acmProdCaseNum, _
                                             ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, , , , 2, , , CInt(TmpDate(1).Split("/")(1)), -1, Filter, True, True, True, True, True _
                                             , 1, , 3, 0 _
                                             , False, parAccNoFlag, "-1", TmpTable1, myConn, , False)

                                ' The total row takes DataNo j + 2: with 5 ledger rows the details
                                ' are 0 to 4 and the total is 6. It gets no AllID, no key columns
                                ' and no 執行單位, so it is tied to its group through DataGroupNo and
                                ' the repeated header columns.
                                DataNewRow = DataDT.NewRow
                                DataNewRow("DataGroupNo") = Format(DataGroupNo, "00#")
                                DataNewRow("DataNo") = j + 2
                                DataNewRow("DataDate") = "中華民國" & TmpDate(0).Split("/")(0) & "年" & TmpDate(0).Split("/")(1) & "月" & TmpDate(0).Split("/")(2) & "日  至 " & TmpDate(1).Split("/")(0) & "年" & TmpDate(1).Split("/")(1) & "月" & TmpDate(1).Split("/")(2) & "日"

                                DataNewRow("增減調整數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                                DataNewRow("全年預算數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(0))
                                DataNewRow("全年簽證數") = PayGroupDT.Rows(i)("會簽數")
                                DataNewRow("全年可用數") = Val(DataNewRow("全年預算數") & "") + Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                                DataNewRow("保留標餘款") = PayGroupDT.Rows(i)("標餘款")
                                DataNewRow("剩餘可用數") = DataNewRow("全年可用數") - DataNewRow("全年簽證數") - DataNewRow("保留標餘款")
                                DataNewRow("預算來源") = acvBgtSourceName
                                DataNewRow("承辦業務") = acvBizName
                                DataNewRow("支出性質") = acvAccKindName
                                DataNewRow("計畫名稱") = plnPlanName
                                DataNewRow("計畫名稱1") = plnPlanName1
                                DataNewRow("計畫名稱2") = plnPlanName2
                                DataNewRow("計畫名稱3") = plnPlanName3
                                DataNewRow("用途別科目") = oulOutlayName
                                DataNewRow("預算單位") = acmBgtUnitName
                                ' The label says 本月 only when the slice is one whole month: same
                                ' year and month, starting on day 1 and ending on the month's last
                                ' day. 112/3/1–112/3/31 qualifies; 112/3/5–112/3/31 gets 本期間.
                                If Val(TmpDate(0).Split("/")(0)) = Val(TmpDate(1).Split("/")(0)) And Val(TmpDate(0).Split("/")(1)) = Val(TmpDate(1).Split("/")(1)) And Val(TmpDate(0).Split("/")(2)) = 1 And Val(TmpDate(1).Split("/")(2)) = DateTime.DaysInMonth(TmpDate(1).Split("/")(0) + 1911, TmpDate(1).Split("/")(1)) Then
                                    DataNewRow("摘要") = "        截至本月止累計數 "
                                Else
                                    DataNewRow("摘要") = "        截至本期間止累計數 "
                                End If
                                ' On the total row the detail columns carry cumulative figures:
                                ' 動支編號 holds 累計分配數, 簽證金額 holds 會簽數 plus 標餘款, 決標日期 holds 標餘款, 決標金額
                                ' holds 決標數 and 動支金額 holds 會簽數.
                                DataNewRow("動支編號") = Format(Val(AccPayGroupDT.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")

                                DataNewRow("簽證金額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") + Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")


                                DataNewRow("決標日期") = Format(Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")

                                DataNewRow("決標金額") = Format(Val(AccPayGroupDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                                DataNewRow("動支金額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")


                                ' 暫付日期 holds 累計分配數 less 標餘款 and 會簽數: 500000 − 20000 − 300000 gives
                                ' 180,000.
                                DataNewRow("暫付日期") = Format(Val(AccPayGroupDT.Rows(0)("累計分配數") & "") - Val(AccPayGroupDT.Rows(0)("標餘款") & "") - Val(AccPayGroupDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")

                                DataNewRow("暫付金額") = Format(Val(AccPayGroupDT.Rows(0)("暫付數") & "") _
                                  , "#,##0;(#,##0);""")
                                DataNewRow("實支日期") = Format(Val(AccPayGroupDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                                DataNewRow("實支金額") = Format(Val(AccPayGroupDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "

                                ' The balance is 會簽數 less 實支數 and 暫付數: 300000 − 120000 − 50000
                                ' gives 130,000.
                                DataNewRow("動支餘額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") _
                                  - Val(AccPayGroupDT.Rows(0)("實支數") & "") _
                                  - Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                                DataNewRow("暫付金額1") = Format(Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                                DataNewRow("實支金額1") = Format(Val(AccPayGroupDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""")
                                DataNewRow("繳回金額") = Format(Val(AccPayGroupDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                                DataNewRow("簽證金額1") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") + Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                                DataDT.Rows.Add(DataNewRow)
                            End If

                        Next
                    Else
                        ' A group with no ledger rows still gets a group number and one total row.
                        ' DataNo is fixed at 2, and the cumulative columns are the same as on the
                        ' total row above.
                        DataNewRow = DataDT.NewRow
                        DataGroupNo = DataGroupNo + 1
                        Dim AccPayGroupDT As DataTable
                        AccPayGroupDT = GetPayGroupDT(, TmpDate(1), , atoi(acmYear), , atoi(acvOutlayYear1), _
                                     acvBgtSourceNo, acvAccKindNo, acmBgtUnitNo1, _
                                     acmWorkUnitNo1, acvBizCode1, plnPlanCode1, oulOutlayCode1, acmWorkUserNo, _
                                     acmMemo, acmPayName, acmWordNum, acmProdCaseNum, _
                                     ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, , , , 2, , , CInt(TmpDate(1).Split("/")(1)), -1, Filter, True, True, True, True, True _
                                     , 1, , 3, 0 _
                                     , False, parAccNoFlag, "-1", TmpTable1, myConn, , False)

                        DataNewRow = DataDT.NewRow

                        '獨立總和
                        DataNewRow("DataGroupNo") = Format(DataGroupNo, "00#")
                        DataNewRow("DataNo") = 2
                        DataNewRow("DataDate") = "中華民國" & TmpDate(0).Split("/")(0) & "年" & TmpDate(0).Split("/")(1) & "月" & TmpDate(0).Split("/")(2) & "日  至 " & TmpDate(1).Split("/")(0) & "年" & TmpDate(1).Split("/")(1) & "月" & TmpDate(1).Split("/")(2) & "日"

                        DataNewRow("增減調整數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                        DataNewRow("全年預算數") = Val(PayGroupDT.Rows(i)("預算金額").split(";")(0))
                        DataNewRow("全年簽證數") = PayGroupDT.Rows(i)("會簽數")
                        DataNewRow("全年可用數") = Val(DataNewRow("全年預算數") & "") + Val(PayGroupDT.Rows(i)("預算金額").split(";")(1)) + Val(PayGroupDT.Rows(i)("預算金額").split(";")(2))
                        DataNewRow("保留標餘款") = PayGroupDT.Rows(i)("標餘款")
                        DataNewRow("剩餘可用數") = DataNewRow("全年可用數") - DataNewRow("全年簽證數") - DataNewRow("保留標餘款")
                        DataNewRow("預算來源") = acvBgtSourceName
                        DataNewRow("承辦業務") = acvBizName
                        DataNewRow("支出性質") = acvAccKindName
                        DataNewRow("計畫名稱") = plnPlanName
                        DataNewRow("計畫名稱1") = plnPlanName1
                        DataNewRow("計畫名稱2") = plnPlanName2
                        DataNewRow("計畫名稱3") = plnPlanName3
                        DataNewRow("用途別科目") = oulOutlayName
                        DataNewRow("預算單位") = acmBgtUnitName
                        If Val(TmpDate(0).Split("/")(0)) = Val(TmpDate(1).Split("/")(0)) And Val(TmpDate(0).Split("/")(1)) = Val(TmpDate(1).Split("/")(1)) And Val(TmpDate(0).Split("/")(2)) = 1 And Val(TmpDate(1).Split("/")(2)) = DateTime.DaysInMonth(TmpDate(1).Split("/")(0) + 1911, TmpDate(1).Split("/")(1)) Then
                            DataNewRow("摘要") = "        截至本月止累計數 "
                        Else
                            DataNewRow("摘要") = "        截至本期間止累計數 "
                        End If

                        DataNewRow("動支編號") = Format(Val(AccPayGroupDT.Rows(0)("累計分配數") & ""), "#,##0;(#,##0);""")

                        DataNewRow("簽證金額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") + Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                        DataNewRow("決標日期") = Format(Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")

                        DataNewRow("決標金額") = Format(Val(AccPayGroupDT.Rows(0)("決標數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("動支金額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")

                        DataNewRow("暫付日期") = Format(Val(AccPayGroupDT.Rows(0)("累計分配數") & "") - Val(AccPayGroupDT.Rows(0)("標餘款") & "") - Val(AccPayGroupDT.Rows(0)("會簽數") & ""), "#,##0;(#,##0);""")


                        DataNewRow("暫付金額") = Format(Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("實支日期") = Format(Val(AccPayGroupDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")

                        DataNewRow("實支金額") = Format(Val(AccPayGroupDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""") & " "

                        DataNewRow("動支餘額") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") - Val(AccPayGroupDT.Rows(0)("實支數") & "") _
                                  - Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")

                        DataNewRow("暫付金額1") = Format(Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("實支金額1") = Format(Val(AccPayGroupDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("繳回金額") = Format(Val(AccPayGroupDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                        DataNewRow("簽證金額1") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") + Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")
                        DataNewRow("暫付金額1") = Format(Val(AccPayGroupDT.Rows(0)("暫付數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("實支金額1") = Format(Val(AccPayGroupDT.Rows(0)("實支數") & ""), "#,##0;(#,##0);""")
                        DataNewRow("繳回金額") = Format(Val(AccPayGroupDT.Rows(0)("繳回款") & ""), "#,##0;(#,##0);""")
                        DataNewRow("簽證金額1") = Format(Val(AccPayGroupDT.Rows(0)("會簽數") & "") + Val(AccPayGroupDT.Rows(0)("標餘款") & ""), "#,##0;(#,##0);""")


                        DataDT.Rows.Add(DataNewRow)

                    End If


                End With
            Next
        Next

            PayBookDT = DataDT
            DataDT.Dispose()
            Return PayBookDT
        Catch ex As Exception
            ' The exception is rethrown unchanged, and the Finally block still runs.
            Throw
        Finally
            ' CloseConn and the final OnlyRunCheck call with True run whether the report finished
            ' or failed inside the Try.
            CloseConn(myConn)
            OnlyRunCheck(, , True)
        End Try
    End Function
End Class
