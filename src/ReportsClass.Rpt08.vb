' Builds the data for the subsidy-plan detail report and the two-part submission report.
' GetDataSql and GetDataSqlV1 return SQL text that groups payment-detail lines per document and
' splits their amounts into paid, reserved, returned and temporarily paid columns. SaveData and
' InsertSubTotal then take such results and fill a target DataTable with detail, per-payee
' subtotal and catalog summary rows, optionally adding into the class-level grand totals.
' ShowRpt08 is separate: it queries twice through GetPayDetailRpt08DT and returns two display
' tables in a SortedList.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports DB.Base.BIZ
Imports DB.LSBAct.DAT
Imports ToolsFun

Partial Public Class ReportsClass
    '報表總計金額

#Region "補助計畫明細表" ''''''

    Public Shared Function GetDataSql(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parSDate As String = Nothing, _
       Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
       Optional ByVal parOulYear As Integer = 0, _
       Optional ByVal parCn As SqlConnection = Nothing) As String

        Dim strSQL As String
        ' ReportFun.CreatePayDetailTmpDT fills a table under the "##_TA" prefix and returns its
        ' name, which is spliced into the FROM clause below.
        Dim TmpTableName As String = ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, ToolsFun.StrFun.atoi(parAcmYear), True, True, True, True, True, "##_TA", parCn, False, Nothing)

        ' The outer query collapses the inner rows into one row per document. Text and identity
        ' columns take Max, which picks one value from the group. 實支金額 also uses Max, while the
        ' other money columns are summed across the group's lines.
        strSQL &= " Select Max(acmPayName) as acmPayName, Max(摘要) as 摘要, " & _
                         " Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode  " & vbCrLf & _
                         "   , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫, " & _
                         " Max(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額  " & vbCrLf & _
                         "   , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額, " & _
                         " Sum(繳回款) as 繳回款   " & vbCrLf & _
                         "   , Max(acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate, max(acmSubsidyCode) As acmSubsidyCode   " & vbCrLf & _
                         "   , Max(繳回日期) As 繳回日期 " & vbCrLf & _
                         " From  ( "
        ' Each detail line is classified by acvMoney_Kind. A kind of 11 or more in the payment
        ' year counts as 已撥數, and below 10 counts as 保留金額. Kind 12 carries acvAdjustMoney as 繳回款
        ' and, when that is positive, acpmarkdatep1 as 繳回日期. 實支金額 excludes prepaid lines (flag
        ' '1') and takes PV1Money for kind 12 and up, otherwise PVMoney. 工作計畫 is the level-3 plan
        ' whose code is a prefix of acvPlanCode under the same code version as the outlay year.
        ' The document number falls back from acmTopWordNum to acmSourWordNum to acmWordNum, with
        ' empty strings treated as missing.
        strSQL &= " Select  " & vbCrLf & _
                      "     IsNull(M1.acmPayName, M.acmPayName) as acmPayName  " & vbCrLf & _
                      "   , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) as acmSubsidyCode  " & vbCrLf & _
                      "   , IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode   " & vbCrLf & _
                      "   , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫  " & vbCrLf & _
                      "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND M.acmYear=acpPayYear THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbCrLf & _
                      "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND M.acmYear=acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf & _
                      "   , IsNull((CASE WHEN  acvMoney_Kind >= 11 AND M.acmYear=acpPayYear THEN acvMoney END),0)  AS 已撥數 " & vbCrLf & _
                      "   , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額  " & vbCrLf & _
                      "   , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=acpPayYear THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbCrLf & _
                      "   , M.acmMarkDate  " & vbCrLf & _
                      "   , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear  " & vbCrLf & _
                      " , ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum , EV.acmNo1 " & vbCrLf & _
                      " , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=acpPayYear and IsNull(EV.acvAdjustMoney,0) >0  THEN EV.acpmarkdatep1 ELSE  Null  END) AS 繳回日期    "
        strSQL &= " FROM   " & vbCrLf
        ' Both joins are LEFT JOINs, so a detail line with no ActMain1 row keeps the ActMain
        ' values through the IsNull fallbacks. Lines whose acmBgtKind is null count as kind '0'
        ' and are kept.
        strSQL &= vbCrLf & _
                   TmpTableName & vbCrLf & _
                   "  EV " & vbCrLf & _
                   " Left JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo  " & vbCrLf & _
                   " Left JOIN ActMain1 M1 ON M1.acmYear=EV.acmYear AND M1.acmNo=EV.acmNo and EV.acmNo1=M1.acmNo1  " & vbCrLf & _
                   " Where  1=1  And IsNull( M.acmBgtKind,'0') ='0' "
        ' In VB a Nothing string compares equal to "", so an empty code also skips this filter.
        ' The match is a prefix match, so "04" also selects "0401".
        If parOulCode <> Nothing Then
            strSQL &= " And EV.acvOutlayCode Like @parOulCode +'%'  "
        End If

        If parOulYear > 0 Then
            strSQL &= " And EV.acvOutlayYear = @parOulYear  "
        End If

        ' Grouping uses the resolved document number together with acmNo1, so sub-entries of one
        ' document stay on separate rows.
        strSQL &= " ) MyDS Group By acmWordNum, acmNo1 "
        ' Drops groups whose paid and reserved sums are both zero, such as a document that holds
        ' only temporary payments.
        strSQL &= " Having Sum(IsNull(已撥數, 0)) <> 0 Or Sum(IsNull(保留金額, 0)) <> 0"
        strSQL &= " Order by acvoutlaycode desc, acmpayname "
        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the same kind of per-document query, but inlines the detail SQL from
    ''' ReportFun.GetPayDetailSQL as a derived table instead of a temp table. It groups by document
    ''' number only, has no HAVING clause, and applies no acmBgtKind filter.
    ''' </summary>
    Public Shared Function GetDataSqlV1(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parSDate As String = Nothing, _
     Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
     Optional ByVal parOulYear As Integer = 0) As String

        Dim strSQL As String

        strSQL &= " Select Max(acmPayName) as acmPayName, Max(摘要) as 摘要, " & _
                         " Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode " & _
                         " , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫, " & _
                         " Max(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額 " & _
                         " , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額, " & _
                         " Sum(繳回款) as 繳回款 , Sum(暫付金額) as 暫付金額 " & _
                         " , Max(acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate, max(acmSubsidyCode) As acmSubsidyCode  " & _
                         " From  ( " & _
                         " Select " & _
                         " IsNull(M1.acmPayName, M.acmPayName) as acmPayName " & _
                         " , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) as acmSubsidyCode " & _
                         " , IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode  " & _
                         " , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫 " & _
                         " , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND M.acmYear=acpPayYear THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbCrLf & _
                         " , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND M.acmYear=acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf & _
                         ", IsNull((CASE WHEN  acvMoney_Kind >= 11 AND M.acmYear=acpPayYear THEN acvMoney END),0)  AS 已撥數" & vbCrLf & _
                         " , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額 " & _
                         " , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=acpPayYear THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbCrLf & _
                         " , M.acmMarkDate " & _
                         " , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear " & _
                         " , ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum " & _
                         " FROM ( " & vbCrLf

        ' The generated detail SQL sits between "FROM (" and ") EV", so it must be a complete
        ' SELECT exposing the EV columns referenced above.
        strSQL &= ReportFun.GetPayDetailSQL(parEDate, parSDate, 3, 0, True, True, True, True, True, Nothing, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        strSQL &= " ) EV " & vbCrLf & _
                  " Left JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo " & vbCrLf & _
                  " Left JOIN ActMain1 M1 ON M1.acmYear=EV.acmYear AND M1.acmNo=EV.acmNo and EV.acmNo1=M1.acmNo1  " & vbCrLf & _
                  " Where  1=1  "
        If parOulCode <> Nothing Then
            strSQL &= " And EV.acvOutlayCode Like @parOulCode +'%'  "
        End If

        If parOulYear > 0 Then
            strSQL &= " And EV.acvOutlayYear = @parOulYear  "
        End If

        strSQL &= " ) MyDS Group By acmWordNum "
        strSQL &= " Order by acvoutlaycode desc, acmpayname "
        Return strSQL

    End Function

    ' 產生資料表
    Public Shared Function SaveData(ByVal parDT As DataTable, ByVal parOulCode As String, _
                                    ByRef parAimDT As DataTable, ByVal parCatalogNo As String, _
                                    ByVal parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False) As DataTable

        Dim myNewRow As DataRow
        Dim i As Integer = 0
        Dim dblPayLittle As Double = 0
        Dim dblKeepMoneyLittle As Double = 0
        Dim dblTotalLittle As Double = 0
        Dim dblReturnLittle As Double = 0
        Dim strView As String

        ' Keeps only result rows whose acmSubsidyCode equals the catalog number, with a null code
        ' treated as an empty string. The number is pasted into the filter expression, so it must
        ' not contain a single quote.
        strView &= "  IsNull(acmSubsidyCode,'') =  '" + parCatalogNo + "'"
        ' RowFilter and Sort are set on parDT's DefaultView, so they stay on that table after
        ' return and each call replaces them.
        Dim myView As DataView = parDT.DefaultView
        myView.RowFilter = strView

        myView.Sort = "AcmPayName"
        Dim myTemp As String = ""
        Dim dblMyPay, dblMyKeep, dblMyTotal, dblMyReturn As Double
        Dim ichk As Integer
        Dim strPreSpace As String = ""
        ' The indent depends on catalog depth: a 2-character number gets none, 4 characters get
        ' two full-width spaces, and 6 characters get three plus one normal space. An odd length
        ' such as 3 gives 1.5, which matches no case, so no indent is used.
        Select Case Len(parCatalogNo) / 2
            Case 1

            Case 2
                strPreSpace = "　　"  '全型空格
            Case 3
                strPreSpace = "　　　 "  '全型空格
        End Select

        ' The view is sorted by payee, so a change of acmPayName marks the end of a payee group.
        ' The indent prefix is written back into parDT's row before the comparison, so myTemp
        ' always holds indented names.
        For i = 0 To myView.Count - 1
            myView(i)("acmPayName") = strPreSpace & myView(i)("acmPayName") & ""
            '計算小計
            If myTemp <> myView(i)("acmPayName") & "" And i > 0 Then
                ' When the payee changes, the previous group's subtotal row is added and the group
                ' accumulators are cleared before the current row is counted.
                myNewRow = parAimDT.NewRow
                ichk += 1
                ' DataNo is the catalog number plus a 3-digit counter starting at 002. With
                ' catalog "01", the first row added gets "01002" and the next gets "01003".
                myNewRow("DataNo") = parCatalogNo + Format(ichk + 1, "00#")

                If myView.Count > 0 Then
                    ' The year label comes from the first view row's acmYear, converted by
                    ' BaseBiz.WNumToCNum. The Else branch cannot run inside this loop because the
                    ' view holds at least one row here.
                    myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(myView(0)("acmYear")) & "年度"
                Else
                    myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                End If
                myNewRow("OulName") = strPreSpace & "小計"
                myNewRow("Pay") = dblMyPay
                myNewRow("KeepMoney") = dblMyKeep
                myNewRow("TotalMoney") = dblMyTotal
                myNewRow("ReturnMoney") = dblMyReturn
                parAimDT.Rows.Add(myNewRow)
                dblMyPay = 0
                dblMyKeep = 0
                dblMyTotal = 0
                dblMyReturn = 0
                myTemp = myView(i)("acmPayName") & ""
            Else
                myTemp = myView(i)("acmPayName") & ""
            End If
            ' Null cells become "" through & "" and then 0 through Val, so missing amounts add
            ' nothing. Total is paid plus reserved.
            dblMyPay += Val(myView(i)("已撥數") & "")
            dblMyKeep += Val(myView(i)("保留金額") & "")
            dblMyTotal += Val(myView(i)("已撥數") & "") + Val(myView(i)("保留金額") & "")
            dblMyReturn += Val(myView(i)("繳回款") & "")

            ' These accumulators are never reset in the loop and become the catalog summary row
            ' after it.
            dblPayLittle += Val(myView(i)("已撥數") & "")
            dblKeepMoneyLittle += Val(myView(i)("保留金額") & "")
            dblTotalLittle += Val(myView(i)("已撥數") & "") + Val(myView(i)("保留金額") & "")
            dblReturnLittle += Val(myView(i)("繳回款") & "")

            ' A detail row for the current source row. Its TotalMoney is recomputed from the
            ' values just stored rather than read from the query.
            myNewRow = parAimDT.NewRow
            ichk += 1
            myNewRow("DataNo") = parCatalogNo + Format(ichk + 1, "00#")
            myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(myView(i)("acmYear")) & "年度"


            If IsDBNull(myView(i)("acmPayName")) Then
                myNewRow("OulName") = ""
            Else
                myNewRow("OulName") = myView(i)("acmPayName") & ""
            End If

            myNewRow("Memo") = myView(i)("摘要")
            myNewRow("PlanName") = myView(i)("工作計畫")
            myNewRow("Pay") = Val(myView(i)("已撥數") & "")
            myNewRow("KeepMoney") = myView(i)("保留金額")
            myNewRow("TotalMoney") = Val(myNewRow("Pay") & "") + Val(myNewRow("KeepMoney") & "")
            myNewRow("ReturnMoney") = Val(myView(i)("繳回款") & "")
            myNewRow("MarkDate") = myView(i)("acmMarkDate")
            myNewRow("ReturnDate") = myView(i)("繳回日期")

            ' Detail rows are inserted at index 0, so they end up in reverse view order ahead of
            ' existing rows. Subtotal rows are appended at the end with Rows.Add.
            parAimDT.Rows.InsertAt(myNewRow, 0)

            ' The last row has no following payee change to trigger its group's subtotal, so that
            ' subtotal is emitted here.
            If i = myView.Count - 1 Then
                myNewRow = parAimDT.NewRow
                ichk += 1
                myNewRow("DataNo") = parCatalogNo + Format(ichk + 1, "00#")

                If myView.Count > 0 Then
                    myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(myView(0)("acmYear")) & "年度"
                Else
                    myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                End If
                myNewRow("OulName") = strPreSpace & "小計"
                myNewRow("Pay") = dblMyPay
                myNewRow("KeepMoney") = dblMyKeep
                myNewRow("TotalMoney") = dblMyTotal
                myNewRow("ReturnMoney") = dblMyReturn
                parAimDT.Rows.Add(myNewRow)
                dblMyPay = 0
                dblMyKeep = 0
                dblMyTotal = 0
                dblMyReturn = 0
                myTemp = myView(i)("acmPayName") & ""
            End If
        Next

        ' The catalog summary row uses the bare catalog number as DataNo and carries the totals
        ' over every filtered row. It goes to index 0, above this call's detail rows. With no
        ' matching rows it still appears, with zero amounts and the current work year.
        myNewRow = parAimDT.NewRow
        myNewRow("DataNo") = parCatalogNo
        If myView.Count > 0 Then
            myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(myView(0)("acmYear")) & "年度"
        Else
            myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
        End If
        myNewRow("OulName") = parCatalogName
        myNewRow("Pay") = dblPayLittle
        myNewRow("KeepMoney") = dblKeepMoneyLittle
        myNewRow("TotalMoney") = dblTotalLittle
        myNewRow("ReturnMoney") = dblReturnLittle

        parAimDT.Rows.InsertAt(myNewRow, 0)
        myView = Nothing

        ' Only calls made with parTotalFlag add into the class-level totals, so a caller can build
        ' subtotals without counting them twice.
        If parTotalFlag Then
            dblMyTotalPay += dblPayLittle
            dblMyTotalKeep += dblKeepMoneyLittle
            dblMyTotalAll += dblTotalLittle
            dblMyTotalReturn += dblReturnLittle
        End If
        Return parAimDT
    End Function

    ' 建立小計欄
    Public Shared Function InsertSubTotal(ByVal parDataNo As String, _
                                    ByVal parAimDT As DataTable, ByVal parCatalogNo As String, _
                                    ByVal parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False) As DataTable

        Dim myNewRow As DataRow
        Dim i As Integer = 0
        Dim dblPayLittle As Double = 0
        Dim dblKeepMoneyLittle As Double = 0
        Dim dblTotalLittle As Double = 0
        Dim dblReturnLittle As Double = 0

        ' Selects rows whose DataNo starts with parDataNo and is exactly two characters longer,
        ' meaning the direct child catalog summaries. For "01" this matches "0101" but not "01002"
        ' or "010101".
        parAimDT.DefaultView.RowFilter = " DataNo Like '" + parDataNo + "%' And Len(DataNo)=Len('" + parDataNo + "')+2"

        Dim myView As DataView = parAimDT.DefaultView

        For i = 0 To myView.Count - 1
            dblPayLittle += Val(myView(i)("Pay") & "")
            dblKeepMoneyLittle += Val(myView(i)("KeepMoney") & "")
            dblTotalLittle += Val(myView(i)("TotalMoney") & "")
            dblReturnLittle += Val(myView(i)("ReturnMoney") & "")
        Next

        myNewRow = parAimDT.NewRow
        myNewRow("DataNo") = parCatalogNo

        ' The date label is copied from the first matched child. With no children it falls back to
        ' the current work year, and the summary row is still inserted with zero amounts.
        If parAimDT.DefaultView.Count > 0 Then
            myNewRow("DataDate") = myView(0)("DataDate")
        Else
            myNewRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
        End If
        myNewRow("OulName") = parCatalogName
        myNewRow("Pay") = dblPayLittle
        myNewRow("KeepMoney") = dblKeepMoneyLittle
        myNewRow("TotalMoney") = dblTotalLittle
        myNewRow("ReturnMoney") = dblReturnLittle

        ' The new summary row goes to the top of parAimDT. Its DataNo is parCatalogNo, which may
        ' differ from the parDataNo used to select the children.
        parAimDT.Rows.InsertAt(myNewRow, 0)
        myView = Nothing

        If parTotalFlag Then
            dblMyTotalPay += dblPayLittle
            dblMyTotalKeep += dblKeepMoneyLittle
            dblMyTotalAll += dblTotalLittle
            dblMyTotalReturn += dblReturnLittle
        End If
        Return parAimDT
    End Function
#End Region
    ''' <summary>
    ''' Returns sysOrgName from the first row returned by basBaseData. It is used as the
    ''' organization prefix in report titles.
    ''' </summary>
    Public Shared Function GetSysOrgName() As String
        Dim strSQL As String = ""
        strSQL = " SELECT  Top 1  sysOrgName From basBaseData "
        Return MsDbFun.GetDbVal(strSQL)
    End Function

    '繳交表(二)  廠商補助款
    Public Shared Function ShowRpt08(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, _
                               Optional ByVal parEDate As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, _
                               Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing) As SortedList
        ' A code of the form year:code overrides parOulYear. For example, "113:04" sets parOulYear
        ' to 113 and the code to "04". A colon at position 0 is not split.
        If Not parOulCode = Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If

        Dim strSysOrg As String = GetSysOrgName()

        '申請補助 廠商補助
        Dim dtAct As DataTable = GetPayDetailRpt08DT(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, If(parOulCode <> Nothing, parOulCode, "04"))

        ' The first table holds rows for the given outlay code, or "04" when none is given, and is
        ' filled from the dtAct query just run. Columns are added untyped, so every cell is stored
        ' as a string. The result rows must expose acmYear, 工作計畫, 實支金額, 保留金額, 摘要 and 廠商.
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("DataTitle")
        dt.Columns.Add("PlanName")
        dt.Columns.Add("Budget")
        dt.Columns.Add("HelpMoney")
        dt.Columns.Add("HelpPlan")
        dt.Columns.Add("HelpName")
        dt.Columns.Add("Memo")
        Dim dr As DataRow
        Dim i As Integer
        If dtAct.Rows.Count > 0 Then
            For i = 0 To dtAct.Rows.Count - 1
                dr = dt.NewRow
                dr("DataTitle") = strSysOrg & "申請" & BaseBiz.WNumToCNum(dtAct.Rows(i)("acmYear")) & "年度就地審計之補助計畫"
                dr("PlanName") = dtAct.Rows(i)("工作計畫")
                ' For this table the budget is actual payment plus reserved amount. A null amount
                ' counts as 0, and the subsidy amount repeats the budget.
                dr("Budget") = Val(dtAct.Rows(i)("實支金額") & "") + Val(dtAct.Rows(i)("保留金額") & "")
                dr("HelpMoney") = dr("Budget")
                dr("HelpPlan") = dtAct.Rows(i)("摘要")
                dr("HelpName") = dtAct.Rows(i)("廠商")
                dr("Memo") = ""
                dt.Rows.Add(dr)
            Next
        Else
            ' With no data, a single row carrying only the title is added, and the year label
            ' comes from parAcmYear instead of row data.
            dr = dt.NewRow
            dr("DataTitle") = strSysOrg & "申請" & BaseBiz.WNumToCNum(parAcmYear) & "年度就地審計之補助計畫"
            dt.Rows.Add(dr)
        End If

        ' The second table re-queries with code "02" and the same filters. It reuses dtAct, so the
        ' first result is no longer referenced.
        dtAct = GetPayDetailRpt08DT(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, "02")   '代辦
        Dim dt1 As DataTable = New DataTable()
        dt1.Columns.Add("DataTitle")
        dt1.Columns.Add("PlanName")
        dt1.Columns.Add("Budget")
        dt1.Columns.Add("HelpMoney")
        dt1.Columns.Add("HelpPlan")
        dt1.Columns.Add("HelpName")
        dt1.Columns.Add("Memo")
        ' This table uses the same layout and title-only fallback, but its budget adds temporary
        ' payments instead of reserved amounts.
        If dtAct.Rows.Count > 0 Then
            For i = 0 To dtAct.Rows.Count - 1
                dr = dt1.NewRow
                dr("DataTitle") = strSysOrg & "申請" & BaseBiz.WNumToCNum(dtAct.Rows(i)("acmYear")) & "年度就地審計之委託或共同辦理事項                                                                                  單位:元"
                dr("PlanName") = dtAct.Rows(i)("工作計畫")
                dr("Budget") = Val(dtAct.Rows(i)("實支金額") & "") + Val(dtAct.Rows(i)("暫付金額") & "")   '實支金額+暫付金額
                dr("HelpMoney") = dr("Budget")
                dr("HelpPlan") = dtAct.Rows(i)("摘要")
                dr("HelpName") = dtAct.Rows(i)("廠商")
                dr("Memo") = ""
                dt1.Rows.Add(dr)
            Next
        Else
            dr = dt1.NewRow
            dr("DataTitle") = strSysOrg & "申請" & BaseBiz.WNumToCNum(parAcmYear) & "年度就地審計之委託或共同辦理事項                                                                                  單位:元"
            dt1.Rows.Add(dr)
        End If
        ' Callers look up the two tables by the keys "objDT" and "objDT1".
        Dim obj As New SortedList
        obj.Add("objDT", dt)
        obj.Add("objDT1", dt1)
        Return obj
    End Function
End Class
