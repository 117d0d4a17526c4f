' Lets the user tick which payment-detail rows carry an inspect flag, kept as rows in RptDtl08.
' Page_Load copies session values into the page fields on every request, and on the first request
' it fills the outlay dropdown and then binds the grid. GetPayDetailDT lists payment details for
' the session year up to the last day of the session month, narrowed to the outlay version and
' code picked in DDLOul. It joins RptDtl08 so that each row shows its stored flag, or 0 when there
' is no row. BtnSave_Click compares each row's checkbox with that bound flag, inserts or deletes
' the RptDtl08 row identified by the twelve key values held in grid cells 2 and 10–21, and then
' rebinds the grid.
Imports DB.Base.BIZ.BaseBiz
Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT.BasicData
Imports ToolsFun
Imports ToolsFun.WebDateFun

Partial Public Class Tab_08_S
    Inherits System.Web.UI.Page

    Dim strModFlag As String
    Dim strRptFlag As String

    ''' <summary>
    ''' Working year and month, reloaded from session on every request. LoadDataSet builds the end
    ''' date from both, and LoadOulData uses the year in its preselection key.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer

    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String

    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

#Region " Web Form 設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 下列預留位置宣告是 Web Form 設計工具需要的項目。
    '請勿刪除或移動它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: Web Form 設計工具會使用這個呼叫，
        '請勿使用程式碼編輯器進行修改。
        '
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        CheckSession(Me, Session("Default_UserName"), 1)
        ' Session values come back as Object and are converted implicitly, so a missing key gives
        ' 0 here. Page_Load runs before any postback event handler, so the handlers below always
        ' see these fields filled.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")

        '取得登入者機關代號與使用者代號
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")   '取得登入者機關代號
        strLoginUserNo = Session("Login_UserNo")  '取得登入者使用者代號

        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        ' The dropdown must be filled before LoadDataSet, because LoadDataSet reads
        ' DDLOul.SelectedValue. On postbacks both controls keep their items from view state, and
        ' BtnSave_Click depends on that to read the bound cell texts.
        If Not IsPostBack Then 'Do these if not a page form PostBack 
            LoadOulData()
            Call LoadDataSet()
        End If
    End Sub

    Private Sub LoadDataSet(Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing)
        '以keyValues載入DG資料集


        If DDLOul.SelectedValue <> "" Then
            ' Expects the "version:code" value built by LoadOulData. Index 0 becomes the outlay
            ' year filter and index 1 the outlay code filter.
            Dim aryTmp() As String = DDLOul.SelectedValue.Split(CChar(":"))
            '抓此月份最後一日
            Dim strEDate As String = intDefYear & "/" & intDefMonth _
                                   & "/" & System.DateTime.DaysInMonth(intDefYear + 1911, intDefMonth)
            ' Only the accounting year, end date, outlay year and outlay code are passed. The
            ' start date and both department filters stay Nothing. Because aryTmp(1) has no colon,
            ' GetPayDetailDT does not split it again.
            Dim MyDT As DataTable = GetPayDetailDT(intDefYear, , , strEDate, , CInt(aryTmp(0)), CStr(aryTmp(1)))

            DataGrid1.DataSource = MyDT
            DataGrid1.DataBind()
        Else
            ' An empty string enumerates no items, so binding it leaves the grid with no data rows
            ' when nothing is selected.
            DataGrid1.DataSource = ""
            DataGrid1.DataBind()
        End If

    End Sub


    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        Dim intCodeVer As Integer = 0

        ' Each item's value is LTRIM(STR(version)) + ':' + code; STR right-pads the number to a
        ' fixed width and LTRIM strips the leading blanks, so version 113 and code 5A give
        ' "113:5A". DISTINCT keeps a repeated version/code pair from appearing twice.
        WebDDListFun.SetItems(Me.DDLOul, _
                             BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Date.Today.Date, Nothing, ":", True, Nothing, Nothing, Nothing, True), _
                             "......", Nothing, False, False)

        ' Comparing a String with Nothing in VB treats Nothing as "", so an empty code also skips
        ' preselection. Page_Load passes no code, so only callers that supply one get an item
        ' preselected. Since intCodeVer stays 0, the key searched is intDefYear & ":" &
        ' parOulCode.
        If parOulCode <> Nothing Then
            '1. 利用函數取得預設索引 
            DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, _
                                                          IIf(intCodeVer = 0, intDefYear & ":" & parOulCode, intCodeVer & ":" & parOulCode), False)
        End If

    End Sub

    Private Function GetPayDetailDT(Optional ByVal parAcmYear As Integer = 0, _
                             Optional ByVal parBgtDepCode As String = Nothing, _
                             Optional ByVal parBDate As String = Nothing, _
                             Optional ByVal parEDate As String = Nothing, _
                             Optional ByVal parWorkDepCode As String = Nothing, _
                             Optional ByVal parOulYear As Integer = 0, _
                             Optional ByVal parOulCode As String = Nothing) As DataTable

        If parOulCode <> Nothing Then
            ' Only a colon after the first character triggers the split. "113:5A" becomes year 113
            ' and code "5A" and overrides any parOulYear passed in, while ":5A" is left unchanged.
            ' Anything after a second colon is dropped.
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(CChar(":"))(0))
                parOulCode = parOulCode.Split(CChar(":"))(1)
            End If
        End If

        If parAcmYear <= 0 Then  '若未傳入會計年度
            ' A year of 0 or less is replaced by GetWorkCYear(Nothing, 0), so the query below
            ' always filters on a positive or computed year.
            parAcmYear = GetWorkCYear(Nothing, 0)
        End If

        Dim MyCn As New SqlClient.SqlConnection
        Dim MyCm As SqlClient.SqlCommand

        ' The connection is opened here and reaches the database only through MyCm, which
        ' MsDbFun.GetDbTable executes at the end.
        MyCn = MsDbFun.NewConn(Nothing, Nothing)
        MyCn.Open()

        '建立Command物件 
        MyCm = New SqlClient.SqlCommand()

        With MyCm
            .CommandType = CommandType.Text

            .Connection = MyCn
            ' A new SqlCommand's CommandText starts as an empty string, so these appends build the
            ' statement from the beginning.
            .CommandText &= " Select "
            .CommandText &= " M.acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
            ' Each of these three values prefers actMain1 over actMain whenever the actMain1 row
            ' exists and the column is not null.
            .CommandText &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
            .CommandText &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
            .CommandText &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
            ' A row with no matching RptDtl08 entry, or one that stores NULL, reports inspect 0.
            ' ItemDataBound and BtnSave_Click read this value from grid cell 16.
            .CommandText &= " , IsNull(RP.inspect,0) as inspect   "
            .CommandText &= " , MyDS.*  "

            .CommandText &= " From ( "

            ' The generated report subquery becomes MyDS, and every join, filter and the sort
            ' below refers to it. Note that the end date is passed before the start date.
            .CommandText &= ReportFun.GetPayDetailSQL(parEDate, parBDate, 3, 0, True, True, True, True, True, Nothing, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            .CommandText &= " ) MyDS "

            ' Left joins keep every MyDS row even when no actMain or actMain1 row matches. The
            ' unmatched columns then come back null and fall through the IsNull choices above.
            .CommandText &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "

            .CommandText &= " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "

            ' Each part of the key missing in MyDS is compared as 0. This matches what the save
            ' path stores, because Val turns a blank grid cell (including "&nbsp;") into 0.
            .CommandText &= " Left Join RptDtl08 RP On RP.acmYear       = MyDS.acmYear  " & _
                            "And RP.acmNo      = IsNull(MyDS.acmNo, 0)  " & _
                            "And RP.acmNo1     = IsNull(MyDS.acmNo1, 0)  " & _
                            "And RP.acmNo2     = IsNull(MyDS.acmNo2, 0)  " & _
                            "And RP.acvNo      = IsNull(MyDS.acvNo, 0)  " & _
                            "And RP.acvNo1     = IsNull(MyDS.acvNo1, 0)  " & _
                            "And RP.acvNo2     = IsNull(MyDS.acvNo2, 0)  " & _
                            "And RP.acpPayYear = IsNull(MyDS.acpPayYear, 0)  " & _
                            "And RP.acpPayNo   = IsNull(MyDS.acpPayNo, 0)  " & _
                            "And RP.acvSubNo   = IsNull(MyDS.acvSubNo, 0)  " & _
                            "And RP.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0)  " & _
                            "And RP.acvSubNo1  = IsNull(MyDS.acvSubNo1, 0) "

            .CommandText &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "

            .CommandText &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "

            ' Department names are looked up by the same work unit chosen above. When both sources
            ' are null, only a department row whose code is '' can match.
            .CommandText &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "

            ' The accounting-year condition is always present, so @parAcmYear is always added
            ' below.
            .CommandText &= " Where MyDS.acmYear=@parAcmYear "

            If parBgtDepCode <> Nothing Then
                .CommandText &= " And IsNull(IsNull(M2.acmBgtUnitNo, M2.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, acmWorkUnitNo))=@parBgtDepCode "
            End If

            If parWorkDepCode <> Nothing Then
                .CommandText &= " And IsNull(M2.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            End If

            If parOulCode <> Nothing Then  '增加指定預算科目篩選
                ' This is a prefix match: code "51" also returns rows with codes such as "511" or
                ' "5102".
                .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            End If

            If parOulYear > 0 Then  '增加指定預算科目年度 篩選
                .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "
            End If

            '為考慮ADO.NET那頭會發生同名參數傳遞問題,因此在此才開始建立參數
            With .Parameters
                ' @SDate and @EDate are supplied only when the matching date string is not empty.
                ' Any reference to them therefore has to come from the generated subquery text.
                If parBDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@SDate", parBDate))     '開始日期參數
                End If

                If parEDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@EDate", parEDate))     '結束日期參數
                End If

                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))

                If parOulYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parOulYear", CInt(parOulYear)))
                End If

                If parOulCode <> Nothing Then   '增加指定預算科目參數
                    .Add(New SqlClient.SqlParameter("@parOulCode", CStr(parOulCode)))
                End If

                If parBgtDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtDepCode", parBgtDepCode))
                End If

                If parWorkDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkDepCode", parWorkDepCode))
                End If
            End With

            ' ORDER BY has to be the last clause, so it is appended after every conditional WHERE
            ' term. Appending it after the parameters is harmless because the text is only read
            ' when the command executes.
            .CommandText &= " Order By M.acmWordNum Desc "

        End With

        '執行命令,取回DataTable
        GetPayDetailDT = MsDbFun.GetDbTable(MyCm)

    End Function

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        '資料列繫結
        If (e.Item.ItemType = ListItemType.Item) Or _
           (e.Item.ItemType = ListItemType.SelectedItem) Or _
           (e.Item.ItemType = ListItemType.AlternatingItem) Or _
           (e.Item.ItemType = ListItemType.EditItem) Then

            ' Cell 1 holds a date, which is reformatted with WDateToCDate on every bind, including
            ' the rebind after a save.
            e.Item.Cells(1).Text = WDateToCDate(e.Item.Cells(1).Text)

            If CType(e.Item.FindControl("CBdgSelect"), CheckBox) IsNot Nothing Then
                ' The box is ticked only when cell 16 parses to exactly 1. Val turns blank or
                ' "&nbsp;" into 0, and a value such as 2 leaves it unticked.
                CType(e.Item.FindControl("CBdgSelect"), CheckBox).Checked = IIf(Val(e.Item.Cells(16).Text) = 1, True, False)
            End If

        End If
    End Sub


    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        '格線焦點改變
    End Sub

    Private Sub DDLOul_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLOul.SelectedIndexChanged
        ' Rebinding from the database replaces every checkbox with its stored state, so ticks that
        ' were not saved are lost when the outlay changes.
        LoadDataSet()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        '儲存DG內容
        Dim intRow As Integer

        ' One open connection serves every insert and delete in the loop and is closed in Finally.
        Dim MyCn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        MyCn.Open()

        Try

            With DataGrid1

                '處理DataGrid每一Row
                For intRow = 0 To .Items.Count - 1

                    ' The checkbox holds the state the user wants, and cell 16 still holds the
                    ' flag as it was at the last bind. A write happens only when the two differ.
                    If CType(.Items(intRow).FindControl("CBdgSelect"), CheckBox).Checked Then
                        ' Only a row that is stored as "0" gets an insert, so saving a box that is
                        ' already ticked and stored as 1 inserts nothing.
                        If .Items(intRow).Cells(16).Text = "0" Then   '表示已驗收,始得
                            ' Argument order follows AddData's signature: cell 2 is the year and
                            ' cells 10–15 are acmNo, acmNo1, acmNo2, acvNo, acvNo1 and acvNo2.
                            ' Cells 17–21 are acpPayYear, acpPayNo, acvSubNo, acpPayNo1 and
                            ' acvSubNo1, and cell 16 is skipped because it is the flag. Cell 2
                            ' uses CInt without Val, so it must hold a number.
                            AddData( _
                                    CInt(.Items(intRow).Cells(2).Text), _
                                    CInt(Val(.Items(intRow).Cells(10).Text)), _
                                    CInt(Val(.Items(intRow).Cells(11).Text)), _
                                    CInt(Val(.Items(intRow).Cells(12).Text)), _
                                    CInt(Val(.Items(intRow).Cells(13).Text)), _
                                    CInt(Val(.Items(intRow).Cells(14).Text)), _
                                    CInt(Val(.Items(intRow).Cells(15).Text)), _
                                    CInt(Val(.Items(intRow).Cells(17).Text)), _
                                    CInt(Val(.Items(intRow).Cells(18).Text)), _
                                    CInt(Val(.Items(intRow).Cells(19).Text)), _
                                    CInt(Val(.Items(intRow).Cells(20).Text)), _
                                    CInt(Val(.Items(intRow).Cells(21).Text)), _
                                    "1", _
                                    MyCn)
                        End If

                    Else

                        ' An unticked row whose stored flag text is anything other than "0" has
                        ' its RptDtl08 row deleted. For example, a stored 2 shows unticked and so
                        ' is deleted on the next save.
                        If .Items(intRow).Cells(16).Text <> "0" Then   '表示已驗收,則移除
                            If .Items(intRow).Cells(16).Text <> "0" Then   '表示已驗收,則移除
                                DeleteData( _
                                        CInt(.Items(intRow).Cells(2).Text), _
                                        CInt(Val(.Items(intRow).Cells(10).Text)), _
                                        CInt(Val(.Items(intRow).Cells(11).Text)), _
                                        CInt(Val(.Items(intRow).Cells(12).Text)), _
                                        CInt(Val(.Items(intRow).Cells(13).Text)), _
                                        CInt(Val(.Items(intRow).Cells(14).Text)), _
                                        CInt(Val(.Items(intRow).Cells(15).Text)), _
                                        CInt(Val(.Items(intRow).Cells(17).Text)), _
                                        CInt(Val(.Items(intRow).Cells(18).Text)), _
                                        CInt(Val(.Items(intRow).Cells(19).Text)), _
                                        CInt(Val(.Items(intRow).Cells(20).Text)), _
                                        CInt(Val(.Items(intRow).Cells(21).Text)), _
                                        "1", _
                                        MyCn)
                            End If
                        End If
                    End If



                Next
            End With

        Catch ex As Exception
            ' No transaction wraps the loop. Rows written before the failing row stay written, and
            ' the rows after it are not processed.
            WebMsgFun.Show(ex.Message)
        Finally
            MyCn.Close()
            MyCn.Dispose()
        End Try

        ' The rebind runs after both success and failure, so cell 16 and the checkboxes show what
        ' is now stored and the next save compares against that.
        LoadDataSet()

    End Sub

    ''' <summary>
    ''' 增加資料
    ''' </summary>
    ''' <param name="parValue">inspect內容，若要清除請傳入0</param>
    Private Sub AddData(Optional ByVal parAcmYear As Integer = 0, _
                              Optional ByVal parAcmNo As Integer = 0, _
                              Optional ByVal parAcmNo1 As Integer = 0, _
                              Optional ByVal parAcmNo2 As Integer = 0, _
                              Optional ByVal parAcvNo As Integer = 0, _
                              Optional ByVal parAcvNo1 As Integer = 0, _
                              Optional ByVal parAcvNo2 As Integer = 0, _
                              Optional ByVal parAcpPayYear As Integer = 0, _
                              Optional ByVal parAcpPayNo As Integer = 0, _
                              Optional ByVal parAcvSubNo As Integer = 0, _
                              Optional ByVal parAcpPayNo1 As Integer = 0, _
                              Optional ByVal parAcvSubNo1 As Integer = 0, _
                              Optional ByVal parValue As String = Nothing, _
                              Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim MyCm As New SqlClient.SqlCommand

        If parCn Is Nothing Then
            parCn = MsDbFun.NewConn(Nothing, Nothing)
        End If

        With MyCm
            .Connection = parCn
            .CommandType = CommandType.Text

            .CommandText = " Insert Into RptDtl08 (acmYear, AcmNo, AcvNo, AcmNo1, acvNo1, AcmNo2, acvNo2  " & _
                           ",acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, inspect  " & _
                           ") Values (  " & _
                           "@parAcmYear, @parAcmNo, @parAcvNo, @parAcmNo1, @parAcvNo1, @parAcmNo2, @parAcvNo2 " & _
                           ", @paracpPayYear, @paracpPayNo, @parAcvSubNo, @paracpPayNo1, @parAcvSubNo1,  @parinspect " & _
                           " )"

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                ' A value of "0" is stored as NULL, which GetPayDetailDT reads back as 0 through
                ' IsNull(RP.inspect,0).
                .Add(New SqlClient.SqlParameter("@parinspect", IIf(parValue = "0", DBNull.Value, CStr(parValue))))
            End With
            ' The caller's connection is used as given, and BtnSave_Click opens it before the
            ' loop.
            .ExecuteNonQuery()
        End With

    End Sub

    ''' <summary>
    ''' Sets inspect on the RptDtl08 row whose twelve key columns all match. If no row matches,
    ''' nothing changes and no error is raised, because the affected-row count is ignored.
    ''' </summary>
    Private Sub UpdateData(Optional ByVal parAcmYear As Integer = 0, _
                           Optional ByVal parAcmNo As Integer = 0, _
                           Optional ByVal parAcmNo1 As Integer = 0, _
                           Optional ByVal parAcmNo2 As Integer = 0, _
                           Optional ByVal parAcvNo As Integer = 0, _
                           Optional ByVal parAcvNo1 As Integer = 0, _
                           Optional ByVal parAcvNo2 As Integer = 0, _
                           Optional ByVal parAcpPayYear As Integer = 0, _
                           Optional ByVal parAcpPayNo As Integer = 0, _
                           Optional ByVal parAcvSubNo As Integer = 0, _
                           Optional ByVal parAcpPayNo1 As Integer = 0, _
                           Optional ByVal parAcvSubNo1 As Integer = 0, _
                           Optional ByVal parValue As String = Nothing, _
                           Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim MyCm As New SqlClient.SqlCommand

        If parCn Is Nothing Then
            parCn = MsDbFun.NewConn(Nothing, Nothing)
        End If

        With MyCm
            .Connection = parCn
            .CommandType = CommandType.Text

            .CommandText = " Update RptDtl08 set inspect=@parinspect" & _
                           " Where acmYear =@parAcmYear And AcmNo=@parAcmNo and AcvNo =@parAcvNo  And AcmNo1=@parAcmNo1 And acvNo1=@parAcvNo1  And AcmNo2=@parAcmNo2 And acvNo2=@parAcvNo2  And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo And acvSubNo=@parAcvSubNo  And acpPayNo1=@paracpPayNo1 And acvSubNo1=@parAcvSubNo1 "
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                ' As in AddData, "0" is written as NULL so that reads show it as 0.
                .Add(New SqlClient.SqlParameter("@parinspect", IIf(parValue = "0", DBNull.Value, CStr(parValue))))
            End With
            .ExecuteNonQuery()
        End With

    End Sub

    ''' <summary>
    ''' Removes the RptDtl08 rows that match all twelve key columns. The match uses the same values
    ''' that GetPayDetailDT's join compares, with missing parts as 0. parValue takes no part in the
    ''' statement.
    ''' </summary>
    Private Sub DeleteData(Optional ByVal parAcmYear As Integer = 0, _
                           Optional ByVal parAcmNo As Integer = 0, _
                           Optional ByVal parAcmNo1 As Integer = 0, _
                           Optional ByVal parAcmNo2 As Integer = 0, _
                           Optional ByVal parAcvNo As Integer = 0, _
                           Optional ByVal parAcvNo1 As Integer = 0, _
                           Optional ByVal parAcvNo2 As Integer = 0, _
                           Optional ByVal parAcpPayYear As Integer = 0, _
                           Optional ByVal parAcpPayNo As Integer = 0, _
                           Optional ByVal parAcvSubNo As Integer = 0, _
                           Optional ByVal parAcpPayNo1 As Integer = 0, _
                           Optional ByVal parAcvSubNo1 As Integer = 0, _
                           Optional ByVal parValue As String = Nothing, _
                           Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim MyCm As New SqlClient.SqlCommand

        If parCn Is Nothing Then
            parCn = MsDbFun.NewConn(Nothing, Nothing)
        End If

        With MyCm
            .Connection = parCn
            .CommandType = CommandType.Text

            .CommandText = " Delete From RptDtl08" & _
                           " Where acmYear =@parAcmYear And AcmNo=@parAcmNo and AcvNo =@parAcvNo  And AcmNo1=@parAcmNo1 And acvNo1=@parAcvNo1  And AcmNo2=@parAcmNo2 And acvNo2=@parAcvNo2  And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo And acvSubNo=@parAcvSubNo  And acpPayNo1=@paracpPayNo1 And acvSubNo1=@parAcvSubNo1 "
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
            End With
            .ExecuteNonQuery()
        End With

    End Sub

    ''' <summary>
    ''' Sets inspect on actVisa1 rows matched by year, acmNo, acmNo1, acvNo and acvNo1. When
    ''' parAcmNo1 is not passed it defaults to -1, which is the value then compared against acmNo1.
    ''' </summary>
    Private Sub UPdateM1Data(Optional ByVal parAcmYear As Integer = 0, _
                                Optional ByVal parAcmNo As Integer = 0, _
                                Optional ByVal parAcmNo1 As Integer = -1, _
                                Optional ByVal parAcvNo As Integer = 0, _
                                Optional ByVal parAcvNo1 As Integer = 0, _
                                Optional ByVal parValue As String = Nothing, _
                                Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim MyCm As New SqlClient.SqlCommand

        If parCn Is Nothing Then
            parCn = MsDbFun.NewConn(Nothing, Nothing)
        End If

        With MyCm
            .Connection = parCn
            .CommandType = CommandType.Text

            .CommandText = " Update actVisa1 set inspect=@parinspect" & _
                           " Where acmYear =@parAcmYear And AcmNo=@parAcmNo and AcvNo =@parAcvNo And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1 "
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                ' The mapping is the same as in the RptDtl08 writers: "0" becomes NULL and any
                ' other value is stored as text.
                .Add(New SqlClient.SqlParameter("@parinspect", IIf(parValue = "0", DBNull.Value, CStr(parValue))))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
            End With
            .ExecuteNonQuery()
        End With

    End Sub

End Class
