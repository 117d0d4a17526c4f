Namespace DB.BasicData.DAT

    ''' <summary>The session check, and the SQL of the basic code tables.</summary>
    Public Module BasicData

        ''' <summary>Sends a request without a signed-in user to the sign-in page, which brings the user back.</summary>
        Public Sub CheckSession(ByVal Page As Page, ByVal UserName As Object, ByVal Mode As Integer)
            ' Concatenating with "" turns Nothing into an empty string, so a missing user name and
            ' an empty one both fall through to the redirect. Any non-empty value returns at once.
            ' Mode is not read.
            If UserName & "" <> "" Then Return
            ' RawUrl carries both the path and the query string. It is URL-encoded so that its own
            ' "?" and "&" stay inside the ReturnUrl value. The True argument ends the response, so
            ' no code after this call on the page runs.
            Page.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(Page.Request.RawUrl), True)
        End Sub

        ' The builders return a query whose select list the caller gives; the caller runs it as it is,
        ' so the values go in as quoted literals.

        Public Function GetBgtSourceSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal BgtSourceCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As String = Nothing) As String
            ' The text starts with SelectField itself, so the caller's list must begin with
            ' "Select", as GetBgtSourceDT's default " Select A.orgCode, A.orgName " does. "1=1"
            ' lets every Match begin with " And", and each Match adds nothing for an empty value.
            ' For example, CodeVer 113 and code "A1" give "... Where 1=1 And A.codCodeVer = '113'
            ' And A.orgCode = 'A1'".
            Return SelectField & " From codBgtSource A Where 1=1" & Match("A.codCodeVer", CodeVer) & Match("A.orgCode", BgtSourceCode)
        End Function

        ''' <summary>
        ''' Without AccKind only the "1=1" stays, so every account kind comes back. GetAccKindDT
        ''' uses it that way and adds its own Order By.
        ''' </summary>
        Public Function GetAccKindSql(ByVal SelectField As String, Optional ByVal AccKind As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As String = Nothing) As String
            Return SelectField & " From codAccKindName A Where 1=1" & Match("A.accKind", AccKind)
        End Function

        ''' <summary>
        ''' An empty DepCode leaves every department. The caller adds any ordering after the
        ''' returned text, as GetDepDT does with " Order By 1 ".
        ''' </summary>
        Public Function GetDepSql(ByVal SelectField As String, Optional ByVal DepCode As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing) As String
            Return SelectField & " From codDepartName A Where 1=1" & Match("A.dptCode", DepCode)
        End Function

        ''' <summary>
        ''' Both conditions are optional and independent, so a BizCode without CodeVer matches that
        ''' code in every code year.
        ''' </summary>
        Public Function GetBizNameSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal BizCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing) As String
            Return SelectField & " From codBizName A Where 1=1" & Match("A.codCodeVer", CodeVer) & Match("A.BizCode", BizCode)
        End Function

        ''' <summary>
        ''' TableName replaces only the table. The alias A and the column names codCodeVer and
        ''' oulOutlayCode stay, so any other table named here needs those columns whenever a year or
        ''' code is given.
        ''' </summary>
        Public Function GetOutlaySql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing, Optional ByVal TableName As String = Nothing) As String
            Return SelectField & " From " & IIf(TableName = "", "codOutlayCode", TableName) & " A Where 1=1" & Match("A.codCodeVer", CodeVer) & Match("A.oulOutlayCode", OutlayCode)
        End Function

        ''' <summary>
        ''' The plans of a code year; a numeric Level is the lowest level, other Level text is a
        ''' comparison such as "IN (2,3)". The plan table takes no alias unless TableName gives one,
        ''' so that the caller's Filter may name its columns bare.
        ''' </summary>
        Public Function GetPlanSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal Level As String = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByVal p10 As Integer = 0, Optional ByVal TableName As String = Nothing) As String
            ' The code-year column is left unqualified so that it resolves both against the bare
            ' table and against "codPlanCode A", which GetPlanDT passes as TableName.
            Dim Sql As String = SelectField & " From " & IIf(TableName = "", "codPlanCode", TableName) & " Where 1=1" & Match("codCodeVer", CodeVer)
            ' When atoi yields a non-zero number, the level is a lower bound: Level "3" adds " And
            ' plnLevel >= 3". Otherwise the text follows the column as it stands, so "IN (2,3)"
            ' adds " And plnLevel IN (2,3)".
            If Level <> "" Then Sql &= IIf(ToolsFun.StrFun.atoi(Level) <> 0, " And plnLevel >= " & ToolsFun.StrFun.atoi(Level), " And plnLevel " & Level)
            ' Filter is appended after one space, so it must bring its own leading "And". Nothing
            ' adds only the space.
            Return Sql & " " & Filter
        End Function

        ''' <summary>" And Column = 'Value'", or nothing for an empty value.</summary>
        Private Function Match(ByVal Column As String, ByVal Value As Object) As String
            ' The concatenation makes Nothing empty, so a missing value adds no condition. A
            ' number 0 is not empty and becomes "= '0'". That is why GetBgtSourceDT turns CodeVer
            ' 0 into Nothing.
            If Value & "" = "" Then Return ""
            ' Single quotes in the value are doubled so that it stays one string literal: a'b
            ' becomes 'a''b'.
            Return " And " & Column & " = '" & Replace(Value & "", "'", "''") & "'"
        End Function

    End Module

    ''' <summary>The basic code tables as DataTables for the pages' lists.</summary>
    Public Module BasicDataDT

        Public Function GetTeamDT(Optional ByVal p1 As Object = Nothing, Optional ByVal TeamNo As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing) As DataTable
            Dim Cmd As New SqlCommand(" Select teaCode, teaName From codTeam Where (@TeamNo = '' Or teaCode = @TeamNo) Order By teaCode ")
            Cmd.Parameters.AddWithValue("@TeamNo", TeamNo & "")
            Return ToolsFun.MsDbFun.GetDbTable(Cmd)
        End Function

        ''' <summary>
        ''' With no SelectField the department code and name are listed. "Order By 1" sorts on
        ''' whichever column the select list puts first.
        ''' </summary>
        Public Function GetDepDT(Optional ByVal SelectField As String = Nothing, Optional ByVal DepCode As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As DataTable
            Return ToolsFun.MsDbFun.GetDbTable(BasicData.GetDepSql(IIf(SelectField = "", " Select A.dptCode, A.dptName ", SelectField), DepCode) & " Order By 1 ")
        End Function

        Public Function GetAccKindDT(Optional ByVal p1 As Object = Nothing, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing) As DataTable
            ' No account kind is passed to GetAccKindSql, so every kind comes back, sorted by the
            ' kind code.
            Return ToolsFun.MsDbFun.GetDbTable(BasicData.GetAccKindSql(" Select A.accKind, A.accKindName ") & " Order By 1 ")
        End Function

        ''' <summary>The budget sources of the code year CodeVer.</summary>
        Public Function GetBgtSourceDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing) As DataTable
            ' CodeVer 0 becomes Nothing so that Match leaves the year out and every year's sources
            ' come back. A plain 0 would filter on code year '0'.
            Return ToolsFun.MsDbFun.GetDbTable(BasicData.GetBgtSourceSql(IIf(SelectField = "", " Select A.orgCode, A.orgName ", SelectField), IIf(CodeVer = 0, Nothing, CodeVer)) & " Order By 1 ")
        End Function

        ''' <summary>The businesses that a unit controls in a code year (every unit's for an empty DepCode).</summary>
        Public Function GetCtrlDepBizDT(ByVal SelectField As String, ByVal CodeVer As Integer, ByVal DepCode As String, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As String = Nothing) As DataTable
            ' The inner join to codBizName keeps only the controlled businesses that have a name
            ' row in the same code year. SelectField must start with "Select" and may name both A
            ' and W.
            Dim Cmd As New SqlCommand(SelectField & " From codCtrlDepBiz A Join codBizName W On W.codCodeVer = A.codCodeVer And W.BizCode = A.dpzBizCode " &
                                      " Where A.codCodeVer = @CodeVer And (@DepCode = '' Or A.dpzDepCode = @DepCode) ")
            Cmd.Parameters.AddWithValue("@CodeVer", CodeVer)
            ' An empty DepCode makes "@DepCode = ''" true, so every unit's businesses of the year
            ' come back. CodeVer has no such all-years case here: 0 matches only rows of code year
            ' 0.
            Cmd.Parameters.AddWithValue("@DepCode", DepCode & "")
            Return ToolsFun.MsDbFun.GetDbTable(Cmd)
        End Function

        ''' <summary>The plans of a code year at and below Level, from the top down; Filter names the plan table A.</summary>
        Public Function GetPlanDT(ByVal SelectField As String, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal Level As String = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByVal p10 As Object = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal TableName As String = Nothing) As DataTable
            ' The alias A is passed inside TableName, so the default "A.*", the caller's Filter
            ' and the Order By can all use it. CodeVer reaches Match as a number, so every call, 0
            ' included, filters on that code year.
            Dim Sql As String = BasicData.GetPlanSql(IIf(SelectField = "", " Select A.* ", SelectField), CodeVer, , , Level, , , , Filter, , IIf(TableName = "", "codPlanCode", TableName) & " A")
            ' Sorting by plnPlanCode puts each plan before the codes that extend it, since plan
            ' codes nest by prefix (bgtPlanCode Like plnPlanCode + '%' elsewhere). Conn is handed
            ' on unchanged.
            Return ToolsFun.MsDbFun.GetDbTable(Sql & " Order By A.plnPlanCode ", Nothing, Conn)
        End Function

        ''' <summary>The subsidy categories of a code year.</summary>
        Public Function GetSubCatDT(ByVal CodeVer As Integer, ByVal SelectField As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal OrderBy As String = Nothing) As DataTable
            ' An empty OrderBy gives no ordering clause. Any other text follows "Order By" as it
            ' stands, for example "subCode Desc".
            Dim Cmd As New SqlCommand(SelectField & " From codSubCat Where codCodeVer = @CodeVer " & IIf(OrderBy = "", "", " Order By " & OrderBy))
            Cmd.Parameters.AddWithValue("@CodeVer", CodeVer)
            Return ToolsFun.MsDbFun.GetDbTable(Cmd)
        End Function

    End Module

End Namespace
