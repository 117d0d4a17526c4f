Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Partial Public Class ReportsClass

    ''' <summary>
    ''' Counts actVisa1 rows for one year and number by counting non-null acmNo1 values, so rows
    ''' whose acmNo1 is null are not counted; the scalar from GetDbVal is converted to Integer on
    ''' return.
    ''' </summary>
    Public Shared Function CheckActMain1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer) As Integer
        Dim strSql As String
        ' Both integers are concatenated straight into the text, so each call builds a fresh
        ' statement and no quoting is needed.
        strSql = " Select count(acmNo1) From actVisa1 V1 Where V1.acmYear =" & parAcmYear & " and  V1.AcmNo= " & parAcmNo
        Return ToolsFun.MsDbFun.GetDbVal(strSql)
    End Function
    ''' <summary>
    ''' Reports whether any actPayVisa1 detail row under the given key carries a plan code different
    ''' from its parent actPayVisa row; parCn lets the caller run the count on its own open
    ''' connection.
    ''' </summary>
    Public Shared Function CheckPlanChanged(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, _
            ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, _
            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, _
            Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As Boolean

        Dim strSql As String, iDoCnt As Integer
        strSql = " SELECT Count(*) As RecCnt  " & vbCrLf
        strSql += " FROM  actPayVisa1 PV1 " & vbCrLf
        strSql += " JOIN actPayVisa PV ON " & vbCrLf
        strSql += "     PV.acmYear = PV1.acmYear AND PV.acmNo = PV1.acmNo AND PV.acvNo = PV1.acvNo " & vbCrLf
        strSql += " AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql += " AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql += " AND PV.acpPayYear = PV1.acpPayYear AND PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        ' A null detail plan code falls back to the parent's code and so counts as unchanged. For
        ' example, parent 'A' and detail null gives 'A' <> 'A', which is false; detail 'B' gives
        ' 'B' <> 'A', which is counted; parent null and detail 'B' gives 'B' <> '', which is
        ' counted.
        strSql += " AND ISNULL(PV1.acvPlanCode, PV.acvPlanCode) <> ISNULL(PV.acvPlanCode, '') " & vbCrLf
        strSql += " WHERE PV1.acmYear =" & parAcmYear & " And PV1.acmNo =" & parAcmNo & " And PV1.acvNo =" & parAcvNo
        strSql += vbCrLf & " AND PV1.acmNo1 =" & parAcmNo1 & " AND PV1.acvNo1 =" & parAcvNo1
        strSql += vbCrLf & " AND PV1.acmNo2 =" & parAcmNo2 & " AND PV1.acvNo2 =" & parAcvNo2 & " AND PV1.acpPayYear =" & parAcpPayYear & " AND PV1.acpPayNo =" & parAcpPayNo & " AND PV1.acvSubNo =" & parAcvSubNo
        strSql += vbCrLf & " AND PV1.acmNo2 =" & parAcmNo2 & " AND PV1.acvNo2 =" & parAcvNo2
        strSql += vbCrLf & " AND PV1.acpPayYear =" & parAcpPayYear & " AND PV1.acpPayNo =" & parAcpPayNo & " AND PV1.acvSubNo =" & parAcvSubNo
        strSql += vbCrLf & " AND PV1.acpPayNo1 =" & parAcpPayNo1 & " AND PV1.acvSubNo1 =" & parAcvSubNo1
        ' Appending "" turns a null scalar into an empty string, which Val reads as 0, so no match
        ' returns False rather than failing.
        iDoCnt = Val(ToolsFun.MsDbFun.GetDbVal(strSql, Nothing, parCn) & "")
        If iDoCnt > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sums acvMoney over the same plan-changed detail rows that CheckPlanChanged counts, and
    ''' filters on the key fields up to acvSubNo. Every acpPayNo1/acvSubNo1 row under that key
    ''' therefore adds to one total.
    ''' </summary>
    Public Shared Function GetOffSetTotal(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, _
             ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, _
             ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, _
             Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As Double

        Dim strSql As String, dblM As Double
        strSql = " SELECT sum(IsNull(PV1.acvMoney,0)) As TotalOffSet  " & vbCrLf
        strSql += " FROM  actPayVisa1 PV1 " & vbCrLf
        strSql += " JOIN actPayVisa PV ON " & vbCrLf
        strSql += "     PV.acmYear = PV1.acmYear AND PV.acmNo = PV1.acmNo AND PV.acvNo = PV1.acvNo " & vbCrLf
        strSql += " AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql += " AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql += " AND PV.acpPayYear = PV1.acpPayYear AND PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        ' The plan-change test sits in the ON clause, exactly as in CheckPlanChanged, so the two
        ' methods agree on which rows count as changed.
        strSql += " AND ISNULL(PV1.acvPlanCode, PV.acvPlanCode) <> ISNULL(PV.acvPlanCode, '') " & vbCrLf
        strSql += " WHERE PV1.acmYear =" & parAcmYear & " And PV1.acmNo =" & parAcmNo & " And PV1.acvNo =" & parAcvNo
        strSql += vbCrLf & " AND PV1.acmNo1 =" & parAcmNo1 & " AND PV1.acvNo1 =" & parAcvNo1
        strSql += vbCrLf & " AND PV1.acmNo2 =" & parAcmNo2 & " AND PV1.acvNo2 =" & parAcvNo2 & " AND PV1.acpPayYear =" & parAcpPayYear & " AND PV1.acpPayNo =" & parAcpPayNo & " AND PV1.acvSubNo =" & parAcvSubNo
        strSql += vbCrLf
        ' SUM over no rows yields null; the & "" and Val pair turns that into 0.
        dblM = Val(ToolsFun.MsDbFun.GetDbVal(strSql, Nothing, parCn) & "")
        Return dblM
    End Function


    ''' <summary>
    ''' Returns SQL text, not data, listing plan codes for one code version and, under each leaf
    ''' plan, its outlay codes up to parOulLevel. Each row has a SubCode key and an indented display
    ''' name.
    ''' </summary>
    Private Function GetPlanOulInLevel(ByVal parCodeVer As Integer, _
                Optional ByVal parOulLevel As Integer = 1) As String

        Dim xSelOul As String

        ' Self-join B finds any plan code that extends P by at least one character; outlay codes C
        ' are joined only when no such B exists, so only leaf plans get outlay children. SubCode
        ' becomes "version:plan.outlay", and LTrim turns the numeric version into text. The name
        ' is indented with full-width spaces, one per level beyond the first; for example, plan
        ' level 2 with outlay level 1 gives 2 spaces.
        xSelOul = " Select  Distinct " & _
              "   LTrim(P.codCodeVer) + ':' + P.plnPlanCode + (CASE WHEN C.oulOutlayCode IS NULL THEN '' ELSE '.' + C.oulOutlayCode END) AS SubCode" & _
              "  , REPLICATE('　',0+(ISNULL(P.plnLevel,0)+ ISNULL(C.oulLevel, 0)  )-1)+ ISNULL(C.oulOutlayName, P.plnPlanName)  As PlanName" & _
              "  , P.codCodeVer, P.plnPlanCode, oulOutlayCode " & _
              " From codPlanCode P " & _
              " LEFT OUTER JOIN codPlanCode B ON P.codCodeVer = B.codCodeVer " & _
              " AND B.plnPlanCode LIKE P.plnPlanCode + '_%' " & _
              " LEFT OUTER JOIN codOutlayCode C ON B.plnPlanCode IS NULL And C.codCodeVer = P.CodCodeVer " & _
              " And oulLevel <= " & parOulLevel & " Where P. codCodeVer= " & parCodeVer
        ' UNION drops rows that repeat between the two halves. A non-leaf plan's row from the
        ' first half has no outlay part and the same indentation as its row from the second half,
        ' so it appears once.
        xSelOul += " Union  "
        ' Adds one plain row per plan so that plans with no qualifying outlay codes still appear;
        ' its column names come from the first half.
        xSelOul += " Select Distinct   " & _
               "  LTrim(P.codCodeVer) + ':' + P.plnPlanCode AS SubCode" & _
               "  , REPLICATE('　',0+(ISNULL(P.plnLevel,0))-1)+ P.plnPlanName" & _
               "  , P.codCodeVer, P.plnPlanCode,  Null As oulOutlayCode " & _
               " From codPlanCode P  " & _
               " Where P.codCodeVer =  " & parCodeVer
        Return xSelOul
    End Function
    ''' <summary>
    ''' Builds the budget-transfer query with GetReport11SqlV2, passing all filters through
    ''' unchanged, and runs it through the default GetDbTable path.
    ''' </summary>
    Public Shared Function GetReport11DT(ByVal parBgtYear As Integer, _
                 Optional ByVal parBDate As String = Nothing, _
                 Optional ByVal parEDate As String = Nothing, _
                 Optional ByVal parBgtDep As String = Nothing, _
                 Optional ByVal parWorkDep As String = Nothing, _
                 Optional ByVal parOulYear As Integer = 0, _
                 Optional ByVal parBizCode As String = Nothing, _
                 Optional ByVal parPlanCode As String = Nothing, _
                 Optional ByVal parOulCode As String = Nothing, _
                 Optional ByVal parAccKind As String = Nothing, _
                 Optional ByVal parMemo As String = Nothing, _
                 Optional ByVal parWhereTxt As String = Nothing, _
                 Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSql As String, dt As DataTable

        strSql = GetReport11SqlV2(parBgtYear, parBDate, parEDate, parBgtDep, _
                             parWorkDep, parOulYear, parBizCode, parPlanCode, _
                             parOulCode, parAccKind, parMemo, parWhereTxt, parOrderTxt)
        dt = ToolsFun.MsDbFun.GetDbTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Builds a query that pairs each positive and negative kind-4 bgtBudget row within the same
    ''' budget set as one transfer line. Positive-side columns get suffix _I and negative-side
    ''' columns get _O. Each optional filter matches if either side satisfies it.
    ''' </summary>
    Public Shared Function GetReport11SqlV2(ByVal parBgtYear As Integer, _
                   Optional ByVal parBDate As String = Nothing, _
                   Optional ByVal parEDate As String = Nothing, _
                   Optional ByVal parBgtDep As String = Nothing, _
                   Optional ByVal parWorkDep As String = Nothing, _
                   Optional ByVal parOulYear As Integer = 0, _
                   Optional ByVal parBizCode As String = Nothing, _
                   Optional ByVal parPlanCode As String = Nothing, _
                   Optional ByVal parOulCode As String = Nothing, _
                   Optional ByVal parAccKind As String = Nothing, _
                   Optional ByVal parMemo As String = Nothing, _
                   Optional ByVal parWhereTxt As String = Nothing, _
                   Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strSelect, strJoin, strWhere As String
        Dim xBDateY, xBDateM, xBDateD, xEDateY, xEdateM, xEDateD, xBDateS, xEDateS As String
        ' Single quotes are doubled in every text filter before it is embedded in a literal;
        ' parWhereTxt is appended as given.
        parBDate = Replace(parBDate, "'", "''")
        parEDate = Replace(parEDate, "'", "''")
        parBgtDep = Replace(parBgtDep, "'", "''")
        parWorkDep = Replace(parWorkDep, "'", "''")
        parBizCode = Replace(parBizCode, "'", "''")
        parPlanCode = Replace(parPlanCode, "'", "''")
        parOulCode = Replace(parOulCode, "'", "''")
        parAccKind = Replace(parAccKind, "'", "''")
        parMemo = Replace(parMemo, "'", "''")
        ' The date shown and filtered on is the row's bgtDate, or the set's bgsDate when bgtDate
        ' is null. The plan-name columns are returned as empty strings for callers to fill.
        strSelect = "Select  DS.*, IsNull(DS.bgtDate, BS.bgsDate) As bgtDate, bgsMemo " & vbCrLf
        strSelect += " , DI.dptName As dptName_I, DO.dptName As dptName_O " & vbCrLf
        strSelect += " , ZI.bizName As bizName_I, ZO.bizName As bizName_O " & vbCrLf
        strSelect += " , OI.oulOutlayName As OulName_I, OO.oulOutlayName As OulName_O  " & vbCrLf
        strSelect += " , '' As PlanName_I, '' As PlanName_O, BS.bgsNo " & vbCrLf
        ' The derived table DS is a cross pairing per bgsNo. A set with two positive rows and one
        ' negative row yields two DS rows, so money on the negative side repeats across them.
        strJoin = "  From " & vbCrLf & "  ( " & vbCrLf
        strJoin += "       SELECT " & vbCrLf
        strJoin += "             BI.bgtYear, BI.bgsNo, BI.bgtDate, BI.bgtNo As bgtNo_I, BI.bgtDepCode As bgtDepCode_I " & vbCrLf
        strJoin += "           , BI.bgtWorkUnitNo As bgtWorkUnitNo_I, BI.bgtOutlayYear As bgtOutlayYear_I " & vbCrLf
        strJoin += "           , BI.bgtPlanCode As bgtPlanCode_I, BI.bgtOutlayCode As bgtOutlayCode_I " & vbCrLf
        strJoin += "           , BI.bgtBgtSourceCode As bgtBgtSourceCode_I, BI.bgtAccKind As bgtAccKind_I, BI.BgtBizCode AS BgtBizCode_I  " & vbCrLf
        strJoin += "           , BI.bgtMoney As bgtMoney_I, BI.bgtMemo As bgtMemo_I, BO.bgtNo As bgtNo_O, BO.bgtDepCode As bgtDepCode_O  " & vbCrLf
        strJoin += "           , BO.bgtWorkUnitNo As bgtWorkUnitNo_O, BO.bgtOutlayYear AS bgtOutlayYear_O, BO.bgtPlanCode As bgtPlanCode_O  " & vbCrLf
        strJoin += "           , BO.bgtOutlayCode AS bgtOutlayCode_O, BO.bgtBgtSourceCode AS bgtBgtSourceCode_O  " & vbCrLf
        strJoin += "           , BO.bgtAccKind AS bgtAccKind_O, BO.BgtBizCode AS BgtBizCode_O, BO.bgtMoney AS bgtMoney_O " & vbCrLf
        strJoin += "           , BO.bgtMemo As bgtMemo_O  " & vbCrLf
        strJoin += "       From bgtBudget  BI  " & vbCrLf
        strJoin += "               Join bgtBudget BO on BI.bgsNo=BO.bgsNo And  BI.bgtMoney >0  And  BO.bgtMoney<0    " & vbCrLf
        strJoin += "                           And BI.bgtKind=4 and BO.bgtKind=4  " & vbCrLf
        strJoin += "                           And  BI.bgtYear=" & parBgtYear & " And  BO.bgtYear=" & parBgtYear & vbCrLf
        strJoin += ") DS    " & vbCrLf
        ' The inner join drops any pair whose set has no bgtBudgetSet row for the same year; the
        ' name lookups are left joins, so a missing code only leaves its name null.
        strJoin += " Join bgtBudgetSet BS On BS.bgsNo=DS.bgsNo And   DS.bgtYear=BS.bgsYear " & vbCrLf
        strJoin += " Left Join codDepartName DI On DS.bgtDepCode_I=DI.dptCode  " & vbCrLf
        strJoin += " Left Join codDepartName DO On DS.bgtDepCode_O=DO.dptCode   " & vbCrLf
        strJoin += " Left Join codBizName ZI On DS.bgtBizCode_I=ZI.BizCode  And DS.bgtOutlayYear_I =ZI.codCodeVer  " & vbCrLf
        strJoin += " Left Join codBizName ZO On DS.bgtBizCode_O=ZO.BizCode   And DS.bgtOutlayYear_O= ZO.codCodeVer " & vbCrLf
        strJoin += " Left Join codOutlayCode OI On DS.bgtOutlayCode_I=OI.oulOutlayCode   And DS.bgtOutlayYear_I =OI.codCodeVer  " & vbCrLf
        strJoin += " Left Join codOutlayCode OO On DS.bgtOutlayCode_O=OO.oulOutlayCode  And DS.bgtOutlayYear_O=OO.codCodeVer  " & vbCrLf
        ' Each later filter starts with " And", so strWhere extends this WHERE clause; a caller's
        ' parWhereTxt must also start with And or Or.
        strJoin += " Where BS.bgsYear= " & parBgtYear
        ' Dates must be "y/m/d" with at least three parts, or indexing strS fails. The year part
        ' is offset by 1911, so "112/3/5" becomes '2023/3/5', which SQL Server converts for the
        ' comparison.
        If parBDate <> Nothing Then
            Dim strS() As String
            strS = parBDate.Split("/")
            xBDateY = Val(strS(0)) + 1911
            xBDateM = strS(1)
            xBDateD = strS(2)
            xBDateS = " And IsNull(DS.bgtDate, BS.bgsDate) >= '" & xBDateY & "/" & xBDateM & "/" & xBDateD & "' " & vbCrLf
            strWhere += xBDateS
        End If

        If parEDate <> Nothing Then
            Dim strS() As String
            strS = parEDate.Split("/")
            xEDateY = Val(strS(0)) + 1911
            xEdateM = strS(1)
            xEDateD = strS(2)
            xEDateS = " And IsNull(DS.bgtDate, BS.bgsDate) <=  '" & xEDateY & "/" & xEdateM & "/" & xEDateD & "' " & vbCrLf
            strWhere += xEDateS
        End If
        ' Matches when either the incoming or the outgoing side belongs to the department; a null
        ' code compares as '' and so never matches a non-empty filter.
        If parBgtDep <> Nothing Then
            strWhere += " And ( IsNull(DS.bgtDepCode_I,'')= '" & parBgtDep & "' Or  IsNull(DS.bgtDepCode_O,'')= '" & parBgtDep & "' )  " & vbCrLf
        End If
        ' The work unit falls back to the department code when bgtWorkUnitNo is null, on each side
        ' separately.
        If parWorkDep <> Nothing Then
            strWhere += " And ( IsNull(DS.bgtWorkUnitNo_I, DS.bgtDepCode_I) = '" & parWorkDep & "' Or IsNull(DS.bgtWorkUnitNo_O, DS.bgtDepCode_O) = '" & parWorkDep & "' ) " & vbCrLf
        End If
        ' Plan, outlay and business codes only have meaning within an outlay year, so a zero
        ' parOulYear is replaced by the current work year before those filters are built.
        If (parPlanCode <> Nothing Or parOulCode <> Nothing Or parBizCode <> Nothing) And parOulYear = 0 Then
            parOulYear = ToolsFun.WebDateFun.GetWorkCYear()
        End If
        ' Plan and outlay codes match by prefix, so "01" also selects "0102"; the year must match
        ' on the same side as the code.
        If parPlanCode <> Nothing Then
            strWhere += " And ( (DS.bgtPlanCode_I like '" & parPlanCode & "%' " & _
            " And DS.bgtOutlayYear_I=" & parOulYear & " ) Or ( DS.bgtPlanCode_O like '" & parPlanCode & "%' " & _
            " And DS.bgtOutlayYear_O=" & parOulYear & " )) " & vbCrLf
        End If
        If parOulCode <> Nothing Then
            strWhere += "  And ( (DS.bgtOutlayCode_I like '" & parOulCode & "%' " & _
            " And DS.bgtOutlayYear_I=" & parOulYear & " ) Or ( DS.bgtOutlayCode_O like '" & parOulCode & "%' " & _
            " And DS.bgtOutlayYear_O=" & parOulYear & " )) " & vbCrLf
        End If
        ' The business code is compared exactly rather than by prefix.
        If parBizCode <> Nothing Then
            strWhere += "  And ( (DS.bgtbizCode_I ='" & parBizCode & "' " & _
            " And DS.bgtOutlayYear_I=" & parOulYear & " ) Or ( DS.bgtbizCode_O ='" & parBizCode & "' " & _
            " And DS.bgtOutlayYear_O =" & parOulYear & " )) " & vbCrLf
        End If
        If parAccKind <> Nothing Then
            strWhere += "  And ( IsNull(DS.bgtAccKind_I,'') = '" & parAccKind & "' Or IsNull(DS.bgtAccKind_O,'') = '" & parAccKind & "') " & vbCrLf
        End If
        If parMemo <> Nothing Then
            ' The memo filter uses the incoming memo first, then the outgoing one, then the set's
            ' bgsMemo, and matches that text by prefix.
            strWhere += "     And   IsNull(IsNull(DS.bgtMemo_I,DS.bgtMemo_O), bgsMemo) LIke '" & parMemo & "%' " & vbCrLf
        End If
        If parWhereTxt <> Nothing Then
            strWhere += parWhereTxt & vbCrLf
        End If

        ' The result is select, FROM block and filters joined in that order; no ORDER BY is added
        ' here.
        GetReport11SqlV2 = strSelect & strJoin & strWhere

    End Function

    ''' <summary>
    ''' Builds a single-table budget listing with report header columns, plus one grand-total row
    ''' appended by UNION and sorted last.
    ''' </summary>
    Public Shared Function GetReport11SqlV1(ByVal parBgtYear As Integer, _
                   Optional ByVal parBDate As String = Nothing, _
                   Optional ByVal parEDate As String = Nothing, _
                   Optional ByVal parBgtDep As String = Nothing, _
                   Optional ByVal parWorkDep As String = Nothing, _
                   Optional ByVal parOulYear As Integer = 0, _
                   Optional ByVal parBizCode As String = Nothing, _
                   Optional ByVal parPlanCode As String = Nothing, _
                   Optional ByVal parOulCode As String = Nothing, _
                   Optional ByVal parAccKind As String = Nothing, _
                   Optional ByVal parMemo As String = Nothing, _
                   Optional ByVal parWhereTxt As String = Nothing, _
                   Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSelect, strJoin, strWhere, strSql As String, strUnion As String
        Dim xBDateY, xBDateM, xBDateD, xEDateY, xEdateM, xEDateD, xBDateS, xEDateS As String
        parBDate = Replace(parBDate, "'", "''")
        parEDate = Replace(parEDate, "'", "''")
        parBgtDep = Replace(parBgtDep, "'", "''")
        parWorkDep = Replace(parWorkDep, "'", "''")
        parBizCode = Replace(parBizCode, "'", "''")
        parPlanCode = Replace(parPlanCode, "'", "''")
        parOulCode = Replace(parOulCode, "'", "''")
        parAccKind = Replace(parAccKind, "'", "''")
        parMemo = Replace(parMemo, "'", "''")
        ' Detail and total rows are wrapped in an outer select so that a single ORDER BY applies
        ' to both.
        strSql = " Select * From ( "
        strSelect = " Select "
        strSelect += " bgtNo,  IsNull(NullIF(bgtMemo,''),bgsMemo) As bgtMemo ,  IsNull(bgtDate, bgsDate) As bgtDate, B.bgtMoney  " & vbCrLf
        ' The display dates keep the year exactly as entered, so "112/3/5" becomes "112年3月5日"; the
        ' WHERE part built later converts the year for SQL.
        If parBDate <> Nothing Then
            Dim strS() As String
            strS = parBDate.Split("/")
            xBDateY = strS(0)
            xBDateM = strS(1)
            xBDateD = strS(2)
            xBDateS = xBDateY & "年" & xBDateM & "月" & xBDateD & "日"
            strSelect += " , '" & xBDateS & "' As BegDate " & vbCrLf
        Else
            strSelect += " , '' As BegDate " & vbCrLf
        End If

        If parEDate <> Nothing Then
            Dim strS() As String
            strS = parEDate.Split("/")
            xEDateY = strS(0)
            xEdateM = strS(1)
            xEDateD = strS(2)
            xEDateS = xEDateY & "年" & xEdateM & "月" & xEDateD & "日"
            strSelect += " , '" & xEDateS & "' As EndDate " & vbCrLf
        Else
            strSelect += " , '' As EndDate " & vbCrLf
        End If
        ' ChtDate must be built here, because the WHERE section later overwrites xBDateS and
        ' xEDateS with SQL fragments. A missing date concatenates as empty text.
        strSelect += " , '中華民國" & xBDateS & "至" & xEDateS & "' As ChtDate " & vbCrLf
        strSelect += " , D.dptName As BgtDepName  " & vbCrLf
        ' With a filter given, each name column looks up the row's own code; without one it shows
        ' '全部'. All lookups reuse the row's bgtOutlayYear as the code version.
        If parWorkDep <> Nothing Then
            strSelect += " , (Select IsNulL(dptName,'') From codDepartName Where dptCode= IsNull(B.bgtWorkUnitNo, B.bgtDepCode) ) As WorkDepName  "
        Else
            strSelect += "  , '全部' As WorkDepName "
        End If
        If parPlanCode <> Nothing Then
            strSelect += " , (Select IsNull(plnPlanName,'') From codPlanCode Where codCodeVer=bgtOutlayYear And  plnPlanCode=bgtPlanCode ) As PlanName  "
        Else
            strSelect += "  , '全部' As PlanName "
        End If
        If parOulCode <> Nothing Then
            strSelect += " , (Select IsNull(oulOutlayName,'') From codOutlayCode Where codCodeVer=bgtOutlayYear And  oulOutlayCode=bgtOutlayCode ) As OulName  "
        Else
            strSelect += "  , '全部' As OulName " & vbCrLf
        End If
        If parBizCode <> Nothing Then
            strSelect += " , (Select IsNull(BizName,'') From codBizName Where codCodeVer=bgtOutlayYear And  BizCode=bgtBizCode ) As BizName  "
        Else
            strSelect += "  , '全部' As BizName "
        End If
        If parAccKind <> Nothing Then
            strSelect += " , (Select IsNull(accKindName,'') From codAccKindName Where accKind=bgtAccKind) As AccKindName  "
        Else
            strSelect += "  , '全部' As AccKindName " & vbCrLf
        End If
        ' The budget-set join is a left join, so rows without a set are kept and fall back to null
        ' bgsMemo and bgsDate.
        strJoin = " From bgtBudget  B " & vbCrLf
        strJoin += " Left Join bgtBudgetset E On bgsYear=bgtYear And B.bgsNo=E.bgsNo " & vbCrLf
        strJoin += " Left Join codDepartName D On B.bgtDepCode=D.dptCode  " & vbCrLf

        strWhere = " Where bgtYear=" & parBgtYear & vbCrLf
        If parBDate <> Nothing Then
            Dim strS() As String
            strS = parBDate.Split("/")
            ' The year is recomputed with the 1911 offset, so "112/3/5" filters on '2023/3/5'.
            xBDateY = Val(strS(0)) + 1911
            xBDateM = strS(1)
            xBDateD = strS(2)
            xBDateS = " And IsNull(bgtDate, bgsDate)>= '" & xBDateY & "/" & xBDateM & "/" & xBDateD & "' " & vbCrLf
            strWhere += xBDateS
        End If

        If parEDate <> Nothing Then
            Dim strS() As String
            strS = parEDate.Split("/")
            xEDateY = Val(strS(0)) + 1911
            xEdateM = strS(1)
            xEDateD = strS(2)
            xEDateS = " And IsNull(bgtDate, bgsDate)<=  '" & xEDateY & "/" & xEdateM & "/" & xEDateD & "' " & vbCrLf
            strWhere += xEDateS
        End If
        If parBgtDep <> Nothing Then
            strWhere += " And IsNull(B.bgtDepCode,'')= '" & parBgtDep & "' " & vbCrLf
        End If
        If parWorkDep <> Nothing Then
            strWhere += " And IsNull(B.bgtWorkUnitNo, B.bgtDepCode) = '" & parWorkDep & "' " & vbCrLf
        End If
        ' Same defaulting rule as in GetReport11SqlV2: a zero outlay year becomes the current work
        ' year whenever a code filter is present.
        If (parPlanCode <> Nothing Or parOulCode <> Nothing Or parBizCode <> Nothing) And parOulYear = 0 Then
            parOulYear = ToolsFun.WebDateFun.GetWorkCYear()
        End If
        If parPlanCode <> Nothing Then
            strWhere += " And B.bgtPlanCode like '" & parPlanCode & "%' " & _
              " And bgtOutlayYear=" & parOulYear & vbCrLf
        End If
        If parOulCode <> Nothing Then
            strWhere += " And B.bgtOutlayCode like '" & parOulCode & "%' " & _
              " And bgtOutlayYear=" & parOulYear & vbCrLf
        End If
        If parBizCode <> Nothing Then
            strWhere += " And B.bgtbizCode ='" & parBizCode & "' " & _
              " And bgtOutlayYear=" & parOulYear & vbCrLf
        End If
        If parAccKind <> Nothing Then
            strWhere += " And IsNull(B.bgtAccKind,'') = '" & parAccKind & "' " & vbCrLf
        End If
        If parMemo <> Nothing Then
            strWhere += " And IsNull(B.bgtMemo, bgsMemo) LIke '" & parMemo & "%' " & vbCrLf
        End If
        If parWhereTxt <> Nothing Then
            strWhere += parWhereTxt & vbCrLf
        End If

        strSql += strSelect & strJoin & strWhere
        ' The total half reuses strWhere verbatim but has no D join. Filters, including
        ' parWhereTxt, may therefore refer only to B and E columns.
        strUnion = " Union " & vbCrLf
        strUnion += " Select 999999999 As bgtNo " & vbCrLf
        ' The column list must stay aligned with the detail select, with thirteen columns in the
        ' same order, or the UNION fails. bgtNo 999999999 and the memo '合計' mark the total row,
        ' and an empty match sums to 0.
        strUnion += " , '合計' As bgtMemo, Null As bgtDate,  IsNull(Sum(B.bgtMoney ),0) as bgtMoney " & vbCrLf & " , '' As BegDate, '' As EndDate, '' As ChtDate  , ''  As BgtDepName  " & vbCrLf & " , ''  As WorkDepName  , '' As PlanName, '' As OulName " & vbCrLf & " , '' As BizName   , '' As AccKindName " & vbCrLf
        strUnion += " From bgtBudget  B " & vbCrLf
        strUnion += " Left Join bgtBudgetset E On bgsYear=bgtYear And B.bgsNo=E.bgsNo " & vbCrLf
        strUnion += strWhere & vbCrLf
        strSql += strUnion
        strSql += ") DS " & vbCrLf

        strSql += " Order By "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            ' The default order substitutes a far-future date for the total row, so it sorts after
            ' every dated detail row; bgtNo breaks ties.
            strSql += "  (Case When bgtMemo ='合計' Then '3000/01/01' Else  bgtDate end ) , bgtNo"
        End If
        GetReport11SqlV1 = strSql
    End Function

    ''' <summary>
    ''' Builds the report table row by row from the sub-category list, walking it in descending code
    ''' order. Codes with descendants go to InsertSubTotal1 and leaf codes go to SaveData1 together
    ''' with the loaded voucher data. A final grand-total row is read from the shared running
    ''' totals.
    ''' </summary>
    Public Shared Function ShowRpt071(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBDate As String = Nothing, _
                     Optional ByVal parEDate As String = Nothing, _
                     Optional ByVal parOulCode As String = Nothing, _
                     Optional ByVal parOulYear As Integer = 0) As DataTable
        Dim dtSubCat, dtDataVisas, dtDataSet As DataTable

        ' Only code, name and level are selected, and rows come back in descending SubCatCode
        ' order, which sets the order in which rows are added.
        dtSubCat = BasicDataDT.GetSubCatDT(parAcmYear, _
                                     " Select SubCatCode, SubCatName, SubCatLevel  ", Nothing, Nothing, Nothing, " SubCatCode Desc ")
        ShowRpt071 = New DataTable
        ShowRpt071.Columns.Add("DataNo")
        ShowRpt071.Columns.Add("DataDate")
        ShowRpt071.Columns.Add("OulName")
        ShowRpt071.Columns.Add("Memo")
        ShowRpt071.Columns.Add("PlanName")
        ShowRpt071.Columns.Add("Pay")
        ShowRpt071.Columns.Add("KeepMoney")
        ShowRpt071.Columns.Add("TotalMoney")
        ShowRpt071.Columns.Add("ReturnMoney")
        ShowRpt071.Columns.Add("MarkDate")
        ShowRpt071.Columns.Add("ReturnDate")
        ' These shared totals are reset before the loop, so totals from an earlier call do not
        ' carry into this report; rows added by the calls below are expected to accumulate into
        ' them.
        dblMyTotalPay = 0
        dblMyTotalKeep = 0
        dblMyTotalAll = 0
        dblMyTotalReturn = 0

        dtDataSet = New DataTable
        ' dtDataSet refers to the same table as dtSubCat. Setting the view filter does not change
        ' dtSubCat.Rows, so the loop still visits every row.
        dtDataSet = dtSubCat
        dtDataVisas = LoadDataSetRpt07(parAcmYear, parBDate, parEDate, "04", parOulYear)
        Dim iCnt As Integer
        For iCnt = 0 To dtSubCat.Rows.Count - 1
            dtDataSet.DefaultView.RowFilter = " SubCatCode Like '" & dtSubCat.Rows(iCnt).Item("SubCatCode") & "%'"
            ' The prefix filter always matches the code itself. A count above 1 means at least one
            ' longer code starts with it, so the code is a parent; for example, "01" with "0101"
            ' present gives 2.
            If dtDataSet.DefaultView.Count > 1 Then
                ShowRpt071 = InsertSubTotal1(dtSubCat.Rows(iCnt).Item("SubCatCode") & "", ShowRpt071, dtSubCat.Rows(iCnt).Item("SubCatCode") & "", dtSubCat.Rows(iCnt).Item("SubCatName") & "", False)
            Else
                ShowRpt071 = SaveData1(dtDataVisas, ShowRpt071, dtSubCat.Rows(iCnt).Item("SubCatCode") & "", dtSubCat.Rows(iCnt).Item("SubCatName") & "", True)
            End If
        Next
        ' The grand-total row uses DataNo "99" and takes its money values from the four shared
        ' totals.
        Dim dr2 As DataRow = ShowRpt071.NewRow
        dr2.Item("DataNo") = "99"
        If ShowRpt071.Rows.Count > 0 Then
            dr2.Item("DataDate") = ShowRpt071.Rows(0).Item("DataDate")
        Else
            ' With no rows added there is no date to copy, so the header falls back to the current
            ' work year passed through WNumToCNum.
            dr2.Item("DataDate") = "中華民國" & BaseBiz.WNumToCNum(ToolsFun.WebDateFun.GetWorkCYear()) & "年度"
        End If
        dr2.Item("OulName") = "總計"
        dr2.Item("Pay") = dblMyTotalPay
        dr2.Item("KeepMoney") = dblMyTotalKeep
        dr2.Item("TotalMoney") = dblMyTotalAll
        dr2.Item("ReturnMoney") = dblMyTotalReturn
        ShowRpt071.Rows.Add(dr2)

    End Function

    ''' <summary>
    ''' Builds a text command from GetDataSql and attaches typed parameters. Each parameter is added
    ''' only when its argument is supplied: a non-Nothing date or code, or an outlay year above
    ''' zero.
    ''' </summary>
    Public Shared Function LoadDataSetRpt071(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parSDate As String = Nothing, _
                  Optional ByVal parEDate As String = Nothing, _
                  Optional ByVal parOulCode As String = Nothing, _
                  Optional ByVal parOulYear As Integer = 0) As DataTable
        Dim cmn As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim CnDb As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
        With cmn
            .CommandType = CommandType.Text
            .Connection = CnDb
            ' The new connection is passed both to GetDataSql and to the command, so any lookup
            ' done while building the SQL uses the same connection.
            .CommandText = GetDataSql(parAcmYear, parSDate, parEDate, parOulCode, parOulYear, CnDb)
            With .Parameters
                If parSDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime, 0))
                    cmn.Parameters("@SDate").Value = ToolsFun.WebDateFun.StrToDate(parSDate, 1)
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
                    ' The start and end strings go through StrToDate with 1 and 31 respectively,
                    ' and are sent as DateTime parameters rather than as text in the SQL.
                    cmn.Parameters("@EDate").Value = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                End If
                If parOulYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parOulYear", SqlDbType.SmallInt, 0))
                    cmn.Parameters("@parOulYear").Value = parOulYear
                End If
                If parOulCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar, 0))
                    cmn.Parameters("@parOulCode").Value = parOulCode
                End If
            End With
        End With
        ' The returned table is whatever GetDbTable loads from the prepared command.
        Return ToolsFun.MsDbFun.GetDbTable(cmn)
    End Function
End Class
