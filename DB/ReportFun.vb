Namespace DB.LSBAct.DAT

    ''' <summary>The payment-detail set, budget groups and the ledger lines that the reports read.</summary>
    Public Module ReportFun

        ' The pay-detail set: one row for each piece of committed money, as it stands up to
        ' EDateStr. acvMoney_Kind tells the piece: 1 what a commitment line (actVisa) still holds,
        ' 2 what a level-1 line (actVisa1) holds, 3 what an award (actVisa2) has not yet paid,
        ' 11 a payment (actPayVisa, a prepayment when acvPrePayFlag is "1") less what its
        ' settlements took and returned, 12 a settlement or return (actPayVisa1; acvAdjustMoney is the money
        ' returned). A commitment or level-1 line's own row is flagged acvMoney_ResFlag 3 when
        ' awards took from it (what it holds is then 標餘款), a commitment line's 2 when level-1
        ' lines took from it (its money went on to them), else 1; every other row 1. Document
        ' levels that a row does not reach are 0, payment parts NULL. VMoney ... PV1Money are the
        ' amounts of the lines above it.

        Private ReadOnly PayDetailColumns() As String = {"acmYear", "acmNo", "acmNoPrv", "acmNo1", "acmNo2", "acvNo", "acvNo1", "acvNo2",
            "acvSubNo", "acvSubNo1", "acpPayYear", "acpPayYear1", "acpPayNo", "acpPayNo1", "acvOutlayYear", "acvOutlayCode", "acvPlanCode",
            "acvBgtSourceCode", "acvAccKind", "acvBizCode", "acvBgtDepCode", "acvMemo", "acvMoney", "acvAdjustMoney", "acvMoney_Kind",
            "acvMoney_ResFlag", "acvPrePayFlag", "acmPayName", "acmWorkUnitNo", "acmMarkDateM1", "acmMarkDateM2", "acpMarkDateP",
            "acpMarkDateP1", "VMoney", "V1Money", "V2Money", "PVMoney", "PV1Money"}

        ''' <summary>
        ''' The SELECT of the pay-detail set from SDateStr (when given) up to EDateStr, Minguo or
        ''' Western dates, of the documents of acmYear (every year for 0); Kind, the callers' report
        ''' kind, does not change the rows. The dates go in as literals, the text being spliced
        ''' into the callers' queries. The five flags let each
        ''' kind's row keep its whole amount when False (UserRes1Flag False leaves out the kind-1
        ''' rows); parPassMod, a list such as "1,2,3,6,7", keeps the rows whose document is in
        ''' one of those pass states.
        ''' </summary>
        Public Function GetPayDetailSQL(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal Kind As Integer = 0, Optional ByVal acmYear As Integer = 0,
                Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal parPassMod As String = Nothing, Optional ByVal p11 As Integer = 0, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing,
                Optional ByVal p14 As Object = Nothing, Optional ByVal p15 As Object = Nothing, Optional ByVal p16 As Object = Nothing, Optional ByVal p17 As Object = Nothing) As String
            ' E and S are quoted Western dates, or "" when the text is missing or no date. An
            ' unreadable end date therefore drops every upper bound, both on the parts and inside
            ' the subtotals below.
            Dim E As String = DateLiteral(EDateStr, 31)
            Dim S As String = DateLiteral(SDateStr, 1)
            ' UpTo bounds only the end and is used inside the subtotals. Within adds the start and
            ' is used only on each part's own document date. So SDateStr chooses which rows
            ' appear, while what was taken from a row counts from its beginning up to EDateStr.
            Dim UpTo As Func(Of String, String) = Function(Col) If(E = "", "", " And " & Col & " <= " & E)
            Dim Within As Func(Of String, String) = Function(Col) UpTo(Col) & If(S = "", "", " And " & Col & " >= " & S)
            ' "1,2,3,6,7" becomes " And M.acmPassMod In (1,2,3,6,7)". Each item goes through CInt,
            ' so an item that is not a number throws before any SQL is run.
            Dim Passed As Func(Of String, String) = Function(Col) If(parPassMod & "" = "", "", " And " & Col & " In (" & String.Join(",", parPassMod.Split(","c).Select(Function(m) CInt(m))) & ")")
            ' Every part joins the commitment line as V, so this one condition serves all five
            ' parts.
            Dim Year As String = If(acmYear > 0, " And V.acmYear = " & acmYear, "")
            ' With the flag set, the children's sum is subtracted right after the row's amount, so
            ' the row holds what is left. With it clear, the row keeps its whole amount.
            Dim Taken As Func(Of Boolean, String, String) = Function(Flag, Children) If(Flag, " - (" & Children & ")", "")
            ' The money that the lines below a line took from it up to EDateStr.
            Dim LevelOne As String = "IsNull((Select Sum(Y.acvMoney) From actVisa1 Y Join actMain1 YM On YM.acmYear = Y.acmYear And YM.acmNo = Y.acmNo And YM.acmNo1 = Y.acmNo1 " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo" & UpTo("YM.acmMarkDate") & "), 0)"
            ' With "0","0" only awards with acmNo1 and acvNo1 of 0 are summed, so a commitment row
            ' counts only the awards placed directly under it. The level-1 rows pass their own
            ' numbers.
            Dim Awards As Func(Of String, String, String) = Function(No1, VNo1) "IsNull((Select Sum(Y.acvMoney) From actVisa2 Y Join actMain2 YM On YM.acmYear = Y.acmYear And YM.acmNo = Y.acmNo And YM.acmNo1 = Y.acmNo1 And YM.acmNo2 = Y.acmNo2 " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo And Y.acmNo1 = " & No1 & " And Y.acvNo1 = " & VNo1 & UpTo("YM.acmMarkDate") & "), 0)"
            ' Payments are matched on all four level numbers, with 0 for a level the row lacks. A
            ' commitment row therefore subtracts only payments with no level-1 or award part, and
            ' an award row only those against that award.
            Dim Paid As Func(Of String, String, String, String, String) = Function(No1, VNo1, No2, VNo2) "IsNull((Select Sum(Y.acvMoney) From actPayVisa Y Join actPay YP On YP.acmYear = Y.acmYear And YP.acmNo = Y.acmNo And YP.acmNo1 = Y.acmNo1 And YP.acpPayYear = Y.acpPayYear And YP.acpPayNo = Y.acpPayNo " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo And Y.acmNo1 = " & No1 & " And Y.acvNo1 = " & VNo1 & " And Y.acmNo2 = " & No2 & " And Y.acvNo2 = " & VNo2 & UpTo("YP.acpMarkDate") & "), 0)"
            ' Matched on the payment's full key, acvSubNo included. Each settlement takes its
            ' amount plus the money returned. For example, payment 1000 with a settlement of 700
            ' and 100 returned leaves 1000 - (700 + 100) = 200 on the payment row.
            Dim Settled As Func(Of String, String) = Function(PV) "IsNull((Select Sum(Y.acvMoney + IsNull(Y.acvAdjustMoney, 0)) From actPayVisa1 Y Join actPay1 YP On YP.acmYear = Y.acmYear And YP.acmNo = Y.acmNo And YP.acpPayYear = Y.acpPayYear And YP.acpPayNo = Y.acpPayNo And YP.acpPayNo1 = Y.acpPayNo1 " &
                "Where Y.acmYear = " & PV & ".acmYear And Y.acmNo = " & PV & ".acmNo And Y.acvNo = " & PV & ".acvNo And Y.acmNo1 = " & PV & ".acmNo1 And Y.acvNo1 = " & PV & ".acvNo1 And Y.acmNo2 = " & PV & ".acmNo2 And Y.acvNo2 = " & PV & ".acvNo2 " &
                "And Y.acpPayYear = " & PV & ".acpPayYear And Y.acpPayNo = " & PV & ".acpPayNo And Y.acvSubNo = " & PV & ".acvSubNo" & UpTo("YP.acpMarkDate") & "), 0)"
            ' These are left joins, so V1, M1, V2 and M2 are NULL where the row hangs directly
            ' under a higher level. The IsNull chains in the parts then fall back to the level
            ' above.
            Dim Levels As String = " Left Join actVisa1 V1 On V1.acmYear = X.acmYear And V1.acmNo = X.acmNo And V1.acvNo = X.acvNo And V1.acmNo1 = X.acmNo1 And V1.acvNo1 = X.acvNo1 " &
                " Left Join actMain1 M1 On M1.acmYear = X.acmYear And M1.acmNo = X.acmNo And M1.acmNo1 = X.acmNo1 " &
                " Left Join actVisa2 V2 On V2.acmYear = X.acmYear And V2.acmNo = X.acmNo And V2.acvNo = X.acvNo And V2.acmNo1 = X.acmNo1 And V2.acvNo1 = X.acvNo1 And V2.acmNo2 = X.acmNo2 And V2.acvNo2 = X.acvNo2 " &
                " Left Join actMain2 M2 On M2.acmYear = X.acmYear And M2.acmNo = X.acmNo And M2.acmNo1 = X.acmNo1 And M2.acmNo2 = X.acmNo2 "
            ' Every part joins back to the commitment line V and its main document M, which the
            ' subtotals, the Year condition and the payee fallbacks name.
            Dim Line As String = " Join actVisa V On V.acmYear = X.acmYear And V.acmNo = X.acmNo And V.acvNo = X.acvNo Join actMain M On M.acmYear = V.acmYear And M.acmNo = V.acmNo "
            ' Typed NULLs give each Union All part columns of the same type.
            ' CreatePayDetailTmpDT's Select Into takes the column types from them.
            Const NI As String = "CAST(NULL AS int)", ND As String = "CAST(NULL AS datetime)", NM As String = "CAST(NULL AS money)"
            ' The outlay year and code come from the level-1 line where there is one, else from
            ' the commitment line.
            Dim Plan As String = "IsNull(V1.acvOutlayYear, V.acvOutlayYear), IsNull(V1.acvOutlayCode, V.acvOutlayCode), "
            ' The source, account kind and business always come from the commitment line.
            ' acvBgtDepCode is always NULL in this set, so the reports' IsNull(EV.acvBgtDepCode,
            ' M.acmBgtUnitNo) falls to the main document.
            Dim Lines As String = "V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, CAST(NULL AS varchar(10)), "
            Dim Parts As New List(Of String)
            If UserRes1Flag Then Parts.Add(Row("V.acmYear, V.acmNo, V.acmNo, 0, 0, V.acvNo, 0, 0, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                "V.acvOutlayYear, V.acvOutlayCode, V.acvPlanCode, " & Lines & "V.acvMemo, V.acvMoney" & Taken(Kind1Res2_3_11Flag, LevelOne & " + " & Awards("0", "0") & " + " & Paid("0", "0", "0", "0")) & ", " & NM & ", 1, " &
                "(Case When " & Awards("0", "0") & " <> 0 Then 3 When " & LevelOne & " <> 0 Then 2 Else 1 End), CAST(NULL AS char(1)), M.acmPayName, M.acmWorkUnitNo, " & ND & ", " & ND & ", " & ND & ", " & ND & ", V.acvMoney, " & NM & ", " & NM & ", " & NM & ", " & NM,
                " From actVisa V Join actMain M On M.acmYear = V.acmYear And M.acmNo = V.acmNo Where 1 = 1" & Within("M.acmMarkDate") & Year & Passed("M.acmPassMod")))
            ' actVisa1 is joined a second time as V1 on its own key, so X and V1 are the same row.
            ' This lets the Plan text and the IsNull chains name V1 here as in the later parts.
            ' The row is dated by M1's mark date, and its flag is only 3 or 1.
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, 0, X.acvNo, X.acvNo1, 0, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                Plan & "IsNull(V1.acvPlanCode, V.acvPlanCode), " & Lines & "X.acvMemo, X.acvMoney" & Taken(Kind2Res3_11Flag, Awards("X.acmNo1", "X.acvNo1") & " + " & Paid("X.acmNo1", "X.acvNo1", "0", "0")) & ", " & NM & ", 2, " &
                "(Case When " & Awards("X.acmNo1", "X.acvNo1") & " <> 0 Then 3 Else 1 End), CAST(NULL AS char(1)), IsNull(M1.acmPayName, M.acmPayName), IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), M1.acmMarkDate, " & ND & ", " & ND & ", " & ND & ", V.acvMoney, X.acvMoney, " & NM & ", " & NM & ", " & NM,
                " From actVisa1 X" & Line & " Join actVisa1 V1 On V1.acmYear = X.acmYear And V1.acmNo = X.acmNo And V1.acvNo = X.acvNo And V1.acmNo1 = X.acmNo1 And V1.acvNo1 = X.acvNo1 " &
                " Join actMain1 M1 On M1.acmYear = X.acmYear And M1.acmNo = X.acmNo And M1.acmNo1 = X.acmNo1 Where 1 = 1" & Within("M1.acmMarkDate") & Year & Passed("M1.acmPassMod")))
            ' An award row subtracts only the payments on that award and is always flagged 1. V1
            ' and M1 come through the left joins, so an award directly under a commitment line
            ' takes its plan and payee from V and M.
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                Plan & "IsNull(V1.acvPlanCode, V.acvPlanCode), " & Lines & "X.acvMemo, X.acvMoney" & Taken(Kind3Res11Flag, Paid("X.acmNo1", "X.acvNo1", "X.acmNo2", "X.acvNo2")) & ", " & NM & ", 3, 1, CAST(NULL AS char(1)), " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, " & ND & ", " & ND & ", V.acvMoney, V1.acvMoney, X.acvMoney, " & NM & ", " & NM,
                " From actVisa2 X" & Line & Levels & " Where 1 = 1" & Within("M2.acmMarkDate") & Year & Passed("M2.acmPassMod")))
            ' The prepayment flag comes from the payment header P. The plan code comes first from
            ' the payment line, then the level-1 line, then the commitment line. The memo is NULL,
            ' so the reports fall back to the documents' memos. Settled also subtracts the
            ' returned money.
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, X.acvSubNo, " & NI & ", X.acpPayYear, " & NI & ", X.acpPayNo, " & NI & ", " &
                Plan & "IsNull(X.acvPlanCode, IsNull(V1.acvPlanCode, V.acvPlanCode)), " & Lines & "CAST(NULL AS nvarchar(200)), X.acvMoney" & Taken(Kind11Res12Flag, Settled("X")) & ", " & NM & ", 11, 1, P.acpPrePayFlag, " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, P.acpMarkDate, " & ND & ", V.acvMoney, V1.acvMoney, V2.acvMoney, X.acvMoney, " & NM,
                " From actPayVisa X Join actPay P On P.acmYear = X.acmYear And P.acmNo = X.acmNo And P.acmNo1 = X.acmNo1 And P.acpPayYear = X.acpPayYear And P.acpPayNo = X.acpPayNo" & Line & Levels &
                " Where 1 = 1" & Within("P.acpMarkDate") & Year & Passed("P.acpPassMod")))
            ' Settlement rows subtract nothing and carry the returned money in acvAdjustMoney.
            ' Their prepayment flag is fixed at '0', so GetPayGroupDT counts them as paid and
            ' GetPayBookDT reads the prepayment from the payment header instead. PV links each row
            ' to its payment line for the plan and for PVMoney.
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, X.acvSubNo, X.acvSubNo1, X.acpPayYear, X.acpPayYear, X.acpPayNo, X.acpPayNo1, " &
                Plan & "IsNull(X.acvPlanCode, IsNull(PV.acvPlanCode, IsNull(V1.acvPlanCode, V.acvPlanCode))), " & Lines & "CAST(NULL AS nvarchar(200)), X.acvMoney, X.acvAdjustMoney, 12, 1, '0', " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, P.acpMarkDate, P1.acpMarkDate, V.acvMoney, V1.acvMoney, V2.acvMoney, PV.acvMoney, X.acvMoney",
                " From actPayVisa1 X Join actPay1 P1 On P1.acmYear = X.acmYear And P1.acmNo = X.acmNo And P1.acpPayYear = X.acpPayYear And P1.acpPayNo = X.acpPayNo And P1.acpPayNo1 = X.acpPayNo1 " &
                " Join actPayVisa PV On PV.acmYear = X.acmYear And PV.acmNo = X.acmNo And PV.acvNo = X.acvNo And PV.acmNo1 = X.acmNo1 And PV.acvNo1 = X.acvNo1 And PV.acmNo2 = X.acmNo2 And PV.acvNo2 = X.acvNo2 And PV.acpPayYear = X.acpPayYear And PV.acpPayNo = X.acpPayNo And PV.acvSubNo = X.acvSubNo " &
                " Join actPay P On P.acmYear = PV.acmYear And P.acmNo = PV.acmNo And P.acmNo1 = PV.acmNo1 And P.acpPayYear = PV.acpPayYear And P.acpPayNo = PV.acpPayNo" & Line & Levels &
                " Where 1 = 1" & Within("P1.acpMarkDate") & Year & Passed("P1.acpPassMod")))
            ' Union All keeps every row, duplicates included, and no order is set. Callers sort or
            ' group the set themselves.
            Return String.Join(" Union All ", Parts)
        End Function

        ''' <summary>A SELECT of the pay-detail columns from their expressions, in PayDetailColumns' order.</summary>
        Private Function Row(ByVal Expressions As String, ByVal FromWhere As String) As String
            ' Expressions holds the select list of one part as a single comma-separated text. It
            ' is split here so that each expression can take its PayDetailColumns name by
            ' position.
            Dim Exprs As New List(Of String)
            ' Depth counts the open parentheses, so commas inside IsNull(...), Cast(...) or a
            ' subquery do not split the list.
            Dim Depth As Integer = 0, Start As Integer = 0
            For i As Integer = 0 To Expressions.Length - 1
                If Expressions(i) = "("c Then Depth += 1
                If Expressions(i) = ")"c Then Depth -= 1
                ' A comma at depth 0 ends one expression and Start moves past it. For example,
                ' "IsNull(V1.x, V.x), 0" splits into "IsNull(V1.x, V.x)" and "0".
                If Expressions(i) = ","c AndAlso Depth = 0 Then Exprs.Add(Expressions.Substring(Start, i - Start).Trim) : Start = i + 1
            Next
            ' The text after the last top-level comma is the final expression, which no comma
            ' closes.
            Exprs.Add(Expressions.Substring(Start).Trim)
            ' The i-th expression takes the i-th name, so each part must give exactly as many
            ' expressions as PayDetailColumns has names. An extra one fails on the index.
            ' FromWhere is appended directly and must start with a space.
            Return " Select " & String.Join(", ", Exprs.Select(Function(x, i) x & " As " & PayDetailColumns(i))) & FromWhere
        End Function

        ''' <summary>A date text as a quoted Western date, or "" for none.</summary>
        Private Function DateLiteral(ByVal DateStr As String, ByVal DayMode As Integer) As String
            ' DayMode is passed on to StrToDate: the callers use 31 for end dates and 1 for start
            ' dates.
            Dim WDate As String = ToolsFun.WebDateFun.StrToDate(DateStr, DayMode)
            ' Empty or unreadable text gives "", which GetPayDetailSQL and GetPayBookDT read as no
            ' bound.
            If Not IsDate(WDate) Then Return ""
            ' The slashes are escaped so the separator is "/" whatever the culture's date
            ' separator is, for example '2024/05/31'.
            Return "'" & CDate(WDate).ToString("yyyy\/MM\/dd") & "'"
        End Function

        ''' <summary>
        ''' Puts the pay-detail set (GetPayDetailSQL's rows) into the ## table TmpTableName on Conn,
        ''' opening it when closed and leaving it open, since the table lives as long as Conn's
        ''' session; returns the table's name.
        ''' </summary>
        Public Function CreatePayDetailTmpDT(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal Kind As Integer = 2, Optional ByVal acmYear As Integer = 0,
                Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal TmpTableName As String = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal parReloadFlag As Boolean = False, Optional ByVal parPassMod As String = Nothing) As String
            ' "##" is added unless the name already has it, so "Pay1" and "##Pay1" name the same
            ' global temporary table. TmpTableName must be given: Nothing fails at StartsWith.
            Dim Name As String = If(TmpTableName.StartsWith("##"), TmpTableName, "##" & TmpTableName)
            ' The table is dropped and rebuilt on every call, whatever parReloadFlag says. Select
            ' Into takes its columns and types from the union, wrapped as the derived table EV.
            ToolsFun.MsDbFun.GetDbVal("Drop Table If Exists " & Name & "; Select * Into " & Name & " From (" &
                GetPayDetailSQL(EDateStr, SDateStr, Kind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, parPassMod) & ") EV", Nothing, Conn)
            ' The name comes back with "##". It is meant to be passed as PayDetailTmpTable to
            ' GetPayGroupDT or GetPayBookDT on the same Conn.
            Return Name
        End Function

        ''' <summary>
        ''' The budget of the plans under PlanCode in the outlay year OutlayYear for the year acmYear
        ''' up to EDateStr: budgets, additions and transfers alike.
        ''' </summary>
        Public Function GetBudgetVal(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0,
                Optional ByVal p6 As Object = Nothing, Optional ByVal OutlayYear As String = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing, Optional ByVal p10 As Object = Nothing,
                Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal p14 As Object = Nothing, Optional ByVal p15 As Object = Nothing,
                Optional ByVal p16 As Integer = 0, Optional ByVal p17 As Integer = 0, Optional ByVal p18 As Integer = 0, Optional ByVal p19 As Integer = 0) As Object
            ' A budget row without its own bgtDate is dated by its set through the left join. SQL
            ' Sum gives NULL when no row matches.
            Dim Cmd As New SqlCommand(" Select Sum(B.bgtMoney) From bgtBudget B Left Join bgtBudgetSet BS On BS.bgsYear = B.bgtYear And BS.bgsNo = B.bgsNo " &
                " Where B.bgtYear = @acmYear And B.bgtOutlayYear = @OutlayYear And B.bgtPlanCode Like @PlanCode + '%' And IsNull(B.bgtDate, BS.bgsDate) <= @EDate ")
            Cmd.Parameters.AddWithValue("@acmYear", acmYear)
            ' Val reads the leading number of the text: "113" gives 113, and Nothing or
            ' non-numeric text gives 0.
            Cmd.Parameters.AddWithValue("@OutlayYear", CInt(Val(OutlayYear)))
            Cmd.Parameters.AddWithValue("@PlanCode", PlanCode & "")
            ' Only the end date bounds the sum. SDateStr, EMonth and SMonth are not read here.
            Cmd.Parameters.Add("@EDate", SqlDbType.DateTime).Value = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
            Return ToolsFun.MsDbFun.GetDbVal(Cmd)
        End Function

        ''' <summary>The key of each group character: its column, as the report calls it, from the facts F.</summary>
        Private ReadOnly GroupKeys As New Dictionary(Of Char, String) From {
            {"帳"c, "F.acmTeaCode"}, {"門"c, "F.acvAccKind"}, {"來"c, "F.acvBgtSourceCode"}, {"預"c, "F.acmBgtUnitNo"}, {"申"c, "F.acmWorkUnitNo"},
            {"計"c, "CP.plnPlanCode"}, {"用"c, "CU.oulOutlayCode"}, {"版"c, "F.acvOutlayYear"}, {"承"c, "F.acvBizCode"}, {"辦"c, "F.acmWorkUserNo"},
            {"分"c, "SP.plnPlanCode"}, {"工"c, "SP.plnPlanCode"}}

        ''' <summary>
        ''' One row for each group that GroupOrder names (帳 team, 門 account kind, 來 budget source,
        ''' 預 budget unit, 申 work unit, 計 plan and 用 outlay at the levels plnLevel and oulLevel
        ''' give, each within its code year, 版 code year, 承 business, 辦 the one who handles it,
        ''' 分 or 工 the plan at SubPlanLevel; 總, 群 and the other characters group nothing), with
        ''' the budget up to EDateStr and its execution in the pay-detail set (PayDetailTmpTable when
        ''' given, else built from EDateStr/SDateStr or the months EMonth/SMonth). 預算金額 is
        ''' "budget;added;transferred", 凍結節約刪減數 "frozen;saved;cut" (budget kinds 1, 2, 3),
        ''' 原分配預算數 "budget;transferred in;transferred out"; the columns the callers work out
        ''' start at 0. Its SQL and parameters come back in SQL and Params.
        ''' </summary>
        Public Function GetPayGroupDT(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing,
                Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0,
                Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing,
                Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing,
                Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing,
                Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing,
                Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False,
                Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByVal plnLevel As String = Nothing,
                Optional ByVal oulLevel As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByRef SQL As String = Nothing,
                Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1,
                Optional ByVal Filter As String = Nothing, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True,
                Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = Nothing, Optional ByVal SubPlanLevel As Integer = 3,
                Optional ByVal TopCnt As Integer = 0, Optional ByVal SDateChkMarkFlag As Boolean = False, Optional ByVal parAccNoFlag As String = "0",
                Optional ByVal parBgtKind As String = "-1", Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal Conn As SqlConnection = Nothing,
                Optional ByVal p46 As Object = Nothing, Optional ByVal p47 As Boolean = False, Optional ByVal parPassMod As String = Nothing,
                Optional ByVal parBgtWhereTxt As String = Nothing, Optional ByVal acpIsAudit As String = "1") As DataTable
            ' Months of the accounting year stand for its dates: EMonth 5 of 113 ends on 2024/05/31.
            If EMonth > 0 Then EDateStr = acmYear & "/" & EMonth & "/" & Date.DaysInMonth(acmYear + 1911, EMonth)
            ' The start month opens on its first day: SMonth 2 of year 113 gives "113/2/1". Both
            ' date texts are then read by StrToDate in the steps below.
            If SMonth > 0 Then SDateStr = acmYear & "/" & SMonth & "/1"
            ' One collection gathers the parameters of the execution filters and of the budget
            ' conditions. It is handed to the query and back out through Params.
            Dim P As New ToolsFun.DbClass.ParameterCollection
            ' PayFilters adds a parameter such as @acmYear only under its own test. Each budget
            ' condition below repeats that same test, so it never names a parameter that was not
            ' added.
            Dim Pay As String = PayFilters(P, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode,
                                           acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Filter)
            ' Only payment-level rows (kinds 11 and 12) are checked. A kind-12 row joins AP on its
            ' payment's number, so it follows its payment's audit flag. A row with no matching
            ' header counts as audited, '1'.
            If acpIsAudit <> "" Then Pay &= " And (EV.acvMoney_Kind < 11 Or IsNull(AP.acpIsAudit, '1') = " & Param(P, "@acpIsAudit", acpIsAudit) & ")"
            ' The budget takes the filters that name budget columns too.
            Dim Bgt As String = " Where IsNull(B.bgtDate, BS.bgsDate) <= " & Param(P, "@EDate", CDate(ToolsFun.WebDateFun.StrToDate(EDateStr, 31)))
            ' Reuses the @acmYear that PayFilters added under the same acmYear > 0 test.
            If acmYear > 0 Then Bgt &= " And B.bgtYear = @acmYear"
            If acvOutlayYear > 0 Then Bgt &= " And B.bgtOutlayYear = @acvOutlayYear"
            If acvBgtSourceCode <> "" Then Bgt &= " And B.bgtBgtSourceCode = @acvBgtSourceCode"
            If acvAccKind <> "" Then Bgt &= " And B.bgtAccKind = @acvAccKind"
            If acmBgtUnitNo <> "" Then Bgt &= " And B.bgtDepCode = @acmBgtUnitNo"
            ' A budget row without a work unit counts for its budget unit, mirroring the execution
            ' side's fallback to the main document.
            If acmWorkUnitNo <> "" Then Bgt &= " And IsNull(B.bgtWorkUnitNo, B.bgtDepCode) = @acmWorkUnitNo"
            If acvBizCode <> "" Then Bgt &= " And B.bgtBizCode = @acvBizCode"
            ' Plan and outlay codes match by prefix on both sides, so "A01" also takes the budget
            ' of "A0101".
            If plnPlanCode <> "" Then Bgt &= " And B.bgtPlanCode Like @plnPlanCode + '%'"
            If oulOutlayCode <> "" Then Bgt &= " And B.bgtOutlayCode Like @oulOutlayCode + '%'"
            If acmTeaCode <> "" Then Bgt &= " And B.bgtTeaCode = @acmTeaCode"
            ' Budget kind 0 is this year's budget, 1 what earlier years carry in.
            If parBgtKind = "0" Then Bgt &= " And IsNull(B.bgtOutlayYear, B.bgtYear) = B.bgtYear"
            ' Any other parBgtKind, the default "-1" included, adds no budget-kind condition.
            If parBgtKind = "1" Then Bgt &= " And B.bgtOutlayYear < B.bgtYear"
            ' parBgtWhereTxt follows after one space as it stands, so it must start with "And".
            Bgt &= " " & parBgtWhereTxt
            ' A given temp table is used by name, so it must already exist on Conn's session.
            ' Otherwise the pay-detail SQL goes in as a derived table. The Kind 2 passed does not
            ' change the rows.
            Dim Source As String = If(PayDetailTmpTable <> "", PayDetailTmpTable, "(" & GetPayDetailSQL(EDateStr, SDateStr, 2, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, parPassMod) & ")")
            ' The cumulative allocation counts monthly amounts up to this month: EMonth when
            ' given, else the month of the end date.
            Dim Month As Integer = If(EMonth > 0, EMonth, CDate(ToolsFun.WebDateFun.StrToDate(EDateStr, 31)).Month)
            ' Execution rows and budget rows share one column layout, each giving zeros where the
            ' other has values, so one Sum per group adds both. Budget rows carry a NULL handler,
            ' while execution rows carry '' at least. A kind-4 budget row of -300 gives Bgt2 -300
            ' and TransOut 300. Paid and PrePaid count only payments made in the document's own
            ' year.
            Dim Facts As String =
                " Select M.acmTeaCode, EV.acvAccKind, EV.acvBgtSourceCode, IsNull(NullIf(IsNull(EV.acvBgtDepCode, M.acmBgtUnitNo), ''), M.acmWorkUnitNo) As acmBgtUnitNo, " &
                " IsNull(EV.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, EV.acvPlanCode, EV.acvOutlayCode, EV.acvOutlayYear, EV.acvBizCode, IsNull(M.acmWorkUserNo, '') As acmWorkUserNo, " &
                " 0 As Bgt0, 0 As Bgt1, 0 As Bgt2, 0 As TransIn, 0 As TransOut, 0 As Frozen, 0 As Saved, 0 As Cut, 0 As Alloc, " &
                " (Case When IsNull(EV.acvPrePayFlag, '0') <> '1' And EV.acvMoney_Kind >= 11 And EV.acmYear = IsNull(EV.acpPayYear1, EV.acpPayYear) Then EV.acvMoney Else 0 End) As Paid, " &
                " (Case When IsNull(EV.acvPrePayFlag, '0') = '1' And EV.acvMoney_Kind >= 11 And EV.acmYear = IsNull(EV.acpPayYear1, EV.acpPayYear) Then EV.acvMoney Else 0 End) As PrePaid, " &
                " (Case When EV.acvMoney_ResFlag <> 3 Or EV.acvMoney_Kind Not In (1, 2) Then EV.acvMoney Else 0 End) As Visa, " &
                " (Case When EV.acvMoney_ResFlag = 3 And EV.acvMoney_Kind In (1, 2) Then EV.acvMoney Else 0 End) As Surplus, " &
                " (Case When EV.acvMoney_Kind = 3 Then EV.V2Money Else 0 End) As Awarded, (Case When EV.acvMoney_Kind = 3 Then EV.acvMoney Else 0 End) As AwardOpen, " &
                " (Case When EV.acvMoney_Kind = 12 Then IsNull(EV.acvAdjustMoney, 0) Else 0 End) As Back " &
                " From " & Source & " EV Join actMain M On M.acmYear = EV.acmYear And M.acmNo = EV.acmNo " &
                " Left Join actPay AP On AP.acmYear = EV.acmYear And AP.acmNo = EV.acmNo And AP.acmNo1 = EV.acmNo1 And AP.acpPayYear = EV.acpPayYear And AP.acpPayNo = EV.acpPayNo" & Pay &
                " Union All Select B.bgtTeaCode, B.bgtAccKind, B.bgtBgtSourceCode, B.bgtDepCode, IsNull(B.bgtWorkUnitNo, B.bgtDepCode), B.bgtPlanCode, B.bgtOutlayCode, B.bgtOutlayYear, B.bgtBizCode, Null, " &
                " (Case When IsNull(B.bgtKind, '0') Not In ('1', '2', '3', '4') And IsNull(B.bgtBgtSourceCode, '') Not In ('20', '30', '40', '50') Then B.bgtMoney Else 0 End), " &
                " (Case When IsNull(B.bgtKind, '0') Not In ('1', '2', '3', '4') And B.bgtBgtSourceCode In ('20', '30', '40', '50') Then B.bgtMoney Else 0 End), " &
                " (Case When B.bgtKind = '4' Then B.bgtMoney Else 0 End), (Case When B.bgtKind = '4' And B.bgtMoney > 0 Then B.bgtMoney Else 0 End), " &
                " (Case When B.bgtKind = '4' And B.bgtMoney < 0 Then -B.bgtMoney Else 0 End), (Case When B.bgtKind = '1' Then B.bgtMoney Else 0 End), " &
                " (Case When B.bgtKind = '2' Then B.bgtMoney Else 0 End), (Case When B.bgtKind = '3' Then B.bgtMoney Else 0 End), " &
                " (Case When IsNull(B.bgtKind, '0') Not In ('1', '2') Then IsNull((Select Sum(BM.bgtmMoney) From bgtMonth BM Where BM.bgtYear = B.bgtYear And BM.bgtNo = B.bgtNo And BM.bgtmMonth <= " & Month & "), 0) Else 0 End), " &
                " 0, 0, 0, 0, 0, 0, 0 From bgtBudget B Left Join bgtBudgetSet BS On BS.bgsYear = B.bgtYear And BS.bgsNo = B.bgsNo" & Bgt
            ' Keys keep the order in which GroupOrder first names them, so the grouping and
            ' sorting follow that order.
            Dim Keys As New List(Of String)
            ' The concatenation lets Nothing act as an empty order, which gives no keys and a
            ' single total row.
            For Each c As Char In GroupOrder & ""
                ' Characters without a key, such as 總 or 群, are skipped.
                If Not GroupKeys.ContainsKey(c) Then Continue For
                ' Plan and outlay codes exist per code year, so the code year is put before the
                ' first of them. For example, "計用" gives F.acvOutlayYear, CP.plnPlanCode,
                ' CU.oulOutlayCode.
                If "計用分工".IndexOf(c) >= 0 AndAlso Not Keys.Contains("F.acvOutlayYear") Then Keys.Add("F.acvOutlayYear")
                ' 分 and 工 share SP.plnPlanCode, and a repeated character adds nothing, so each
                ' column is grouped once.
                If Not Keys.Contains(GroupKeys(c)) Then Keys.Add(GroupKeys(c))
            Next
            Dim Joins As String = ""
            ' Each fact joins every plan whose code is a prefix of its own in the same code year.
            ' Without plnLevel its money appears once under each level. Being an inner join, it
            ' drops facts with no matching plan code.
            If Keys.Contains("CP.plnPlanCode") Then Joins &= " Join codPlanCode CP On CP.codCodeVer = F.acvOutlayYear And F.acvPlanCode Like CP.plnPlanCode + '%'" & LevelFilter("CP.plnLevel", plnLevel)
            ' The same prefix join applies to outlay codes, with oulLevel choosing which levels
            ' become groups.
            If Keys.Contains("CU.oulOutlayCode") Then Joins &= " Join codOutlayCode CU On CU.codCodeVer = F.acvOutlayYear And F.acvOutlayCode Like CU.oulOutlayCode + '%'" & LevelFilter("CU.oulLevel", oulLevel)
            ' Only the plan at exactly SubPlanLevel (3 by default) matches, so facts whose plan
            ' has no prefix at that level drop out.
            If Keys.Contains("SP.plnPlanCode") Then Joins &= " Join codPlanCode SP On SP.codCodeVer = F.acvOutlayYear And F.acvPlanCode Like SP.plnPlanCode + '%' And SP.plnLevel = " & SubPlanLevel
            ' Each key is named by the text after its dot, for example CP.plnPlanCode as
            ' plnPlanCode. SP takes SubPlanCode instead, so that it does not clash with a 計 plan
            ' column.
            Dim Named As List(Of String) = Keys.Select(Function(k) k & " As " & If(k = "SP.plnPlanCode", "SubPlanCode", k.Substring(k.IndexOf("."c) + 1))).ToList
            ' Each triple column joins three sums with ";" in the order the summary gives. The
            ' zero-valued money and rate columns are placeholders that the callers fill in. The
            ' remaining columns are plain sums of the fact columns.
            Dim Sums As String = "Convert(varchar(20), IsNull(Sum(F.Bgt0), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.Bgt1), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.Bgt2), 0)) As 預算金額, " &
                "Convert(varchar(20), IsNull(Sum(F.Frozen), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.Saved), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.Cut), 0)) As 凍結節約刪減數, " &
                "Convert(varchar(20), IsNull(Sum(F.Bgt0 + F.Bgt1), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.TransIn), 0)) + ';' + Convert(varchar(20), IsNull(Sum(F.TransOut), 0)) As 原分配預算數, " &
                String.Join("", {"預備金或追加減預算金額", "流入流出金額", "凍結數", "節約數", "刪減數", "未核銷會簽數", "可動支餘額", "流入金額", "流出金額", "流用後分配預算數"}.Select(Function(c) "Cast(0 As money) As " & c & ", ")) &
                "Cast(0 As float) As 執行率, Cast(0 As float) As 流入百分比, Cast(0 As float) As 流出百分比, Cast(Null As nvarchar(200)) As 流入流出說明, " &
                "IsNull(Sum(F.Alloc), 0) As 累計分配數, IsNull(Sum(F.Paid), 0) As 實支數, IsNull(Sum(F.PrePaid), 0) As 暫付數, IsNull(Sum(F.Visa), 0) As 會簽數, " &
                "IsNull(Sum(F.Surplus), 0) As 標餘款, IsNull(Sum(F.Awarded), 0) As 決標數, IsNull(Sum(F.AwardOpen), 0) As 決標未執行數, IsNull(Sum(F.Back), 0) As 繳回款"
            ' Without a handler key, Top limits the rows in SQL. With one, the limit waits until
            ' the budget rows have been merged below. No keys means no Group By, so one row totals
            ' everything.
            SQL = " Select " & If(TopCnt > 0 AndAlso Not Keys.Contains("F.acmWorkUserNo"), "Top " & TopCnt & " ", "") & String.Join("", Named.Select(Function(k) k & ", ")) & Sums & " From (" & Facts & ") F" & Joins &
                If(Keys.Count > 0, " Group By " & String.Join(", ", Keys) & " Order By " & String.Join(", ", Keys), "")
            ' SelectField names the plan as CP and the code year bare, as in a plan-grouped query.
            If SelectField <> "" Then
                ' SelectField is appended after G.*, so it must start with a comma. CP is joined
                ' on the exact plan code, which gives the group's own plan row.
                SQL = " Select G.*" & SelectField & " From (" & SQL & ") G" &
                    If(Keys.Contains("CP.plnPlanCode"), " Left Join codPlanCode CP On CP.codCodeVer = G.acvOutlayYear And CP.plnPlanCode = G.plnPlanCode", "")
            End If
            Params = P
            Dim Table As DataTable = ToolsFun.MsDbFun.GetDbTable(SQL, Params, Conn)
            ' A budget has no handler (辦): each handler's row takes the budget of its group's other keys.
            If Keys.Contains("F.acmWorkUserNo") Then
                ' Each named key's column name is the text after its last space. These are the
                ' columns that must match between a budget row and a handler row.
                Dim Others As List(Of String) = Named.Select(Function(n) n.Substring(n.LastIndexOf(" ") + 1)).Where(Function(c) c <> "acmWorkUserNo").ToList
                ' Only budget facts carry a NULL handler, so these rows hold each group's budget.
                ' Table.Select returns an array, so removing rows does not disturb the loop.
                For Each Budget As DataRow In Table.Select("acmWorkUserNo Is Null")
                    Dim Handlers = Table.Select("acmWorkUserNo Is Not Null").Where(Function(r) Others.All(Function(c) r(c).Equals(Budget(c)))).ToList
                    ' A group with budget but no handler row keeps its budget row as it is.
                    If Handlers.Count = 0 Then Continue For
                    For Each Row As DataRow In Handlers
                        For Each c As String In {"預算金額", "凍結節約刪減數", "原分配預算數", "累計分配數"}
                            ' Every handler row of the group shows the group's whole budget and
                            ' allocation, not a share of it.
                            Row(c) = Budget(c)
                        Next
                    Next
                    ' Once copied, the budget row is removed, so the group's budget is not listed
                    ' twice.
                    Table.Rows.Remove(Budget)
                Next
                ' With 辦, 筆數 counts the rows after that step.
                While TopCnt > 0 AndAlso Table.Rows.Count > TopCnt
                    ' Rows past TopCnt are removed from the end, so the first TopCnt rows in the
                    ' query's order stay.
                    Table.Rows.RemoveAt(TopCnt)
                End While
            End If
            Return Table
        End Function

        ''' <summary>
        ''' The detail lines of the budget-control ledger: one for each row of the pay-detail set
        ''' (PayDetailTmpTable when given, else built from the dates), with the commitment's date and
        ''' number, its memo and payee, and the amount of the row in the column its kind shows:
        ''' 簽證金額 the line's amount, 動支金額 what it draws (the award's when awarded), 標餘款 what the
        ''' award left over, 決標金額 the award, 暫付金額 a prepayment, 實支金額 a payment or a settlement
        ''' (轉正數 too when it settles a prepayment), 繳回款 money returned and 動支餘額 what is still
        ''' reserved; acmMonth and acmDay date the row, from SDateStr on when the set is handed in as
        ''' PayDetailTmpTable. SelectField is added to the select list, the
        ''' set named EV and actMain M. Its SQL and parameters come back in SQL and Params.
        ''' </summary>
        Public Function GetPayBookDT(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing,
                Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0,
                Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing,
                Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing,
                Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing,
                Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing,
                Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False,
                Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing,
                Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1,
                Optional ByVal Filter As String = Nothing, Optional ByVal parAccNoFlag As String = "0", Optional ByVal p30 As Integer = -1,
                Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal p33 As Boolean = False,
                Optional ByVal parPassMod As String = Nothing) As DataTable
            ' As in GetPayGroupDT, months of year acmYear replace the date texts: EMonth ends on
            ' its last day, SMonth starts on its first.
            If EMonth > 0 Then EDateStr = acmYear & "/" & EMonth & "/" & Date.DaysInMonth(acmYear + 1911, EMonth)
            If SMonth > 0 Then SDateStr = acmYear & "/" & SMonth & "/1"
            Dim P As New ToolsFun.DbClass.ParameterCollection
            ' The same shared filters and parameters as the group report, over EV and M.
            Dim Pay As String = PayFilters(P, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode,
                                           acmWorkUserNo, acmMemo, acmPayName, acmWordNum, acmProdCaseNum, ChkV2Flag, ChkV2ResFlag, ChkPrePayFlag, ChkNoFinalFlag, Filter)
            ' An inline set keeps all the default flags, so each row holds what is left after its
            ' children.
            Dim Source As String = If(PayDetailTmpTable <> "", PayDetailTmpTable, "(" & GetPayDetailSQL(EDateStr, SDateStr, 2, acmYear, , , , , , parPassMod) & ")")
            ' Each row is dated by its own document: the commitment for kind 1, the level-1 or
            ' award document for 2 and 3, the payment for 11, and the settlement for every other
            ' kind.
            Dim RowDate As String = "(Case EV.acvMoney_Kind When 1 Then M.acmMarkDate When 2 Then EV.acmMarkDateM1 When 3 Then EV.acmMarkDateM2 When 11 Then EV.acpMarkDateP Else EV.acpMarkDateP1 End)"
            ' A handed-in table may reach back before SDateStr, so the start bound is applied here
            ' on each row's own date. Checking DateLiteral first keeps CDate away from text that
            ' is not a date.
            If PayDetailTmpTable <> "" AndAlso DateLiteral(SDateStr, 1) <> "" Then Pay &= " And " & RowDate & " >= " & Param(P, "@SDate", CDate(ToolsFun.WebDateFun.StrToDate(SDateStr, 1)))
            ' The payment line's amount counts for a payment that is not a prepayment, and the
            ' settlement's amount for a settlement. Any other row gives NULL, which the select
            ' turns into 0.
            Dim Paid As String = "(Case When EV.acvMoney_Kind = 11 And IsNull(EV.acvPrePayFlag, '0') <> '1' Then EV.PVMoney When EV.acvMoney_Kind = 12 Then EV.PV1Money End)"
            ' 轉正數 reads the prepayment flag from the payment header PP, because settlement rows
            ' carry '0'. 動支餘額 counts only document-level rows not flagged 3. SelectField follows
            ' acmDay and must start with a comma. Pay, which begins with " Where", comes after the
            ' last join.
            SQL = " Select M.acmMarkDate As 簽證日期, EV.acmMarkDateM2 As 決標日期, (Case When EV.acvMoney_Kind >= 11 Then EV.acpMarkDateP End) As 報支日期, " &
                " (Case When EV.acvMoney_Kind = 12 Then EV.acpMarkDateP1 End) As 轉正日期, (Case When EV.acvMoney_Kind = 11 And EV.acvPrePayFlag = '1' Then EV.acpMarkDateP End) As 暫付日期, " &
                " (Case When EV.acvMoney_Kind = 11 And IsNull(EV.acvPrePayFlag, '0') <> '1' Then EV.acpMarkDateP When EV.acvMoney_Kind = 12 Then EV.acpMarkDateP1 End) As 實支日期, " &
                " M.acmWordNum As 動支編號, (Case When IsNull(M.acmBgtKind, '0') = '1' Then N'結轉' Else '' End) As 結轉, M.acmWorkUserNo As 承辦人, " &
                " IsNull(EV.acvMemo, IsNull(M2.M2Memo, IsNull(M1.M1Memo, M.acmMemo))) As 摘要, EV.acmPayName As 廠商, " &
                " (Case When EV.acvMoney_Kind = 12 And EV.acvAdjustMoney > 0 Then LTrim(EV.acpPayNo1) Else '' End) As 繳回號, IsNull(EV.V1Money, EV.VMoney) As 簽證金額, " &
                " (Case When EV.acvMoney_Kind = 12 Then IsNull(EV.acvAdjustMoney, 0) Else 0 End) As 調整數, " &
                " (Case When EV.acvMoney_ResFlag = 3 And EV.acvMoney_Kind In (1, 2) Then EV.acvMoney Else 0 End) As 標餘款, EV.V2Money As 決標金額, " &
                " IsNull(EV.V2Money, IsNull(EV.V1Money, EV.VMoney)) As 動支金額, (Case When EV.acvMoney_Kind = 11 And EV.acvPrePayFlag = '1' Then EV.PVMoney Else 0 End) As 暫付金額, " &
                " (Case When EV.acvMoney_Kind = 12 And PP.acpPrePayFlag = '1' Then EV.PV1Money Else 0 End) As 轉正數, IsNull(" & Paid & ", 0) As 實支金額, " &
                " (Case When EV.acvMoney_Kind = 12 Then IsNull(EV.acvAdjustMoney, 0) Else 0 End) As 繳回款, " &
                " (Case When EV.acvMoney_Kind < 10 And IsNull(EV.acvMoney_ResFlag, 0) <> 3 Then EV.acvMoney Else 0 End) As 動支餘額, " &
                " Month(" & RowDate & ") As acmMonth, Day(" & RowDate & ") As acmDay " & SelectField &
                " From " & Source & " EV Join actMain M On M.acmYear = EV.acmYear And M.acmNo = EV.acmNo " &
                " Left Join (Select acmYear As M1Year, acmNo As M1No, acmNo1 As M1No1, acmMemo As M1Memo From actMain1) M1 On M1.M1Year = EV.acmYear And M1.M1No = EV.acmNo And M1.M1No1 = EV.acmNo1 " &
                " Left Join (Select acmYear As M2Year, acmNo As M2No, acmNo1 As M2No1, acmNo2 As M2No2, acmMemo As M2Memo, acmProdCaseVDate, acmProdCaseEDate From actMain2) M2 " &
                "   On M2.M2Year = EV.acmYear And M2.M2No = EV.acmNo And M2.M2No1 = EV.acmNo1 And M2.M2No2 = EV.acmNo2 " &
                " Left Join (Select acmYear As PPYear, acmNo As PPNo, acmNo1 As PPNo1, acpPayYear As PPPayYear, acpPayNo As PPPayNo, acpPrePayFlag From actPay) PP " &
                "   On PP.PPYear = EV.acmYear And PP.PPNo = EV.acmNo And PP.PPNo1 = EV.acmNo1 And PP.PPPayYear = EV.acpPayYear And PP.PPPayNo = EV.acpPayNo" & Pay
            Params = P
            ' Params already holds every parameter of SQL, so a caller can rerun the returned text
            ' with it.
            Return ToolsFun.MsDbFun.GetDbTable(SQL, Params, Conn)
        End Function

        ''' <summary>
        ''' The money returned (繳回) on a commitment line up to EDateStr: on the whole line, or with
        ''' LevelFlag on its level-1 part acmNo1/acvNo1 and, when acmNo2 is given, its award.
        ''' </summary>
        Public Function GetSumAdjustMoney(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, Optional ByVal acvNo As Integer = 0,
                Optional ByVal acmNo1 As Integer = 0, Optional ByVal acvNo1 As Integer = 0, Optional ByVal acmNo2 As Integer = 0, Optional ByVal acvNo2 As Integer = 0,
                Optional ByVal p10 As Integer = 0, Optional ByVal p11 As Integer = 0, Optional ByVal p12 As Integer = 0, Optional ByVal p13 As Integer = 0, Optional ByVal p14 As Integer = 0,
                Optional ByVal LevelFlag As Boolean = False, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal parPassMod As String = Nothing) As Double
            ' IsNull turns "no returns" into 0 rather than NULL. Only the end date bounds the sum:
            ' SDateStr is not read.
            Dim Cmd As New SqlCommand(" Select IsNull(Sum(X.acvAdjustMoney), 0) From actPayVisa1 X Join actPay1 P1 On P1.acmYear = X.acmYear And P1.acmNo = X.acmNo " &
                " And P1.acpPayYear = X.acpPayYear And P1.acpPayNo = X.acpPayNo And P1.acpPayNo1 = X.acpPayNo1 " &
                " Where X.acmYear = @acmYear And X.acmNo = @acmNo And X.acvNo = @acvNo And P1.acpMarkDate <= @EDate " &
                If(LevelFlag, " And X.acmNo1 = @acmNo1 And X.acvNo1 = @acvNo1" & If(acmNo2 > 0, " And X.acmNo2 = @acmNo2 And X.acvNo2 = @acvNo2", ""), "") &
                If(parPassMod & "" = "", "", " And P1.acpPassMod In (" & String.Join(",", parPassMod.Split(","c).Select(Function(m) CInt(m))) & ")"))
            ' All seven keys are added even when LevelFlag leaves some out of the text. Unused
            ' parameters do no harm there.
            For Each Key In {("@acmYear", acmYear), ("@acmNo", acmNo), ("@acvNo", acvNo), ("@acmNo1", acmNo1), ("@acvNo1", acvNo1), ("@acmNo2", acmNo2), ("@acvNo2", acvNo2)}
                Cmd.Parameters.AddWithValue(Key.Item1, Key.Item2)
            Next
            Cmd.Parameters.Add("@EDate", SqlDbType.DateTime).Value = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
            ' The sum is returned as a Double. CDbl of the query's value relies on the IsNull
            ' above to never be NULL.
            Return CDbl(ToolsFun.MsDbFun.GetDbVal(Cmd, Nothing, Conn))
        End Function

        ''' <summary>
        ''' " Where ..." of the pay-detail rows EV (with actMain M) for the filters the reports share;
        ''' the values go into P. Plan, outlay and business codes may come as the lists' "year:code".
        ''' </summary>
        Private Function PayFilters(ByVal P As ToolsFun.DbClass.ParameterCollection, ByVal acmYear As Integer, ByVal acmTeaCode As String, ByVal acvOutlayYear As Integer,
                ByVal acvBgtSourceCode As String, ByVal acvAccKind As String, ByVal acmBgtUnitNo As String, ByVal acmWorkUnitNo As String, ByVal acvBizCode As String,
                ByVal plnPlanCode As String, ByVal oulOutlayCode As String, ByVal acmWorkUserNo As String, ByVal acmMemo As String, ByVal acmPayName As String,
                ByVal acmWordNum As String, ByVal acmProdCaseNum As String, ByVal ChkV2Flag As Boolean, ByVal ChkV2ResFlag As Boolean, ByVal ChkPrePayFlag As Boolean,
                ByVal ChkNoFinalFlag As Boolean, ByVal Filter As String) As String
            ' "1 = 1" lets every filter below start with " And", so the text is a valid Where
            ' clause even with no filters.
            Dim Pay As String = " Where 1 = 1"
            ' The "year:" prefix of the lists' values is dropped: "113:A01" gives "A01". Text
            ' without a colon stays whole, since InStr gives 0 and Mid starts at 1. The year part
            ' is not compared with acvOutlayYear.
            acvBizCode = Mid(acvBizCode, InStr(acvBizCode, ":") + 1)
            plnPlanCode = Mid(plnPlanCode, InStr(plnPlanCode, ":") + 1)
            oulOutlayCode = Mid(oulOutlayCode, InStr(oulOutlayCode, ":") + 1)
            If acmYear > 0 Then Pay &= " And EV.acmYear = " & Param(P, "@acmYear", acmYear)
            If acvOutlayYear > 0 Then Pay &= " And EV.acvOutlayYear = " & Param(P, "@acvOutlayYear", acvOutlayYear)
            If acvBgtSourceCode <> "" Then Pay &= " And EV.acvBgtSourceCode = " & Param(P, "@acvBgtSourceCode", acvBgtSourceCode)
            If acvAccKind <> "" Then Pay &= " And EV.acvAccKind = " & Param(P, "@acvAccKind", acvAccKind)
            ' The unit is the row's budget unit, else the main document's, with an empty one
            ' treated as missing, and last the work unit. The same expression groups 預 in
            ' GetPayGroupDT.
            If acmBgtUnitNo <> "" Then Pay &= " And IsNull(NullIf(IsNull(EV.acvBgtDepCode, M.acmBgtUnitNo), ''), M.acmWorkUnitNo) = " & Param(P, "@acmBgtUnitNo", acmBgtUnitNo)
            If acmWorkUnitNo <> "" Then Pay &= " And IsNull(EV.acmWorkUnitNo, M.acmWorkUnitNo) = " & Param(P, "@acmWorkUnitNo", acmWorkUnitNo)
            If acvBizCode <> "" Then Pay &= " And EV.acvBizCode = " & Param(P, "@acvBizCode", acvBizCode)
            If plnPlanCode <> "" Then Pay &= " And EV.acvPlanCode Like " & Param(P, "@plnPlanCode", plnPlanCode) & " + '%'"
            If oulOutlayCode <> "" Then Pay &= " And EV.acvOutlayCode Like " & Param(P, "@oulOutlayCode", oulOutlayCode) & " + '%'"
            If acmTeaCode <> "" Then Pay &= " And M.acmTeaCode = " & Param(P, "@acmTeaCode", acmTeaCode)
            ' The handler, memo and payee match anywhere in the text, while the document numbers
            ' below match only at the start.
            If acmWorkUserNo <> "" Then Pay &= " And M.acmWorkUserNo Like '%' + " & Param(P, "@acmWorkUserNo", acmWorkUserNo) & " + '%'"
            If acmMemo <> "" Then Pay &= " And IsNull(EV.acvMemo, M.acmMemo) Like '%' + " & Param(P, "@acmMemo", acmMemo) & " + '%'"
            If acmPayName <> "" Then Pay &= " And IsNull(EV.acmPayName, M.acmPayName) Like '%' + " & Param(P, "@acmPayName", acmPayName) & " + '%'"
            If acmWordNum <> "" Then Pay &= " And M.acmWordNum Like " & Param(P, "@acmWordNum", acmWordNum) & " + '%'"
            ' acmProdCaseNum is matched against the column acmSourWordNum.
            If acmProdCaseNum <> "" Then Pay &= " And M.acmSourWordNum Like " & Param(P, "@acmProdCaseNum", acmProdCaseNum) & " + '%'"
            ' A non-zero acmNo2 keeps only rows that reach an award.
            If ChkV2Flag Then Pay &= " And EV.acmNo2 > 0"
            If ChkV2ResFlag Then Pay &= " And EV.acvMoney_ResFlag = 3"
            If ChkPrePayFlag Then Pay &= " And IsNull(EV.acvPrePayFlag, '0') = '1'"
            ' This keeps the open prepayments: payment rows flagged as prepayments whose remainder
            ' after settlements is not 0.
            If ChkNoFinalFlag Then Pay &= " And IsNull(EV.acvPrePayFlag, '0') = '1' And EV.acvMoney_Kind = 11 And EV.acvMoney <> 0"
            ' Filter is added as it stands and may name EV and M.
            If Filter <> "" Then Pay &= " And " & Filter
            Return Pay
        End Function

        ''' <summary>" And Column ..." for a level list: "2 ,3" picks those levels, other text such as ">= 2" is a comparison.</summary>
        Private Function LevelFilter(ByVal Column As String, ByVal Levels As String) As String
            ' An empty or blank list gives no condition, so every level stays.
            If Trim(Levels & "") = "" Then Return ""
            ' Text of digits, spaces and commas becomes an In list: "2 ,3" gives " And CP.plnLevel
            ' In (2,3)". CInt ignores the spaces, but an empty item such as in "2,,3" throws.
            If System.Text.RegularExpressions.Regex.IsMatch(Levels, "^[\d ,]+$") Then Return " And " & Column & " In (" & String.Join(",", Levels.Split(","c).Select(Function(l) CInt(l))) & ")"
            ' Any other text follows the column: ">= 2" gives " And CP.plnLevel >= 2".
            Return " And " & Column & " " & Levels
        End Function

        ''' <summary>Adds the parameter and gives back its name, for the SQL text.</summary>
        Private Function Param(ByVal P As ToolsFun.DbClass.ParameterCollection, ByVal Name As String, ByVal Value As Object) As String
            ' Returning the name lets a call sit inside the SQL text, as in " = " & Param(P,
            ' "@acmYear", acmYear).
            P.Add(New SqlParameter(Name, Value))
            Return Name
        End Function

    End Module

End Namespace
