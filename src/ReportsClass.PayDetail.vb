' Shared report helpers for ReportsClass that build SQL text and run it through MsDbFun.
' GetPayDetailRpt09DT wraps the detail source from ReportFun.CreatePayDetailTmpDT in a rolled-up
' query that returns detail rows plus subtotal and total rows. UpdateInspect rewrites inspect
' marks in RptDtl08 with a delete-then-insert batch. GetMasterMemo walks from the most specific
' record table down to actMain until it finds memo text. The two estimate-sum functions pass their
' filters to scalar database functions, sending the text null for any filter not given. The
' methods share no state apart from the database and any connection or command the caller passes
' in.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic.DateAndTime
Imports DB.Base.BIZ.BaseClass
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports ToolsFun.StrFun

Partial Public Class ReportsClass

    ''' <summary>
    ''' Returns the payment-detail report table for one accounting year, with optional filters for
    ''' budget unit, work unit and outlay year/code. When no connection is passed, one is created
    ''' and opened here; a connection the caller supplies is used as given.
    ''' </summary>
    Public Shared Function GetPayDetailRpt09DT(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional parWorkDepCode As String = Nothing, _
    Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        ' A code such as "104:A01" holds both the year and the code, so it becomes parOulYear 104
        ' and parOulCode "A01", replacing any parOulYear passed in. IndexOf > 0 means that a code
        ' starting with ":" is not split.
        If parOulCode <> Nothing AndAlso parOulCode.IndexOf(":") > 0 Then
            parOulYear = parOulCode.Split(":")(0)
            parOulCode = parOulCode.Split(":")(1)
        End If

        ' A year of zero or less falls back to the current work year from WebDateFun.
        If parAcmYear <= 0 Then
            parAcmYear = WebDateFun.GetWorkCYear()
        End If

        If parCn Is Nothing Then
            parCn = MsDbFun.NewConn()
            parCn.Open()
        End If

        Dim rstDT As DataTable

        '========每個分類捆綁起來，SODR、NON DORDER 不捆，總額為0不顯示====================
        Dim parSqlCm As New SqlCommand
        With parSqlCm
            .CommandType = CommandType.Text
            .Connection = parCn

            ' The returned text goes after From with the alias MyDS and is joined to actMain on
            ' budget year and number where acmbgtkind is '1'. The Select labels rollup rows. When
            ' acvAccKind is rolled up, the memo is the outlay year followed by '年度總計'. When only
            ' acmNo is rolled up, it is the kind name followed by '合計'. Detail rows take the first
            ' non-null memo from MyDS, then actMain2, actMain1 and actMain. Product dates come
            ' from actMain2, else actMainProd, printed as year minus 1911/month/day, so 2015-04-09
            ' becomes 104/4/9. The first sum needs prepay flag '1' and money kind >= 11, the
            ' second needs kind < 10, so kind 10 counts in neither.
            Dim strPayDtl As String = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 5, atoi(parAcmYear), True, True, True, True, True, "##_TA", parCn)

            '20150409 因為用戶希望看到捆綁起來的結果，所以將分類捆綁起來，僅將SODR DORDER另外成列顯示
            .CommandText = " Select (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else IsNull(MyDS.acvOutlayYear, MyDS.AcmYear) End)  As acmYear " & vbCrLf _
            & " , ( Case When grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else Max(M.acmwordnum) End ) as acmWordNum  " & vbCrLf _
            & " , ( Case When grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else IsNull(IsNull(Max(M2.acmPayName),Max(M1.acmPayName)), Max(M.acmPayName) ) End ) as acmPayName  " & vbCrLf _
            & ", ( Case  When grouping( myds.acvAccKind)=1  and Grouping( myds.acvoutlayyear)=0 Then  ltrim(myds.acvOutlayYear) + '年度總計'  " _
            & " When  grouping( myds.acmNo)=1 Then " _
            & "   IsNull( ( select  top 1 AK.acckindname from  codAcckindName AK where  AK.accKind=MyDS.acvacckind ) ,'')  +  '合計' " _
            & " Else  IsNull(IsNull(IsNull( Max(MyDS.acvMemo),Max(M2.acmMemo)), Max(M1.acmMemo)),Max( M.acmMemo)) End ) as acvMemo " _
            & "   , (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else Max(MyDS.acvOutlayYear) end)   As acvOutlayYear ,  Max(MyDS.acvPlanCode) As acvPlanCode, Max( MyDS.acvOutlayCode) As acvOutlayCode  " & vbCrLf _
            & " , ( Case When   grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else  " _
            & "  CONVERT(varchar, (CASE WHEN IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate)) IS NOT NULL THEN YEAR(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate))) - 1911 END)) + '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate)))) + '/' + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseSDate),Max( MP.acmProdCaseSDate)))) " _
            & " End ) As acmProdCaseSDate " _
            & " , ( Case When   grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else  " _
            & "  CONVERT(varchar, (CASE WHEN IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate)) IS NOT NULL THEN YEAR(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))) - 1911 END)) + '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseEDate),Max( MP.acmProdCaseEDate)))) + '/' " _
            & " + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))))" _
            & " End )  As acmProdCaseEDate " _
            & " ,Sum((CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' And acvMoney_Kind >=11 THEN MyDS.acvMoney Else 0 END) ) AS 暫付未轉正數 " _
            & " ,Sum((CASE WHEN acvMoney_Kind < 10  THEN MyDS.acvMoney Else 0  END)) AS 簽證未報支數 " _
            & " , MyDS.acvAcckind " _
            & " , (Case When  Grouping(myds.acmNo)=0 Then   Max(ED.acmReason) End)  As acmReason   " _
            & " , Grouping(myds.acmNo)  As AutoCnt    " _
            & " ,  ( Select  top 1 AK.accKindName from  codAcckindName AK where  AK.accKind=MyDS.acvAccKind ) as accKindName  " _
            & " , Max( acvOutlayYear) as acvOutlayYear " _
            & " From  " & vbCrLf _
            & strPayDtl & "  MyDS " & vbCrLf _
            & "            Join" & vbCrLf _
            & "   ( actMain M left join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf _
            & "       Left Join actMain2 M2 On M2.acmYear=M.acmYear And M2.acmNo=M.acmNo And M2.acmNo1=ISNULL(M1.acmNo1,0) " & vbCrLf _
            & "   )" & vbCrLf _
            & "   On MyDS.acmYear= M.acmbgtYear  " & vbCrLf _
            & "   And MyDS.acmNoPrv=M.acmbgtacmNo " & vbCrLf _
            & "   And isnull(acmbgtkind,'')='1'" & vbCrLf _
            & "   And ISNULL(MyDS.acmNo1,0)= IsNull(M1.acmNo1,0)" & vbCrLf _
            & " Left Join actMainProd MP On MP.acmYear = IsNull(M1.acmYear,  M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNulL(M1.acmNo1,0) " _
            & " Left Join actExtraDtl ED On MyDS.acmYear= ED.acmYear And MyDS.acmNo=ED.acmNo And IsNull(ED.acmNo1,0)=IsNull(MyDS.acmNo1,0)  " _
            & " Where MyDS.acmYear=@parAcmYear "

            ' Rows with acvMoney_resFlag equal to 2 are left out whatever filters are given.
            .CommandText &= " And acvMoney_resFlag<>2 "

            ' These filters go into the Where text, ahead of Group by, since they test row columns.
            If parBgtDepCode <> Nothing Then .CommandText &= " And IsNull(IsNull(M2.acmBgtUnitNo, M2.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "

            ' The work unit from actMain2 wins over the one from actMain when both exist.
            If parWorkDepCode <> Nothing Then .CommandText &= " And IsNull(M2.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "

            ' Prefix match: code "A01" also matches "A0123".
            If parOulCode <> Nothing Then .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            If parOulYear > 0 Then .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "

            ' Keeps only rows where at least one of the two sum expressions is non-zero, so
            ' all-zero details never reach the rollup. ROLLUP adds subtotal rows at each grouping
            ' level. The Having clause keeps full detail rows (acvNo1 not rolled up) and rows
            ' where acmNo is rolled up, which are the per-kind subtotals and per-outlay-year
            ' totals. It drops the intermediate acmNo1/acvNo levels and the grand total (acmYear
            ' rolled up).
            .CommandText &= " And ( (CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' And acvMoney_Kind >=11  THEN MyDS.acvMoney Else 0 END) <> 0 " _
                                   & " Or (CASE WHEN acvMoney_Kind < 10   THEN MyDS.acvMoney Else 0 END) <>0 ) " _
            & " Group by Myds.acmYear , Myds.acvOutlayYear, Myds.acvAccKind, Myds.acmNo, IsNull(myds.AcmNo1,0), Myds.acvNo , Myds.acvNo1 " _
            & " With ROLLUP Having (Grouping( myds. acmno)=1 or grouping(Myds.acvNo1)=0) and grouping(Myds.acmyear)=0  "

            ' Sorts outlay years in descending order. Within a year, rolled-up rows whose kind is
            ' null sort as 'zzzz', so the year total comes after every kind. AutoCnt (0 for
            ' detail, 1 for subtotal) puts each kind's details before its subtotal.
            .CommandText &= " Order By  (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else Max(MyDS.acvOutlayYear) end)  DEsc, MyDS.acmYear , ( Case When Grouping(myds.acmNo)=1 Then  IsNull( myds.acvacckind,'zzzz') Else MyDS.acvAccKind   End ), AutoCnt ,  acvPlanCode, acvOutlayCode, acmPayName, acvMemo  "

            With .Parameters
                Dim Page_StartDate As String
                If parBDate IsNot Nothing Then
                    Page_StartDate = WebDateFun.StrToDate(parBDate, 1)
                End If

                Dim Page_EndDate As String
                If parEDate IsNot Nothing Then
                    Page_EndDate = WebDateFun.StrToDate(parEDate, 31)
                End If


                If parBDate <> Nothing Then .Add(New SqlParameter("@SDate", Page_StartDate))
                If parEDate <> Nothing Then .Add(New SqlParameter("@EDate", Page_EndDate))
                ' @parAcmYear is always added. Each optional parameter is added under the same
                ' condition that appended its Where text, so every placeholder in the command has
                ' a value.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
            End With
        End With
        ' The whole grouped result, subtotal rows included, comes back as a single DataTable.
        rstDT = MsDbFun.GetDbTable(parSqlCm)
        Return rstDT

    End Function

    '巢狀用來更新巢狀與稽核記號
    Public Shared Sub UpdateInspect(parSqlCm As SqlClient.SqlCommand, parInspect As Boolean, parAcmYear As Integer, parAcmNo As Integer, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = -1, Optional parAcvNo1 As Integer = -1, Optional parAcmNo2 As Integer = -1, Optional parAcvNo2 As Integer = -1, Optional parAcpPayYear As Integer = -1, Optional parAcpPayNo As Integer = -1, Optional parAcvSubNo As Integer = -1, Optional parAcpPayNo1 As Integer = -1, Optional parAcvSubNo1 As Integer = -1)
        ' Deletes the RptDtl08 rows that match the key parts given, then, if parInspect is true,
        ' inserts one row marked inspect '1'. Key parts left at their defaults are not used in the
        ' delete filter, so the delete covers more rows, but the insert still writes those
        ' defaults. Example: year 104, acmNo 5, parAcvNo 3 deletes every row for 104/5/acvNo 3 and
        ' inserts (104,5,3,-1,-1,-1,-1,-1,-1,-1,-1,-1,'1').
        Dim strSql As String = " Delete From  RptDtl08 Where        acmYear   =" & parAcmYear & _
        "     And  acmNo      = " & parAcmNo
        ' acvNo filters only when it is above 0, while the other parts filter from 0 upward, so an
        ' acvNo of 0 means "any".
        If parAcvNo > 0 Then strSql &= " And acvNo =  " & parAcvNo
        If parAcmNo1 > -1 Then strSql &= " And acmNo1 =  " & parAcmNo1
        If parAcvNo1 > -1 Then strSql &= " And acvNo1 =  " & parAcvNo1
        If parAcmNo2 > -1 Then strSql &= " And acmNo2 =  " & parAcmNo2
        If parAcvNo2 > -1 Then strSql &= " And acvNo2 =  " & parAcvNo2
        If parAcpPayYear > -1 Then strSql &= " And acpPayYear =  " & parAcpPayYear
        If parAcpPayNo > -1 Then strSql &= " And acpPayNo =  " & parAcpPayNo
        If parAcvSubNo > -1 Then strSql &= " And AcvSubNo =  " & parAcvSubNo

        If parAcpPayNo1 > -1 Then strSql &= " And acpPayNo1 =  " & parAcpPayNo1
        If parAcvSubNo1 > -1 Then strSql &= " And AcvSubNo1 =  " & parAcvSubNo1

        ' Both statements go into one batch separated by ';'. With parInspect false only the
        ' delete runs, which clears the mark.
        If parInspect Then
            strSql &= "  ; Insert Into RptDtl08 (    acmYear, acmNo,  acvNo  , acmNo1, acvNo1  , acmNo2, acvNo2  , acpPayYear, acpPayNo, acvSubNo  , acpPayNo1, acvSubNo1, inspect  )" & _
            " Values (    " & parAcmYear & ", " & parAcmNo & ", " & parAcvNo & " , " & parAcmNo1 & ", " & parAcvNo1 & " , " & parAcmNo2 & ", " & parAcvNo2 & " , " & parAcpPayYear & ", " & parAcpPayNo & ", " & parAcvSubNo & " , " & parAcpPayNo1 & ", " & parAcvSubNo1 & " , '1'  ) "
        End If

        With parSqlCm
            ' The caller's command is reused with its own connection, so any old parameters are
            ' cleared before the new text is set.
            .Parameters.Clear()
            .CommandText = strSql
            Try
                ' Runs the batch for its side effects; the returned value is not used.
                MsDbFun.GetDbVal(parSqlCm)
            Catch ex As Exception
                Throw ex
            End Try
        End With
    End Sub

    '取主檔相關說明
    Public Shared Function GetMasterMemo(parAcmYear As Integer, parAcmNoPrv As Integer, Optional parAcmNo1 As Integer = -1, Optional parAcmNo2 As Integer = -1, Optional parAcpPayYear As Integer = -1, Optional parAcpPayNo As Integer = -1, Optional parAcpPayNo1 As Integer = -1, Optional parCn As SqlConnection = Nothing) As String
        ' Lookups run from the most specific table to the least: actPay1, actPay, actMain2,
        ' actMain1, then actMain. The first memo that is not empty is returned. Appending "" turns
        ' a null database result into an empty string, and a VB comparison with Nothing treats ""
        ' as Nothing, so a missing memo and an empty one both move on to the next table.
        Dim strMemo As String

        ' actPay1 is tried only when parAcpPayNo1 is positive, while the actMain2 and actMain1
        ' lookups run from 0 upward.
        If parAcpPayNo1 > 0 Then
            strMemo = " Select acpMemo From actPay1 Where acmYear= " & parAcmYear & " And acmNo= " & parAcmNoPrv & " And acpPayYear= " & parAcpPayYear & " And acpPayNo = " & parAcpPayNo & " And acpPayNo1= " & parAcpPayNo1
            strMemo = MsDbFun.GetDbVal(strMemo, , parCn) & ""
        End If
        If strMemo <> Nothing Then Return strMemo

        If parAcpPayNo > 0 Then
            strMemo = " Select acpMemo From actPay Where acmYear= " & parAcmYear & " And acmNo= " & parAcmNoPrv & " And AcmNo1=" & parAcmNo1 & " And acpPayYear= " & parAcpPayYear & " And acpPayNo = " & parAcpPayNo
            strMemo = MsDbFun.GetDbVal(strMemo, , parCn) & ""
        End If
        If strMemo <> Nothing Then Return strMemo

        If parAcmNo2 > -1 Then
            strMemo = " Select acmMemo From actMain2 Where acmYear= " & parAcmYear & " And acmNo= " & parAcmNoPrv & " And AcmNo1=" & parAcmNo1 & " And acmNo2= " & parAcmNo2
            strMemo = MsDbFun.GetDbVal(strMemo, , parCn) & ""
        End If
        If strMemo <> Nothing Then Return strMemo

        If parAcmNo1 > -1 Then
            strMemo = " Select acmMemo From actMain1 Where acmYear= " & parAcmYear & " And acmNo= " & parAcmNoPrv & " And AcmNo1=" & parAcmNo1
            strMemo = MsDbFun.GetDbVal(strMemo, , parCn) & ""
        End If

        If strMemo <> Nothing Then Return strMemo

        If parAcmNoPrv > -1 Then
            strMemo = " Select acmMemo From actMain Where acmYear= " & parAcmYear & " And acmNo= " & parAcmNoPrv
            strMemo = MsDbFun.GetDbVal(strMemo, , parCn) & ""
        End If

        ' Returns Nothing when parAcmNoPrv is negative and no lookup ran, and an empty string when
        ' actMain holds no memo.
        Return strMemo

    End Function
    '   *********************************************************************************
    '   * 功能說明：  取得應再付未簽證數
    '   *********************************************************************************
    Public Shared Function GetGetEstimateMoneySum1(parAcmYear As Integer, parAcmNoPrv As Integer, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parEDateStr As String = Nothing _
    , Optional ByVal parSDateStr As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As Double

        Dim rstVal As Double = 0
        Dim parSqlSt As String
        Dim rstDT As DataTable
        ' Each argument starts as the text null, so any filter not given reaches
        ' fn_GetEstimateMoneySum1 as SQL NULL; numbers of 0 or less count as not given.
        Dim pAcmYear As String = "null"
        Dim pAcmNoPrv As String = "null"
        Dim pAcmNo2 As String = "null"
        Dim pEDateStr As String = "null"
        Dim pSDateStr As String = "null"

        If parAcmYear > 0 Then pAcmYear = parAcmYear
        If parAcmNoPrv > 0 Then pAcmNoPrv = parAcmNoPrv
        If parAcmNo2 > 0 Then pAcmNo2 = parAcmNo2

        ' Dates are normalized by WebDateFun.StrToDate and wrapped in single quotes to form SQL
        ' string literals.
        If parEDateStr <> Nothing Then
            pEDateStr = parEDateStr
            pEDateStr = WebDateFun.StrToDate(pEDateStr, 0)
            pEDateStr = "'" + pEDateStr + "'"
        End If

        If parSDateStr <> Nothing Then
            pSDateStr = parSDateStr
            pSDateStr = WebDateFun.StrToDate(pSDateStr, 0)
            pSDateStr = "'" + pSDateStr + "'"
        End If

        ' The argument order is year, start date, end date, acmNo, acmNo2, which differs from this
        ' method's parameter order. Example: (104, 5) with no dates builds "Select
        ' dbo.fn_GetEstimateMoneySum1(104,null,null,5,null)".
        parSqlSt = "Select dbo.fn_GetEstimateMoneySum1(" & pAcmYear & "," & pSDateStr & "," & pEDateStr & "," & pAcmNoPrv & "," _
            & pAcmNo2 & ")"

        rstDT = MsDbFun.GetDbTable(parSqlSt, , parCn)
        ' Takes the first column of the first row and parses it with atof; with no rows the result
        ' stays 0.
        If rstDT.Rows.Count > 0 Then
            rstVal = atof(rstDT.Rows(0).Item(0).ToString)
        End If

        Return rstVal

    End Function
    '*********************************************************************************
    '*********************************************************************************
    '   * 功能說明：  取得應再付未簽證數
    '   *********************************************************************************
    Public Shared Function GetGetEstimateMoneySum2(parAcmYear As Integer, Optional ByVal paracvBgtSourceCode As String = Nothing _
    , Optional ByVal paracvAccKind As String = Nothing, Optional ByVal paracmBgtUnitNo As String = Nothing _
    , Optional ByVal paracvOutlayYear As Integer = Nothing, Optional ByVal parplnPlanCode As String = Nothing _
    , Optional ByVal paroulOutlayCode As String = Nothing, Optional ByVal parEDateStr As String = Nothing _
    , Optional ByVal parSDateStr As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As Double

        Dim rstVal As Double = 0
        Dim parSqlSt As String
        Dim rstDT As DataTable


        ' As in GetGetEstimateMoneySum1, every argument defaults to the literal null.
        Dim pAcmYear As String = "null"
        Dim pbgtSourceCode As String = "null"
        Dim pAccKind As String = "null"
        Dim pBgtUnitNo As String = "null"
        Dim pOutlayYear As String = "null"
        Dim pPlanCode As String = "null"
        Dim pOutlayCode As String = "null"
        Dim pEDateStr As String = "null"
        Dim pSDateStr As String = "null"

        ''若未挑選傳入空字串，若無選擇則傳入NULL字串
        If parAcmYear > 0 Then pAcmYear = parAcmYear

        ' Nothing and "" both compare equal to "", so either one leaves the argument null.
        ' Otherwise quotes are doubled and the value is wrapped, so A'B is sent as 'A''B'.
        If paracvBgtSourceCode <> "" Then
            pbgtSourceCode = paracvBgtSourceCode
            pbgtSourceCode = "'" + pbgtSourceCode.Replace("'", "''") + "'"
        End If

        If paracvAccKind <> "" Then
            pAccKind = paracvAccKind
            pAccKind = "'" + pAccKind.Replace("'", "''") + "'"
        End If

        If paracmBgtUnitNo <> "" Then
            pBgtUnitNo = paracmBgtUnitNo
            pBgtUnitNo = "'" + pBgtUnitNo.Replace("'", "''") + "'"
        End If

        ' Leaving paracvOutlayYear out gives Nothing, which for an Integer is 0, so it is sent as
        ' null.
        If paracvOutlayYear > 0 Then pOutlayYear = paracvOutlayYear

        If parplnPlanCode <> "" Then
            pPlanCode = parplnPlanCode
            pPlanCode = "'" + pPlanCode.Replace("'", "''") + "'"
        End If

        If paroulOutlayCode <> "" Then
            pOutlayCode = paroulOutlayCode
            pOutlayCode = "'" + pOutlayCode.Replace("'", "''") + "'"
        End If

        If parEDateStr <> Nothing Then
            pEDateStr = parEDateStr
            pEDateStr = WebDateFun.StrToDate(pEDateStr, 0)
            pEDateStr = "'" + pEDateStr + "'"
        End If

        If parSDateStr <> Nothing Then
            pSDateStr = parSDateStr
            pSDateStr = WebDateFun.StrToDate(pSDateStr, 0)
            pSDateStr = "'" + pSDateStr + "'"
        End If

        ' Argument order for fn_GetEstimateMoneySum2: year, start date, end date, budget source,
        ' account kind, budget unit, outlay year, plan code, outlay code.
        parSqlSt = "Select dbo.fn_GetEstimateMoneySum2(" & pAcmYear & "," & pSDateStr & "," & pEDateStr & "," & pbgtSourceCode & "," _
            & pAccKind & "," & pBgtUnitNo & "," & pOutlayYear & "," & pPlanCode & "," & pOutlayCode & ")"

        rstDT = MsDbFun.GetDbTable(parSqlSt, , parCn)
        ' A missing row gives 0; otherwise the scalar is parsed with atof.
        If rstDT.Rows.Count > 0 Then
            rstVal = atof(rstDT.Rows(0).Item(0).ToString)
        End If

        Return rstVal

    End Function

#Region "CheckVisaLevel"

    Private Function CheckVisaLevel(parAcmYear As Integer, parAcmNo As Integer, parOulYear As Integer, parPlanCode As String, parOulCode As String, Optional parAcmNo1 As Integer = 0, Optional parCn As SqlConnection = Nothing) As String
        Dim rtnValue As String
        Dim selectSqlSt As String
        Dim selectDt As DataTable

        ' Loads the actVisa rows matching year, number, plan code, outlay code and outlay year,
        ' with quotes in the two codes doubled.
        selectSqlSt = " Select * From  actVisa Where acmYear=" & parAcmYear & " And acmNo= " & parAcmNo & " And acvPlanCode ='" & Replace(parPlanCode, "'", "''") & "' And acvOutlayCode ='" & Replace(parOulCode, "'", "''") & "' And acvOutlayYear =" & parOulYear & ""
        selectDt = MsDbFun.GetDbTable(selectSqlSt)


        '先查第1層
        selectSqlSt = " Select acmNo From  actVisa1 Where acmYear=" & parAcmYear & " And acmNo= " & parAcmNo & " And AcmNo1=" & parAcmNo1 & " And acvPlanCode ='" & parPlanCode & "' And acvOutlayCode ='" & parOulCode & "' And acvOutlayYear =" & parOulYear & " "

        selectSqlSt = " Select IsNull(PV.acvMoney, V1.acvMoney) From  actVisa V " & _
        " Left Join actVisa V1 On V1.acmYear=V.acmYear and V1.acmNo=V.acmNo " & _
        " Left Join actPayVisa PV On PV.acmYear =IsNull(V1.acmYear, V.acmYear) And PV.acmNo=IsNull(V1.acmNo, V.acmNo) And PV.acmNo1=IsNulL(V1.acmNo1, 0) " & _
         "  Where  IsNull(IsNull(PV.acmYear, V1.acmYear), V.acmYear)=" & parAcmYear & " And IsNull(IsNull(PV.acmNo, V1.acmNo),V.acmNo)= " & parAcmNo & " And AcmNo1=" & parAcmNo1 & " And acvPlanCode ='" & parPlanCode & "' And acvOutlayCode ='" & parOulCode & "' And acvOutlayYear =" & parOulYear & " "

        Return rtnValue
    End Function

#End Region

End Class
