Namespace DB.LSBAct.DAT

    ''' <summary>The payment-detail set, budget groups and the ledger lines that the reports read.</summary>
    Public Module ReportFun

        ' The pay-detail set: one row for each piece of committed money, as it stands up to
        ' EDateStr. acvMoney_Kind tells the piece: 1 what a commitment line (actVisa) still holds,
        ' 2 what a level-1 line (actVisa1) holds, 3 what an award (actVisa2) has not yet paid,
        ' 11 a payment (actPayVisa, a prepayment when acvPrePayFlag is "1") less what its
        ' settlements took, 12 a settlement or return (actPayVisa1; acvAdjustMoney is the money
        ' returned). A commitment or level-1 line's own row is flagged acvMoney_ResFlag 3 when
        ' awards took from it (what it holds is then 標餘款), else 2; every other row 1. Document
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
            Dim E As String = DateLiteral(EDateStr, 31)
            Dim S As String = DateLiteral(SDateStr, 1)
            Dim UpTo As Func(Of String, String) = Function(Col) If(E = "", "", " And " & Col & " <= " & E)
            Dim Within As Func(Of String, String) = Function(Col) UpTo(Col) & If(S = "", "", " And " & Col & " >= " & S)
            Dim Passed As Func(Of String, String) = Function(Col) If(parPassMod & "" = "", "", " And " & Col & " In (" & String.Join(",", parPassMod.Split(","c).Select(Function(m) CInt(m))) & ")")
            Dim Year As String = If(acmYear > 0, " And V.acmYear = " & acmYear, "")
            Dim Taken As Func(Of Boolean, String, String) = Function(Flag, Children) If(Flag, " - (" & Children & ")", "")
            ' The money that the lines below a line took from it up to EDateStr.
            Dim LevelOne As String = "IsNull((Select Sum(Y.acvMoney) From actVisa1 Y Join actMain1 YM On YM.acmYear = Y.acmYear And YM.acmNo = Y.acmNo And YM.acmNo1 = Y.acmNo1 " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo" & UpTo("YM.acmMarkDate") & "), 0)"
            Dim Awards As Func(Of String, String, String) = Function(No1, VNo1) "IsNull((Select Sum(Y.acvMoney) From actVisa2 Y Join actMain2 YM On YM.acmYear = Y.acmYear And YM.acmNo = Y.acmNo And YM.acmNo1 = Y.acmNo1 And YM.acmNo2 = Y.acmNo2 " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo And Y.acmNo1 = " & No1 & " And Y.acvNo1 = " & VNo1 & UpTo("YM.acmMarkDate") & "), 0)"
            Dim Paid As Func(Of String, String, String, String, String) = Function(No1, VNo1, No2, VNo2) "IsNull((Select Sum(Y.acvMoney) From actPayVisa Y Join actPay YP On YP.acmYear = Y.acmYear And YP.acmNo = Y.acmNo And YP.acmNo1 = Y.acmNo1 And YP.acpPayYear = Y.acpPayYear And YP.acpPayNo = Y.acpPayNo " &
                "Where Y.acmYear = V.acmYear And Y.acmNo = V.acmNo And Y.acvNo = V.acvNo And Y.acmNo1 = " & No1 & " And Y.acvNo1 = " & VNo1 & " And Y.acmNo2 = " & No2 & " And Y.acvNo2 = " & VNo2 & UpTo("YP.acpMarkDate") & "), 0)"
            Dim Settled As Func(Of String, String) = Function(PV) "IsNull((Select Sum(Y.acvMoney) From actPayVisa1 Y Join actPay1 YP On YP.acmYear = Y.acmYear And YP.acmNo = Y.acmNo And YP.acpPayYear = Y.acpPayYear And YP.acpPayNo = Y.acpPayNo And YP.acpPayNo1 = Y.acpPayNo1 " &
                "Where Y.acmYear = " & PV & ".acmYear And Y.acmNo = " & PV & ".acmNo And Y.acvNo = " & PV & ".acvNo And Y.acmNo1 = " & PV & ".acmNo1 And Y.acvNo1 = " & PV & ".acvNo1 And Y.acmNo2 = " & PV & ".acmNo2 And Y.acvNo2 = " & PV & ".acvNo2 " &
                "And Y.acpPayYear = " & PV & ".acpPayYear And Y.acpPayNo = " & PV & ".acpPayNo And Y.acvSubNo = " & PV & ".acvSubNo" & UpTo("YP.acpMarkDate") & "), 0)"
            Dim Levels As String = " Left Join actVisa1 V1 On V1.acmYear = X.acmYear And V1.acmNo = X.acmNo And V1.acvNo = X.acvNo And V1.acmNo1 = X.acmNo1 And V1.acvNo1 = X.acvNo1 " &
                " Left Join actMain1 M1 On M1.acmYear = X.acmYear And M1.acmNo = X.acmNo And M1.acmNo1 = X.acmNo1 " &
                " Left Join actVisa2 V2 On V2.acmYear = X.acmYear And V2.acmNo = X.acmNo And V2.acvNo = X.acvNo And V2.acmNo1 = X.acmNo1 And V2.acvNo1 = X.acvNo1 And V2.acmNo2 = X.acmNo2 And V2.acvNo2 = X.acvNo2 " &
                " Left Join actMain2 M2 On M2.acmYear = X.acmYear And M2.acmNo = X.acmNo And M2.acmNo1 = X.acmNo1 And M2.acmNo2 = X.acmNo2 "
            Dim Line As String = " Join actVisa V On V.acmYear = X.acmYear And V.acmNo = X.acmNo And V.acvNo = X.acvNo Join actMain M On M.acmYear = V.acmYear And M.acmNo = V.acmNo "
            Const NI As String = "CAST(NULL AS int)", ND As String = "CAST(NULL AS datetime)", NM As String = "CAST(NULL AS money)"
            Dim Plan As String = "IsNull(V1.acvOutlayYear, V.acvOutlayYear), IsNull(V1.acvOutlayCode, V.acvOutlayCode), "
            Dim Lines As String = "V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, CAST(NULL AS varchar(10)), "
            Dim Parts As New List(Of String)
            If UserRes1Flag Then Parts.Add(Row("V.acmYear, V.acmNo, V.acmNo, 0, 0, V.acvNo, 0, 0, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                "V.acvOutlayYear, V.acvOutlayCode, V.acvPlanCode, " & Lines & "V.acvMemo, V.acvMoney" & Taken(Kind1Res2_3_11Flag, LevelOne & " + " & Awards("0", "0") & " + " & Paid("0", "0", "0", "0")) & ", " & NM & ", 1, " &
                "(Case When " & Awards("0", "0") & " <> 0 Then 3 Else 2 End), CAST(NULL AS char(1)), M.acmPayName, M.acmWorkUnitNo, " & ND & ", " & ND & ", " & ND & ", " & ND & ", V.acvMoney, " & NM & ", " & NM & ", " & NM & ", " & NM,
                " From actVisa V Join actMain M On M.acmYear = V.acmYear And M.acmNo = V.acmNo Where 1 = 1" & Within("M.acmMarkDate") & Year & Passed("M.acmPassMod")))
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, 0, X.acvNo, X.acvNo1, 0, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                Plan & "IsNull(V1.acvPlanCode, V.acvPlanCode), " & Lines & "X.acvMemo, X.acvMoney" & Taken(Kind2Res3_11Flag, Awards("X.acmNo1", "X.acvNo1") & " + " & Paid("X.acmNo1", "X.acvNo1", "0", "0")) & ", " & NM & ", 2, " &
                "(Case When " & Awards("X.acmNo1", "X.acvNo1") & " <> 0 Then 3 Else 2 End), CAST(NULL AS char(1)), IsNull(M1.acmPayName, M.acmPayName), IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), M1.acmMarkDate, " & ND & ", " & ND & ", " & ND & ", V.acvMoney, X.acvMoney, " & NM & ", " & NM & ", " & NM,
                " From actVisa1 X" & Line & " Join actVisa1 V1 On V1.acmYear = X.acmYear And V1.acmNo = X.acmNo And V1.acvNo = X.acvNo And V1.acmNo1 = X.acmNo1 And V1.acvNo1 = X.acvNo1 " &
                " Join actMain1 M1 On M1.acmYear = X.acmYear And M1.acmNo = X.acmNo And M1.acmNo1 = X.acmNo1 Where 1 = 1" & Within("M1.acmMarkDate") & Year & Passed("M1.acmPassMod")))
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " & NI & ", " &
                Plan & "IsNull(V1.acvPlanCode, V.acvPlanCode), " & Lines & "X.acvMemo, X.acvMoney" & Taken(Kind3Res11Flag, Paid("X.acmNo1", "X.acvNo1", "X.acmNo2", "X.acvNo2")) & ", " & NM & ", 3, 1, CAST(NULL AS char(1)), " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, " & ND & ", " & ND & ", V.acvMoney, V1.acvMoney, X.acvMoney, " & NM & ", " & NM,
                " From actVisa2 X" & Line & Levels & " Where 1 = 1" & Within("M2.acmMarkDate") & Year & Passed("M2.acmPassMod")))
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, X.acvSubNo, " & NI & ", X.acpPayYear, " & NI & ", X.acpPayNo, " & NI & ", " &
                Plan & "IsNull(X.acvPlanCode, IsNull(V1.acvPlanCode, V.acvPlanCode)), " & Lines & "CAST(NULL AS nvarchar(200)), X.acvMoney" & Taken(Kind11Res12Flag, Settled("X")) & ", " & NM & ", 11, 1, P.acpPrePayFlag, " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, P.acpMarkDate, " & ND & ", V.acvMoney, V1.acvMoney, V2.acvMoney, X.acvMoney, " & NM,
                " From actPayVisa X Join actPay P On P.acmYear = X.acmYear And P.acmNo = X.acmNo And P.acmNo1 = X.acmNo1 And P.acpPayYear = X.acpPayYear And P.acpPayNo = X.acpPayNo" & Line & Levels &
                " Where 1 = 1" & Within("P.acpMarkDate") & Year & Passed("P.acpPassMod")))
            Parts.Add(Row("X.acmYear, X.acmNo, X.acmNo, X.acmNo1, X.acmNo2, X.acvNo, X.acvNo1, X.acvNo2, X.acvSubNo, X.acvSubNo1, X.acpPayYear, X.acpPayYear, X.acpPayNo, X.acpPayNo1, " &
                Plan & "IsNull(X.acvPlanCode, IsNull(PV.acvPlanCode, IsNull(V1.acvPlanCode, V.acvPlanCode))), " & Lines & "CAST(NULL AS nvarchar(200)), X.acvMoney, X.acvAdjustMoney, 12, 1, '0', " &
                "IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName)), IsNull(M2.acmWorkUnitNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)), M1.acmMarkDate, M2.acmMarkDate, P.acpMarkDate, P1.acpMarkDate, V.acvMoney, V1.acvMoney, V2.acvMoney, PV.acvMoney, X.acvMoney",
                " From actPayVisa1 X Join actPay1 P1 On P1.acmYear = X.acmYear And P1.acmNo = X.acmNo And P1.acpPayYear = X.acpPayYear And P1.acpPayNo = X.acpPayNo And P1.acpPayNo1 = X.acpPayNo1 " &
                " Join actPayVisa PV On PV.acmYear = X.acmYear And PV.acmNo = X.acmNo And PV.acvNo = X.acvNo And PV.acmNo1 = X.acmNo1 And PV.acvNo1 = X.acvNo1 And PV.acmNo2 = X.acmNo2 And PV.acvNo2 = X.acvNo2 And PV.acpPayYear = X.acpPayYear And PV.acpPayNo = X.acpPayNo And PV.acvSubNo = X.acvSubNo " &
                " Join actPay P On P.acmYear = PV.acmYear And P.acmNo = PV.acmNo And P.acmNo1 = PV.acmNo1 And P.acpPayYear = PV.acpPayYear And P.acpPayNo = PV.acpPayNo" & Line & Levels &
                " Where 1 = 1" & Within("P1.acpMarkDate") & Year & Passed("P1.acpPassMod")))
            Return String.Join(" Union All ", Parts)
        End Function

        ''' <summary>A SELECT of the pay-detail columns from their expressions, in PayDetailColumns' order.</summary>
        Private Function Row(ByVal Expressions As String, ByVal FromWhere As String) As String
            Dim Exprs As New List(Of String)
            Dim Depth As Integer = 0, Start As Integer = 0
            For i As Integer = 0 To Expressions.Length - 1
                If Expressions(i) = "("c Then Depth += 1
                If Expressions(i) = ")"c Then Depth -= 1
                If Expressions(i) = ","c AndAlso Depth = 0 Then Exprs.Add(Expressions.Substring(Start, i - Start).Trim) : Start = i + 1
            Next
            Exprs.Add(Expressions.Substring(Start).Trim)
            Return " Select " & String.Join(", ", Exprs.Select(Function(x, i) x & " As " & PayDetailColumns(i))) & FromWhere
        End Function

        ''' <summary>A date text as a quoted Western date, or "" for none.</summary>
        Private Function DateLiteral(ByVal DateStr As String, ByVal DayMode As Integer) As String
            Dim WDate As String = ToolsFun.WebDateFun.StrToDate(DateStr, DayMode)
            If Not IsDate(WDate) Then Return ""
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
            Dim Name As String = If(TmpTableName.StartsWith("##"), TmpTableName, "##" & TmpTableName)
            ToolsFun.MsDbFun.GetDbVal("Drop Table If Exists " & Name & "; Select * Into " & Name & " From (" &
                GetPayDetailSQL(EDateStr, SDateStr, Kind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, parPassMod) & ") EV", Nothing, Conn)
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
            Dim Cmd As New SqlCommand(" Select Sum(B.bgtMoney) From bgtBudget B Left Join bgtBudgetSet BS On BS.bgsYear = B.bgtYear And BS.bgsNo = B.bgsNo " &
                " Where B.bgtYear = @acmYear And B.bgtOutlayYear = @OutlayYear And B.bgtPlanCode Like @PlanCode + '%' And IsNull(B.bgtDate, BS.bgsDate) <= @EDate ")
            Cmd.Parameters.AddWithValue("@acmYear", acmYear)
            Cmd.Parameters.AddWithValue("@OutlayYear", CInt(Val(OutlayYear)))
            Cmd.Parameters.AddWithValue("@PlanCode", PlanCode & "")
            Cmd.Parameters.Add("@EDate", SqlDbType.DateTime).Value = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
            Return ToolsFun.MsDbFun.GetDbVal(Cmd)
        End Function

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
                Optional ByVal parBgtKind As String = "-1", Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal conn As SqlConnection = Nothing,
                Optional ByVal p46 As Object = Nothing, Optional ByVal p47 As Boolean = False, Optional ByVal parPassMod As String = Nothing,
                Optional ByVal parBgtWhereTxt As String = Nothing, Optional ByVal acpIsAudit As String = "1") As DataTable
            Throw New NotImplementedException("ReportFun.GetPayGroupDT")
        End Function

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
                Optional ByVal PayDetailTmpTable As String = Nothing, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal p33 As Boolean = False,
                Optional ByVal parPassMod As String = Nothing) As DataTable
            Throw New NotImplementedException("ReportFun.GetPayBookDT")
        End Function

        Public Function GetSumAdjustMoney(ByVal EDateStr As String, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, Optional ByVal acvNo As Integer = 0,
                Optional ByVal acmNo1 As Integer = 0, Optional ByVal acvNo1 As Integer = 0, Optional ByVal acmNo2 As Integer = 0, Optional ByVal acvNo2 As Integer = 0,
                Optional ByVal p10 As Integer = 0, Optional ByVal p11 As Integer = 0, Optional ByVal p12 As Integer = 0, Optional ByVal p13 As Integer = 0, Optional ByVal p14 As Integer = 0,
                Optional ByVal p15 As Boolean = False, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal parPassMod As String = Nothing) As String
            Throw New NotImplementedException("ReportFun.GetSumAdjustMoney")
        End Function

    End Module

End Namespace
