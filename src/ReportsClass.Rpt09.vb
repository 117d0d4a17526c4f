' Builds the data tables for two budget reports from voucher-level payment detail.
' GetPayDetailRpt08DT wraps the SQL returned by GetPayDetailSQL and joins it to the actMain header
' tables and to RptDtl08. It then sums actual, advance and reserved amounts per resolved word
' number. ShowRpt09 takes rows from GetPayDetailRpt09DT on a connection it opens itself, and looks
' up plan and outlay names for each row on that same connection. It reshapes everything into a
' string-column table for the reserve application form, closing the connection before returning.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebStrFun
Imports ToolsFun.WebSysFun

Imports DB.LSBAct.DAT.ReportFun
Imports DB.LSBAct.DAT.Sec2Fun
Imports DB.LSBAct.DAT.Year3Fun
Imports DB.LSBAct.DAT.LSBActReportFun
Imports DB.LSBAct.DAT.LSBCodeFun
Imports DB.Base.BIZ.BaseBiz
Imports DB.LSBAct.DAT.RegisterFun

Imports DB.BasicData.DAT.MgLvFun

Partial Public Class ReportsClass

    ''' <summary>
    ''' Returns one row per resolved word number, with Max of the text columns and Sum of the three
    ''' amount columns; every filter argument is optional and is skipped when absent.
    ''' </summary>
    Public Shared Function GetPayDetailRpt08DT( _
                  Optional ByVal parAcmYear As Integer = 0, _
                  Optional ByVal parBgtDepCode As String = Nothing, _
                  Optional ByVal parBDate As String = Nothing, _
                  Optional ByVal parEDate As String = Nothing, _
                  Optional ByVal parWorkDepCode As String = Nothing, _
                  Optional ByVal parOulYear As Integer = 0, _
                  Optional ByVal parOulCode As String = Nothing _
                ) As DataTable
        ' VB treats Nothing and "" as equal here, so an empty outlay code counts as absent and
        ' adds no filter.
        If parOulCode <> Nothing Then
            ' A combined "year:code" value such as "105:5101" sets parOulYear to 105 and
            ' parOulCode to "5101", overriding any year passed in; a colon at position 0 is not
            ' split.
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":")(0))
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If

        ' A zero or negative year falls back to the current working year from GetWorkCYear.
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(Nothing, 0)

        Dim MyDT As DataTable
        Dim cn As SqlConnection = New SqlConnection()
        cn = NewConn(Nothing, Nothing)
        cn.Open()
        Dim cm As New SqlCommand()
        With cm
            .CommandType = CommandType.Text
            .Connection = cn
            ' The outer query groups the inner rows, so several vouchers that share one word
            ' number collapse into a single report row.
            .CommandText = " Select   Max( 廠商) As  廠商 , Max( 摘要) As  摘要 , Max( V2Money) as V2Money, Max(工作計畫) As 工作計畫  , Sum(實支金額 ) as 實支金額, Sum(暫付金額 ) As 暫付金額 , Sum( 保留金額) As  保留金額, Max(acmYear) As acmYear  From ( "
            .CommandText += " Select EV.AcmYear, IsNull(M1.acmPayName, M.acmPayName ) as 廠商, IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo)  as 摘要, EV.V2Money "
            ' Scalar subquery picking the level-3 plan whose code is a prefix of the voucher plan
            ' code in the voucher's outlay-year code version; SQL Server raises an error if more
            ' than one plan row matches.
            .CommandText += ",( Select plnPlanName From codPlanCode PND Where PND.codCodeVer = EV.acvOutlayYear " _
                             & " And EV.acvPlanCode Like PND.plnPlanCode +'%'  AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  " _
                             & ") As 工作計畫 "
            ' Amounts are split by prepay flag and money kind, and each split also requires the
            ' header year to equal the pay year. For example, kind 12 with no prepay flag takes
            ' PV1Money, kind 11 takes PVMoney, and kind 10 without the flag lands in none of the
            ' three columns.
            .CommandText += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND M.acmYear=EV.acpPayYear THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf
            .CommandText += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND M.acmYear=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf
            ' AND binds before OR, so a prepay-flagged row counts as reserved whatever its year or
            ' kind, while an unflagged row needs kind below 10 and a matching year.
            .CommandText += " ,(CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' Or acvMoney_Kind <10 AND M.acmYear=EV.acpPayYear THEN EV.acvMoney END) AS 保留金額 "
            ' NULLIF turns blank strings into NULL, so the top word number wins, then the source
            ' word number, then the plain word number; this value is the grouping key.
            .CommandText += " ,ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum "
            .CommandText += " From ("

            .CommandText += DB.LSBAct.DAT.ReportFun.GetPayDetailSQL(parEDate, parBDate, 3, 0, True, True, True, True, True, "1,2,3,6,7", 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' actMain only matches rows with no first-level sub number, so for sub-level rows M is
            ' NULL and the year comparisons in the CASE columns are never true.
            .CommandText += " ) EV Left Join actMain M On EV.acmYear= M.acmYear And EV.acmNo=M.acmNo And IsNull(EV.acmNo1,0)=0  "
            .CommandText += " Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=EV.acmNo And M1.acmNo1=EV.acmNo1 "
            .CommandText += " Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=EV.acmNo And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2 "

            ' Inner join: only detail rows already present in RptDtl08 survive, matched on the
            ' full key with NULL key parts compared as 0.
            .CommandText += "    Join RptDtl08 RP On RP.acmYear       = EV.acmYear " & _
                                     " And RP.acmNo      = IsNull(EV.acmNo, 0) " & _
                                      " And RP.acmNo1     = IsNull(EV.acmNo1, 0) " & _
                                     " And RP.acmNo2     = IsNull(EV.acmNo2, 0) " & _
                                      " And RP.acvNo      = IsNull(EV.acvNo, 0) " & _
                                      " And RP.acvNo1     = IsNull(EV.acvNo1, 0) " & _
                                      " And RP.acvNo2     = IsNull(EV.acvNo2, 0) " & _
                                      " And RP.acpPayYear = IsNull(EV.acpPayYear, 0) " & _
                                      " And RP.acpPayNo   = IsNull(EV.acpPayNo, 0) " & _
                                      " And RP.acvSubNo   = IsNull(EV.acvSubNo, 0) " & _
                                      " And RP.acpPayNo1  = IsNull(EV.acpPayNo1, 0) " & _
                                      " And RP.acvSubNo1  = IsNull(EV.acvSubNo1, 0) "

            .CommandText += " Where EV.acmYear=@parAcmYear "

            ' Budget unit prefers the first sub-level header over the main header, and within each
            ' falls back from budget unit to work unit.
            If parBgtDepCode <> Nothing Then
                .CommandText += " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            End If
            If parWorkDepCode <> Nothing Then
                .CommandText += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            End If
            ' Prefix match, so an outlay code "51" also selects "5101" and "5102".
            If parOulCode <> Nothing Then .CommandText += " And EV.acvOutlayCode like @parOulCode +'%' "
            If parOulYear > 0 Then .CommandText += " And EV.acvOutlayYear =@parOulYear "
            ' Closes the derived table opened in the first CommandText line.
            .CommandText += " ) MyDS Group By acmWordNum "

            Dim Params As SqlParameterCollection = .Parameters
            ' Date strings are converted by StrToDate before being bound to DateTime parameters;
            ' the parameters are named @SDate and @EDate.
            If parBDate <> Nothing Then
                Params.Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                parBDate = StrToDate(parBDate, 1)
                cm.Parameters("@SDate").Value = parBDate
            End If

            If parEDate <> Nothing Then
                Params.Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                parEDate = StrToDate(parEDate, 31)
                cm.Parameters("@EDate").Value = parEDate
            End If

            ' Each conditional parameter is added under the same test that appended its clause, so
            ' the SQL never references a parameter that was not supplied.
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))

            If parOulYear > 0 Then Params.Add(New SqlParameter("@parOulYear", parOulYear))
            If parOulCode <> Nothing Then Params.Add(New SqlParameter("@parOulCode", parOulCode))
            If parBgtDepCode <> Nothing Then Params.Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
            If parWorkDepCode <> Nothing Then Params.Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
            Params = Nothing

        End With
        ' GetDbTable runs the command on cn, which is closed right after the rows are read.
        MyDT = GetDbTable(cm)
        CloseConn(cn)
        Return MyDT

    End Function

    ''' <summary>
    ''' Opens its own connection, which serves GetPayDetailRpt09DT and every per-row name lookup,
    ''' and closes it at the end.
    ''' </summary>
    Public Shared Function ShowRpt09(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim Conn = NewConn(Nothing, Nothing)
        Conn.Open()

        Dim dt As DataTable = GetPayDetailRpt09DT(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, parOulCode, Conn)

        Dim datatb As New DataTable
        Dim dtrow As DataRow
        datatb.Columns.Add("acmWordNum")
        datatb.Columns.Add("DataDate")
        datatb.Columns.Add("DataNo")
        datatb.Columns.Add("DataYear")
        datatb.Columns.Add("Memo")
        datatb.Columns.Add("PayName")
        datatb.Columns.Add("ContractDate")
        datatb.Columns.Add("Reason")
        datatb.Columns.Add("AccSubject")
        datatb.Columns.Add("ShouldPay")
        datatb.Columns.Add("ShouldKeep")
        datatb.Columns.Add("UnPaid")
        datatb.Columns.Add("UnKeep")
        datatb.Columns.Add("TotalPay")
        datatb.Columns.Add("TotalKeep")

        Dim Org As String = GetSysOrgName()
        Dim i As Integer
        Dim IdxNo As Integer
        ' Each source row yields one output row; account subject lookups run only for rows with
        ' AutoCnt 0, one query per lookup.
        For i = 0 To dt.Rows.Count - 1

            dtrow = datatb.NewRow
            '基本資料項目
            dtrow("DataDate") = Org & WNumToCNum(dt.Rows(i)("acmYear")) & "年度暨以前年度歲出保留申請表"
            ' Only AutoCnt 0 rows take the next running number, so numbering continues across rows
            ' and other rows show a blank index.
            If dt.Rows(i)("AutoCnt") = "0" Then
                IdxNo = IdxNo + 1
                dtrow("DataNo") = IdxNo
            Else
                dtrow("DataNo") = ""
            End If
            dtrow("DataYear") = dt.Rows(i)("acmYear")
            dtrow("acmWordNum") = dt.Rows(i)("acmWordNum") '保留字號
            dtrow("Memo") = dt.Rows(i)("acvMemo") '摘要
            dtrow("PayName") = dt.Rows(i)("acmPayName") '廠商
            ' Shows "start, line break, |, line break, end" unless both contract dates are empty;
            ' "& """ turns DBNull into an empty string.
            dtrow("ContractDate") = IIf((dt.Rows(i)("acmProdCaseSDate") & "") = "" And (dt.Rows(i)("acmProdCaseEDate") & "") = "", "", dt.Rows(i)("acmProdCaseSDate") & vbCrLf & "|" & vbCrLf & dt.Rows(i)("acmProdCaseEDate")) '契約/採購 時間
            dtrow("Reason") = dt.Rows(i)("acmReason") '事實

            If dt.Rows(i)("AutoCnt") = 0 Then

                '會計科目
                If dt.Rows(i)("acvPlanCode") & "" <> "" Then
                    ' Quotes are doubled before the plan code is inlined as a literal; every level
                    ' 3 or 4 plan whose code prefixes it is listed, in whatever order the server
                    ' returns.
                    Dim sPlanCode As String = " Select plnPlanName From codPlanCode Where codCodeVer=" & Val(dt.Rows(i)("acvOutlayYear") & "") & " And '" & Replace(dt.Rows(i)("acvPlanCode") & "", "'", "''") & "'  Like plnPlanCode + '%' " & " And (plnLevel >= 3 AND plnLevel <= 4 )  "
                    Dim dtPlanCode As DataTable = GetDbTable(sPlanCode, Nothing, Conn)
                    Dim k As Integer
                    For k = 0 To dtPlanCode.Rows.Count - 1
                        ' Names are joined with "—" only after the first one, so one match gives
                        ' no separator.
                        If dtrow("AccSubject") & "" <> "" Then dtrow("AccSubject") &= "—"
                        dtrow("AccSubject") &= dtPlanCode.Rows(k)(0)
                    Next
                End If

                If dt.Rows(i)("acvOutlayCode") & "" <> "" Then
                    Dim sOutlayCode As String = " Select oulOutlayName From codOutlayCode Where codCodeVer=" & Val(dt.Rows(i)("acvOutlayYear") & "") & " And '" & Replace(dt.Rows(i)("acvOutlayCode") & "", "'", "''") & "'  Like oulOutlayCode + '%' " & " And (oulLevel >= 1) AND (ISNULL(oulLevelEnd, oulLevel) <= 99) "
                    Dim dtOutlayCode As DataTable = GetDbTable(sOutlayCode, Nothing, Conn)
                    Dim k As Integer
                    For k = 0 To dtOutlayCode.Rows.Count - 1
                        ' The first outlay name starts a new line below the plan names; later
                        ' outlay names are joined with "—".
                        If k = 0 Then
                            dtrow("AccSubject") &= vbCrLf
                        Else
                            If dtrow("AccSubject") & "" <> "" Then dtrow("AccSubject") &= "—"
                        End If

                        dtrow("AccSubject") &= dtOutlayCode.Rows(k)(0)
                    Next
                End If

            End If

            '應付數(已核定應付數)
            dtrow("ShouldPay") = 0
            '應付數(已核定應保留數)
            dtrow("ShouldKeep") = dt.Rows(i)("暫付未轉正數")
            '未核定應付數
            dtrow("UnPaid") = 0
            '未核定應保留數
            dtrow("UnKeep") = dt.Rows(i)("簽證未報支數")
            '應付數(已核定數)
            dtrow("TotalPay") = 0
            '應保留數(含未核定)
            dtrow("TotalKeep") = Val(dtrow("ShouldKeep") & "") + Val(dtrow("UnKeep") & "")

            ' TotalKeep is ShouldKeep plus UnKeep through Val, so 1200 and 300 give 1500, and a
            ' NULL on either side counts as 0.
            datatb.Rows.Add(dtrow)

        Next

        ' An empty result still yields one row carrying only the heading, built from the requested
        ' year instead of a data row's year.
        If datatb.Rows.Count = 0 Then '若無資料 直接新增列
            dtrow = datatb.NewRow
            dtrow("DataDate") = Org & WNumToCNum(parAcmYear) & "年度暨以前年度歲出保留申請表"
            datatb.Rows.Add(dtrow)
        End If

        CloseConn(Conn)
        Return datatb
    End Function

End Class
