' Builds a report page that exports Excel output of account records filtered by date range,
' department, business, plan and outlay. Page_Load reads the user's session defaults, then looks
' up the menu entry named by the MenuID query string and parses its "key=value&..." mode string
' into the page's mode, report and level fields. It stops the response if the menu entry is
' missing. On first load it fills the drop-down lists in a fixed order, because each list's query
' reads the selection of an earlier one. BtnPrint_Click validates the input, fetches the report
' table, fills in display columns using a shared connection, and sends the result to an Excel
' template.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebDateFun
Imports ExcelHelper
Imports DB.Base.BIZ.BaseBiz
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.LSBAct.DAT.ActMainDT
Imports DB.LSBAct.DAT.ActVisaDT
Imports DB.LSBAct.DAT.BaseCodeDT
Imports DB.BasicData.DAT.BasicData
Imports DB.SystemData.DAT.SysDataDT
Public Class FrmPrint02
    Inherits System.Web.UI.Page
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Set only from the menu mode string in Page_Load: strModFlag "2" widens the department and
    ''' plan lists to every department, and strRptFlag picks the Excel template number and the extra
    ''' "all" plan items.
    ''' </summary>
    Private strModFlag, strRptFlag As String
    Private intDefYear As Integer = 0
    Private intDefMonth As Integer = 0
    Private strDefDepNo As String
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo As String
    Private strDefTeamName As String
    Private BindFlag As Boolean = False
    Private strAddYear, strAddNo As String
    Private strLoginDepName As String        '登入單位名稱
    Private strLoginUserName As String       '登入使用者名稱
    Private strLoginDepNo As String        '登入單位編號
    Private strLoginUserNo As String       '登入使用者編號
    Public  strShowPath As String  
    Private strRptKind As String
    '查帳主要欄位顯示設定()
    Private tmpGroupField As String
    Private strGroupValue As String
    ''' <summary>
    ''' Public style strings; when the mode is not "2", Page_Load sets entries 0 to 5 to
    ''' "display:none" on every request.
    ''' </summary>
    Public strShowFlag(11) As String
    Private strDataLevel As String  '1.個人2.部門3.業務單位

    Private tmpOulYear, tmpOulCode, tmpPlanCode, tmpBizCode As String
    Private strMyOulName, strMyPlanName, strMyPlanName1, strMyPlanName2, strMyPlanName3, strMyBizName, strMyBgtDepName, strMyWorkDepName, strMyBgtSourceName, strMyAccKindName As String
    Private strMyYear, strMyOulCode, strMyPlanCode, strMyBizCode, strMyBgtUnitNo, strMyWorkUnitNo, strMyAccKind, strMyBgtSource, strMyOulYear, strMyTeamNo As String
    Private dblMyTotalPay, dblMyTotalKeep, dblMyTotalAll, dblMyTotalReturn As Double
    Private strPlanLevel As String
    Private strOulLevel As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    '-----頁面載入-----
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此為 Web 表單設計工具所需的呼叫。
        '請不要使用程式碼編輯器修改它。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included, so the session fields and menu flags are
    ''' refreshed before any event handler reads them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tmpBizCode As String
        Dim i As Integer

        Call CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = CInt(Session("Default_Year"))                                      '登入者預設年度
        intDefMonth = CInt(Session("Default_Month"))                                    '登入者預設月份
        strDefDepNo = CStr(Session("Default_UnitNo"))                                   '登入者預設單位
        strDefUserNo = CStr(Session("Default_UserNo"))                                  '登入者預設帳號
        strDefUserName = CStr(Session("Default_UserName"))                              '登入者預設使用者名稱
        strDefDepName = CStr(Session("Default_UnitName"))                               '登入者預設單位名稱
        strDefRankNo = CStr(Session("Default_RankNo"))
        strDefTeamNo = CStr(Session("default_TeamNo"))                         '登入者預設使用者組別
        strDefTeamName = CStr(Session("default_TeamName"))                         '登入者預設使用者組別名稱


        strLoginDepName = CStr(Session("Login_UnitName"))                               '登入者登入單位名稱
        strLoginUserName = CStr(Session("Login_UserName"))                              '登入者使用者名稱
        strLoginDepNo = CStr(Session("Login_UnitNo"))                                   '登入者登入單位
        strLoginUserNo = CStr(Session("Login_UserNo"))                                  '登入者使用者帳號

        '查詢參數設定 
        Dim MenuID As String = Request.QueryString("MenuID")
        ' Without a MenuID, or when the menu lookup returns no PK_MnuNo, the user sees a message
        ' and Response.End stops all further processing of the page.
        If Not MenuID = Nothing Then
            Dim fullMenuMode As SortedList = GetMenuModeDT(MenuID, Nothing)
            If fullMenuMode.Item("PK_MnuNo") & "" = "" Then
               Call ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' The mode string is split on "&" and each piece on "="; keys are matched
                ' case-insensitively. For example, "RptFlag=2&mod=1" gives strRptFlag "2" and
                ' strModFlag "1". Keys that are not recognised are ignored.
                Dim MenuParms As String = fullMenuMode.Item("mnuMode") & ""
                Dim MenuParm() As String = Split(MenuParms, "&")
                For i = 0 To UBound(MenuParm)
                    Dim TmpPara As String = LCase(Split(MenuParm(i), "=")(0))
                    Select Case TmpPara
                        Case LCase("FieldStr")
                            strGroupValue = Split(MenuParm(i), "=")(1) & ""
                        Case LCase("RptFlag")
                            strRptFlag = Split(MenuParm(i), "=")(1) & ""
                        Case LCase("RptKind")
                            strRptKind = Split(MenuParm(i), "=")(1) & ""
                        Case LCase("mod")
                            strModFlag = Split(MenuParm(i), "=")(1) & ""
                        Case LCase("DataLevel")
                            strDataLevel = Split(MenuParm(i), "=")(1) & ""
                    End Select
                Next
            End If
        Else
            Call ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If


        If IsPostBack = False Then
            ' Both date boxes default to the current calendar month, using the session year.
            ' Adding 1911 produces the Gregorian year that Date.DaysInMonth needs for the last
            ' day, so February gets 28 or 29 correctly.
            TBBDate.Text = WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/1")
            TBEDate.Text = WDateToCDate(intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))


            Call LoadYearData()

            ' In mode "2" every department is listed and none is preselected. In other modes the
            ' list is built from the user's default department, which is then preselected.
            If strModFlag = "2" Then
                '人員預借案件
                Call SetItems(DDLBgtDep, GetDepDT(, , , , 0, False, Nothing, Nothing), "......", , False, True)
            Else
                Call SetItems(DDLBgtDep, GetDepDT(, strDefDepNo, , , 0, False, Nothing, Nothing), "......", , False, True)
                DDLBgtDep.SelectedIndex = FindIdx(DDLBgtDep.Items, strDefDepNo)
            End If
            Call SetItems(DDLWorkDep, GetDepDT(, , , , 0, False, Nothing, Nothing), "......", , False, True)
            Call SetItems(DDLAccKind, GetAccKindDT(), "......", , False, True)
            ' tmpBizCode is never assigned here, so LoadBizData only tries to select the item
            ' "year:". This call must come after DDLBgtDep is filled because its query filters on
            ' that selection, and LoadOulData must follow LoadPlanData because it reads DDLPlan.
            Call LoadBizData(tmpBizCode)
            Call LoadPlanData()
            Call LoadOulData()
        End If

        If strModFlag <> "2" Then
            For i = 0 To 5
                strShowFlag(i) = "display:none"
            Next
        End If



        ' Values are "year:code" pairs. When both lists have a selection, the outlay's year
        ' overwrites the plan's year in tmpOulYear.
        If DDLPlan.SelectedValue <> "" Then
            tmpOulYear = DDLPlan.SelectedValue.Split(":")(0)
            tmpPlanCode = DDLPlan.SelectedValue.Split(":")(1)
        End If

        If DDLOul.SelectedValue <> "" Then
            tmpOulYear = DDLOul.SelectedValue.Split(":")(0)
            tmpOulCode = DDLOul.SelectedValue.Split(":")(1)
        End If
    End Sub

    '-----資料載入-----
    Private Sub LoadPlanData()
        ' Plans are listed as of 31 December of the session year, converted to the Gregorian
        ' calendar.
        Dim tmpDueDate As String  '到期日
        tmpDueDate = intDefYear + 1911 & "/12/31"
        Call SetItems(DDLPlan, GetDepPlanDT(, , , , tmpDueDate, 1, ":", False, 2), "......", , False, True)
    End Sub

    ''' <summary>
    ''' Splits the selected plan value into a year and a plan code to filter the outlay list.
    ''' "113:P01" gives year 113 and code P01. A value without a colon gives year 0 and keeps the
    ''' whole value as the code. No selection gives the default year and an empty code.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim tmpOulYear As Integer = 0, tmpPlanCode As String = ""
        If DDLPlan.SelectedValue <> "" Then
            Dim strPlan() As String = DDLPlan.SelectedValue.Split(":")
            If UBound(strPlan) = 1 Then
                tmpOulYear = Val(strPlan(0))
                tmpPlanCode = strPlan(1)
            Else
                tmpOulYear = 0
                tmpPlanCode = DDLPlan.SelectedValue
            End If
        Else
            tmpOulYear = intDefYear
            tmpPlanCode = ""
        End If
        Call SetItems(DDLOul, GetDepPlanOutlayDT( _
         " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, " & _
         "A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", tmpOulYear, , tmpPlanCode, , Date.Today.Date, _
         , ":", True), "......", , False, False)

        ' The item to preselect is rebuilt as "year:code". When the year is 0 the session year is
        ' used, so parOulCode "X" with default year 113 looks for "113:X".
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(tmpOulYear = 0, intDefYear & ":" & parOulCode, tmpOulYear & ":" & parOulCode))
        End If
    End Sub

    ''' <summary>
    ''' Appends plans taken from account records to DDLPlan. The first result column becomes the
    ''' item value and the second the text. Mode "2" drops the department filter; other modes filter
    ''' on the selected budget department.
    ''' </summary>
    Private Sub GetProviesPlan()
        Dim dtbPlan As DataTable
        Dim rowIdx As Integer
        Dim tmpCn As SqlClient.SqlConnection, tmpTx As SqlClient.SqlTransaction
        '資料載入
        If strModFlag = "2" Then
            Dim tmpCmd = GetLastPlanCodeSQL(Nothing, Nothing, TeamKind:=Nothing, OutlayCode:=Nothing, LevelStr:=Nothing, DateStr:=Nothing, oulYear:=Nothing, Code:=Nothing, SelectField:=Nothing, Filter:=Nothing, GetFlag:=2)
            dtbPlan = GetDbTable(tmpCmd, , tmpCn, tmpTx)
        Else
            Dim tmpCmd = GetLastPlanCodeSQL(Nothing, DDLBgtDep.SelectedValue, TeamKind:=Nothing, OutlayCode:=Nothing, LevelStr:=Nothing, DateStr:=Nothing, oulYear:=Nothing, Code:=Nothing, SelectField:=Nothing, Filter:=Nothing, GetFlag:=2)

            dtbPlan = GetDbTable(tmpCmd, , tmpCn, tmpTx)
        End If

        For rowIdx = 0 To dtbPlan.Rows.Count - 1
            Call AddItem(DDLPlan.Items, dtbPlan.Rows(rowIdx)(0), dtbPlan.Rows(rowIdx)(1))
        Next

        ' For report flags 1 and 2, the items "A" and "B" are inserted at positions 1 and 2, after
        ' the list's first item. DDLPlan must therefore already hold at least one item, or
        ' Insert(1) throws.
        If strRptFlag = "1" Or strRptFlag = "2" Then

            Dim comi2 = New ListItem()
            comi2.Value = "A"
            comi2.Text = "全部(本年度)"
            '加入全部選項
            DDLPlan.Items.Insert(1, comi2)

            Dim comi3 = New ListItem()
            comi3.Value = "B"
            comi3.Text = "全部(以前年度)"
            '加入全部選項
            DDLPlan.Items.Insert(2, comi3)

        End If
    End Sub

    ''' <summary>
    ''' Builds a SELECT over actVisa, actMain and codPlanCode. A visa matches a plan when its outlay
    ''' year is 0 or equal to the plan's version, and its plan code is empty or starts with the plan
    ''' code. Only visas whose acmYear is greater than acvOutlayYear are joined. The returned text
    ''' is run by the caller.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        Dim strCmd As String
        ' A SelectField that does not start with "," replaces the whole column list. A SelectField
        ' that starts with "," is appended after the default Code and Name columns. With the
        ' default ":" flag, Code becomes "version:plancode", for example "112:A01".
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strCmd = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                strCmd = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strCmd = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                strCmd &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strCmd &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then strCmd &= SelectField
        End If
        strCmd &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        ' Join B finds child plans of A (codes that extend A's code by at least one character).
        ' When LevelStr is given, its level test is added both to this join's ON clause and to the
        ' WHERE clause below.
        If GetFlag > 0 Then
            strCmd &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' A LevelStr that atoi turns into a nonzero number becomes ">= n". Anything else
                ' is pasted in as raw SQL after "A.plnLevel", so "IN (3,4)" gives "A.plnLevel IN
                ' (3,4)".
                If atoi(LevelStr) <> 0 Then
                    strCmd = strCmd & " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    strCmd = strCmd & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then strCmd &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        Dim strWhere As String = ""
        If JoinCodeFlag <> "" Then
            Dim tmpYear As Integer = 0
            ' When Code, or else OutlayCode, contains the join flag, oulYear is replaced by atoi
            ' of that value.
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = atoi(OutlayCode)
            End If
            If tmpYear <> 0 Then oulYear = tmpYear
        End If
        ' With no WorkYear given, the year is derived from DateStr by GetWorkCYear.
        If WorkYear = 0 Then WorkYear = GetWorkCYear(DateStr, 0)
        strWhere = " W.acmYear=" & WorkYear
        If DateStr <> Nothing Then
            Dim strBDate, strEDate As String
            ' "b,e" takes the start date from b with day 1 and the end date from e with day 31; a
            ' single value supplies both. A plan qualifies if it was created by the end date and
            ' is either not stopped or stopped after the start date.
            If DateStr.IndexOf(",") >= 0 Then
                Dim strDates() As String = DateStr.Split(","c)
                strBDate = StrToDate(strDates(0), 1)
                strEDate = StrToDate(strDates(1), 31)
            Else
                strBDate = StrToDate(DateStr, 1)
                strEDate = StrToDate(DateStr, 31)
            End If
            strWhere = strWhere & "  AND (ISNULL( A.plnCreateDate,'')<='" & strEDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strBDate & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' For a "year:code" value only the part after the flag is matched. Single quotes
                ' are doubled. Wildcards such as "%" pass through to LIKE.
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Replace(Code.Split(CChar(JoinCodeFlag))(1), "'", "''") & "' "
            Else
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Replace(Code, "'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                strWhere = strWhere & " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                strWhere = strWhere & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        ' The department is compared with the budget unit, or with the work unit when the budget
        ' unit is empty or NULL.
        If DepCode <> Nothing Then strWhere = strWhere & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & Replace(DepCode, "'", "''") & "')"
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode.Split(CChar(JoinCodeFlag))(1), "'", "''") & "')"
            Else
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode, "'", "''") & "')"
            End If
        End If
        ' Filter is appended as raw SQL with no escaping, so callers must pass ready-made
        ' conditions.
        If Filter <> Nothing Then strWhere = strWhere & " AND " & Filter
        If strWhere <> Nothing Then
            strCmd = strCmd & " WHERE (" & strWhere & ")"
        Else
            strCmd &= " WHERE 1=1 "
        End If
        ' GetFlag 2 repeats the whole condition with each " A." turned into " B.", OR-ed onto the
        ' WHERE clause, so rows can also match through a child plan. For example, " W.acmYear=113
        ' AND A.plnLevel >=2" adds " OR ( W.acmYear=113 AND B.plnLevel >=2)". GetFlag 1 instead
        ' keeps only plans with no children, or with FullNameFlag, also plans that have a parent.
        If GetFlag = 2 Then
            strCmd = strCmd & " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                strCmd &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strCmd &= " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return strCmd
    End Function

    ''' <summary>
    ''' Writes a script block into the response that opens OpenReport.aspx with parPath as _src in
    ''' the named window. parPath is inserted unescaped, and the function returns no value.
    ''' </summary>
    Public Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing) As Object
        Dim strScript As String = "<script>window.open('OpenReport.aspx?_src=" & parPath & "', '" & parFrameName & "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>"
        Response.Write(strScript)
    End Function

    ''' <summary>
    ''' Returns "OK" or the first error message found.
    ''' </summary>
    Private Function CheckAllInputData() As String
        ' When the start-date box is hidden, the start date is forced to 1 January of the end
        ' date's year, so "113/05/31" gives "113/01/01". Otherwise an end date earlier than the
        ' start date is rejected.
        If Not TBBDate.Visible Then
            TBBDate.Text = TBEDate.Text.Split("/"c)(0) & "/01/01"
        Else
            Dim dtBDate As Date = CDate(StrToDate(TBBDate.Text, 1))
            Dim dtEDate As Date = CDate(StrToDate(TBEDate.Text, 31))
            If dtEDate < dtBDate Then Return "起始日期不得大於結束日期。"
            dtBDate = Nothing
            dtEDate = Nothing
        End If
        ' Outside mode "2", the user's default department must be either the budget department or
        ' the work department. Failing that, the chosen business must be linked to that department
        ' in codCtrlDepBiz; an empty lookup result counts as not linked.
        If strModFlag <> "2" Then
            If Trim(DDLBgtDep.SelectedValue) <> Trim(strDefDepNo) AndAlso Trim(DDLWorkDep.SelectedValue) <> Trim(strDefDepNo) Then
                If DDLBiz.SelectedValue <> "" Then
                    Dim strCmd As String = " Select Distinct dpzDepCode From codCtrlDepBiz Where codCodeVer =" & Val(DDLBiz.SelectedValue.Split(":"c)(0)) & " And dpzBizCode ='" & Replace(DDLBiz.SelectedValue.Split(":"c)(1), "'", "''") & "' And dpzDepCode ='" & Replace(strDefDepNo, "'", "''") & "' "
                    Dim strRtn As String
                    strRtn = GetDbVal(strCmd)
                    If strRtn & "" = "" Then Return "因為經費單位、執行單位皆未選取，因此控帳業務別，選擇本組室的業務。"
                Else
                    Return "經費單位、執行單位、控帳業務別，其中一項必須選擇本組室。"
                End If
            End If
        End If
        Return "OK"
    End Function

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim strMsg As String = CheckAllInputData()
        Dim dtbRpt As DataTable
        Dim strOulCode, strPlanCode, strBizCode As String
        Dim intOulYear As Integer
        If strMsg <> "OK" Then
            Call ToolsFun.WebMsgFun.Show(strMsg)
        Else
            ' Each list contributes its code only when its value contains a colon after the first
            ' character. intOulYear is overwritten in turn, so the business year wins over the
            ' outlay year, which wins over the plan year.
            If DDLPlan.SelectedValue <> Nothing Then
                If DDLPlan.SelectedValue.IndexOf(":") > 0 Then
                    intOulYear = CInt(DDLPlan.SelectedValue.Split(":"c)(0))
                    strPlanCode = DDLPlan.SelectedValue.Split(":"c)(1)
                End If
            End If
            If DDLOul.SelectedValue <> Nothing Then
                If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                    intOulYear = CInt(DDLOul.SelectedValue.Split(":"c)(0))
                    strOulCode = DDLOul.SelectedValue.Split(":"c)(1)
                End If
            End If
            If DDLBiz.SelectedValue <> Nothing Then
                If DDLBiz.SelectedValue.IndexOf(":") > 0 Then
                    intOulYear = CInt(DDLBiz.SelectedValue.Split(":"c)(0))
                    strBizCode = DDLBiz.SelectedValue.Split(":"c)(1)
                End If
            End If
            dtbRpt = ReportsClass.GetReport11DT(CInt(DDLAcmYear.SelectedValue), TBBDate.Text, TBEDate.Text, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue, intOulYear, strBizCode, strPlanCode, strOulCode, DDLAccKind.SelectedValue, TBMemo.Text, Nothing, Nothing)
            Dim i As Integer
            Dim strDate As String
            Dim strDates() As String = TBBDate.Text.Split("/"c)
            ' Builds the printed period label. Val drops leading zeros from the year only, so
            ' "099/01/01" to "099/01/31" gives "中華民國99年01月01日至99年01月31日".
            strDate = "中華民國" & Val(strDates(0)) & "年" & strDates(1) & "月" & strDates(2) & "日"
            strDates = TBEDate.Text.Split("/"c)
            strDate = strDate & "至" & Val(strDates(0)) & "年" & strDates(1) & "月" & strDates(2) & "日"
            ' A single opened connection is passed to GetAllPlanName for every row. Finally closes
            ' it even when a row lookup throws, but ShowExcel still runs after the loop completes.
            Dim tmpCn As SqlConnection = NewConn(Nothing, Nothing)
            tmpCn.Open()
            Try
            dtbRpt.Columns.Add("chtDate")
            dtbRpt.Columns.Add("PlanName")
            dtbRpt.Columns.Add("OulName")
            dtbRpt.Columns.Add("BizName")
            dtbRpt.Columns.Add("BgtDepName")
            dtbRpt.Columns.Add("WorkDepName")
            dtbRpt.Columns.Add("AccKindName")
            For i = 0 To dtbRpt.Rows.Count - 1
                dtbRpt.Rows(i)("chtDate") = strDate
                ' The "_I" and "_O" columns come from the report table itself. Each gets the full
                ' plan path, a "-", then its OulName value.
                dtbRpt.Rows(i)("PlanName_I") = GetAllPlanName(dtbRpt.Rows(i)("bgtOutlayYear_I"), dtbRpt.Rows(i)("bgtPlanCode_I"), tmpCn, "-") & "-" & dtbRpt.Rows(i)("OulName_I")
                dtbRpt.Rows(i)("PlanName_O") = GetAllPlanName(dtbRpt.Rows(i)("bgtOutlayYear_O"), dtbRpt.Rows(i)("bgtPlanCode_O"), tmpCn, "-") & "-" & dtbRpt.Rows(i)("OulName_O")
                ' The filter labels are the same on every row; an empty selection is shown as
                ' "全部".
                dtbRpt.Rows(i)("PlanName") = IIf(DDLPlan.SelectedValue <> "", DDLPlan.SelectedItem.Text, "全部")
                dtbRpt.Rows(i)("OulName") = IIf(DDLOul.SelectedValue <> "", DDLOul.SelectedItem.Text, "全部")
                dtbRpt.Rows(i)("BizName") = IIf(DDLBiz.SelectedValue <> "", DDLBiz.SelectedItem.Text, "全部")
                dtbRpt.Rows(i)("BgtDepName") = IIf(DDLBgtDep.SelectedValue <> "", DDLBgtDep.SelectedItem.Text, "全部")
                dtbRpt.Rows(i)("WorkDepName") = If(DDLWorkDep.SelectedValue <> "", DDLWorkDep.SelectedItem.Text, "全部")
                dtbRpt.Rows(i)("AccKindName") = If(DDLAccKind.SelectedValue <> "", DDLAccKind.SelectedItem.Text, "全部")
            Next
            Finally
            Call CloseConn(tmpCn)
            End Try
            ' The template is chosen by report flag, padded to two digits, so strRptFlag "3"
            ' selects "Report03.xls".
            Call ShowExcelObj.ShowExcel(dtbRpt, "Report" & Format(Val(strRptFlag), "0#") & ".xls", Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Adds the session year as the only item when the list is empty; Page_Load calls this only on
    ''' first load.
    ''' </summary>
    Private Sub LoadYearData()
        If DDLAcmYear.Items.Count = 0 Then
            Dim tmpItem As New ListItem()
            tmpItem.Value = CStr(intDefYear)
            tmpItem.Text = CStr(intDefYear)
            DDLAcmYear.Items.Add(tmpItem)
        End If
    End Sub

    '-----使用者事件-----
    Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        ' Reloads the business, plan and outlay lists in dependency order so they match the new
        ' budget department. Any earlier business selection is lost, because no code is passed.
        Call LoadBizData()
        Call LoadPlanData()
        Call LoadOulData()
    End Sub

    '----- Function -----
    Private Sub LoadBizData(Optional ByVal parBizCode As String = Nothing)
        ' Item values are "version:bizcode". Preselection looks for "sessionyear:parBizCode", so a
        ' business from another version, or no code at all, is not selected.
        Call SetItems(DDLBiz, GetCtrlDepBizDT( _
         " Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", _
         intDefYear, DDLBgtDep.SelectedValue, , , , "1"), "......", , False, True)
        DDLBiz.SelectedIndex = FindIdx(DDLBiz.Items, intDefYear & ":" & parBizCode)
    End Sub

    ''' <summary>
    ''' Builds SQL that pairs every account kind with every row of the inner union (joined ON 1=1).
    ''' SubCode is "accKind:version:plan" with ".outlay" added for outlay rows. A second union adds
    ''' one row per account kind on its own.
    ''' </summary>
    Private Function GetPlanOulInLevel(ByVal parCodeVer As Integer, Optional ByVal parOulLevel As Integer = 1) As String
        Dim strCmdPlan As String
        Dim strCmd As String
        strCmd = " Select Distinct " & vbCrLf & _
         "   LTrim(A.accKind) + ':' + SubCode  AS SubCode " & vbCrLf & _
         " , codCodeVer, accKind, plnPlanCode, oulOutlayCode " & vbCrLf & _
         " , Replicate ('　', 0+IsNull(plnLevel,0) ) + IsNull(PlanName,'')  As PlanName " & vbCrLf & _
         " From    codAccKindName  A " & vbCrLf
        strCmd = strCmd & " Left Join ( " & vbCrLf & vbCrLf
        ' Outlay rows are attached only to plans with no child plan (B is NULL), limited to outlay
        ' levels up to parOulLevel. Their level is plan level plus outlay level. For example, plan
        ' level 2 with outlay level 1 gives level 3 and 2 leading full-width spaces in this inner
        ' name.
        strCmdPlan = " Select  Distinct " & vbCrLf & _
         "   LTrim(P.codCodeVer) + ':' + P.plnPlanCode + (CASE WHEN C.oulOutlayCode IS NULL THEN '' ELSE '.' + C.oulOutlayCode END) AS SubCode " & vbCrLf & _
         " , REPLICATE('　',0+(ISNULL(P.plnLevel,0)+ ISNULL(C.oulLevel, 0)  )-1)+ ISNULL(C.oulOutlayName, P.plnPlanName)  As PlanName " & vbCrLf & _
         " , P.codCodeVer, P.plnPlanCode, oulOutlayCode " & vbCrLf & _
         " , ISNULL(P.plnLevel,0)+ ISNULL(C.oulLevel, 0) As plnLevel " & vbCrLf & _
         " From codPlanCode P " & vbCrLf & _
         " LEFT OUTER JOIN codPlanCode B ON P.codCodeVer = B.codCodeVer " & _
         " AND B.plnPlanCode LIKE P.plnPlanCode + '_%' " & vbCrLf & _
         " LEFT OUTER JOIN codOutlayCode C ON B.plnPlanCode IS NULL And C.codCodeVer = P.CodCodeVer  And oulLevel <= " & parOulLevel & vbCrLf & _
         " Where P. codCodeVer= " & parCodeVer & vbCrLf
        strCmdPlan = strCmdPlan & " Union  " & vbCrLf
        strCmdPlan = strCmdPlan & " Select Distinct " & _
           "    LTrim(P.codCodeVer) + ':' + P.plnPlanCode AS SubCode " & vbCrLf & _
           " , REPLICATE('　',0+(ISNULL(P.plnLevel,0))-1)+ P.plnPlanName " & vbCrLf & _
           " , P.codCodeVer, P.plnPlanCode,  Null As oulOutlayCode " & vbCrLf & _
           " , plnLevel " & vbCrLf & _
           " From codPlanCode P  " & vbCrLf & _
           " Where P.codCodeVer = " & " " & parCodeVer & vbCrLf
        strCmd = strCmd & strCmdPlan & vbCrLf & vbCrLf
        ' The outer query adds further full-width spaces equal to the combined level, on top of
        ' the indentation the inner query already applied.
        strCmd = strCmd & "  ) DS On 1=1 " & "Union " & vbCrLf
        strCmd = strCmd & " Select Distinct " & vbCrLf & _
         "   LTrim(A .accKind)  AS SubCode " & vbCrLf & _
         " , Null As codCodeVer, accKind, Null As plnPlanCode " & vbCrLf & _
         " , Null As oulOutlayCode, accKindName As PlanName " & vbCrLf & _
         " From    codAccKindName  A " & vbCrLf
        Return strCmd
    End Function

    ''' <summary>
    ''' The output folder comes from the ReportPath app setting mapped to a server path, or defaults
    ''' to TempReport under the page folder. It is created if missing and always ends with a
    ''' backslash before it is used.
    ''' </summary>
    Private Sub showExcel(ByVal parObjDT As DataTable, ByVal parRptName As String, Optional ByVal parGroupField As String = Nothing, Optional ByVal parDownLoadFlag As Boolean = True, Optional ByVal parSortField As String = Nothing)
        Dim objExcelRpt As New ExcelRpt
        Dim rptPath As String = System.Configuration.ConfigurationSettings.AppSettings("ReportPath")
        If rptPath & "" = "" Then
            rptPath = Server.MapPath("./") & "TempReport\"
        Else
            rptPath = Server.MapPath(rptPath)
        End If
        If Not Directory.Exists(rptPath) Then Directory.CreateDirectory(rptPath)
        If Right(Trim(rptPath), 1) <> "\" Then rptPath = Trim(rptPath) & "\"


        With objExcelRpt
            ' Download mode fills the Excel template and deletes sheet 2 only when it exists.
            ' Otherwise the "Html"-prefixed template is filled, sheet 2 is deleted without
            ' checking, and the file is output as HTML.
            If parDownLoadFlag = True Then
                .OpenExcel(Server.MapPath("./") & "Templates\Excel\" & parRptName)
                .OutputFilePath = rptPath
                If parGroupField <> Nothing Then
                    .DataGroupField = parGroupField
                End If
                Call .DataTableToExcel(parObjDT, 1, parSortField)
                If .WorkSheetCount >= 2 Then
                    Call .DeleteWorkSheet(2)
                End If
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile()
            Else
                .OpenExcel(Server.MapPath("./") & "Templates\Html\Html" & parRptName)
                .OutputFilePath = rptPath
                If parGroupField <> Nothing Then
                    .DataGroupField = parGroupField
                End If
                Call .DataTableToExcel(parObjDT, 1, parSortField)
                .DeleteWorkSheet(2)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile("HTML")
            End If
        End With
        objExcelRpt = Nothing
    End Sub

    ''' <summary>
    ''' Returns the chain of names for a plan's ancestors, including the plan itself: plans in the
    ''' same version whose code is a prefix of parPlanCode, ordered by level. It returns Nothing
    ''' when no row above level 1 exists.
    ''' </summary>
    Private Function GetAllPlanName(ByVal parOulYear As Integer, ByVal parPlanCode As String, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parJoinFlag As String = "-") As String
        Dim tmpCmdStr As String
        Dim tmpDBDT As DataTable
        Dim idx As Integer
        Dim rtnStr As String
        Dim sTx As SqlTransaction = Nothing

        tmpCmdStr = " SELECT B.plnPlanCode, " & _
           "B.plnPlanName, " & _
           "B.plnLevel, " & _
           "B.plnLevelEnd " & _
           " FROM codPlanCode P " & _
           " LEFT OUTER JOIN codPlanCode B ON P.codCodeVer = B.codCodeVer " & _
           "AND P.plnPlanCode LIKE B.plnPlanCode + '%' " & _
           " WHERE  P.codCodeVer = " & parOulYear & _
           " AND P.plnPlanCode = '" & Replace(parPlanCode, "'", "''") & "' " & _
           " ORDER BY  B.plnLevel "

        tmpDBDT = GetDbTable(tmpCmdStr, , parCn, sTx)

        For idx = 0 To tmpDBDT.Rows.Count - 1
            ' Level-1 ancestors are skipped.
            If tmpDBDT.Rows(idx).Item("plnLevel") > 1 Then
                ' rtnStr starts as Nothing, which VB compares equal to "", so the first name gets
                ' no leading join flag.
                If rtnStr <> "" Then
                    rtnStr = rtnStr & parJoinFlag
                End If

                '判斷計畫是否為支出或是收入計畫
                If (Val(tmpDBDT.Rows(idx).Item("plnLevel") & "") <= 4 AndAlso 4 <= IIf(Val(tmpDBDT.Rows(idx).Item("plnLevelEnd") & "") = 0, 99, Val(tmpDBDT.Rows(idx).Item("plnLevelEnd") & ""))) OrElse _
                   (Val(tmpDBDT.Rows(idx).Item("plnLevel") & "") <= 5 AndAlso 5 <= IIf(Val(tmpDBDT.Rows(idx).Item("plnLevelEnd") & "") = 0, 99, Val(tmpDBDT.Rows(idx).Item("plnLevelEnd") & ""))) Then
                    '支出或是收入計畫，顯示計畫編號
                    rtnStr = rtnStr & Right(tmpDBDT.Rows(idx).Item("plnPlanCode") & "", 2) & " "
                End If
                rtnStr = rtnStr & tmpDBDT.Rows(idx).Item("plnPlanName") & ""
            End If
        Next
        Return rtnStr
    End Function
End Class
