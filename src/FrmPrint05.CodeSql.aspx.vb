Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports ToolsFun.StrFun
Imports ToolsFun.DateFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.GridViewFun
Imports ToolsFun.WebControlFun
Imports ToolsFun.FileFolderFun
Imports DB.LSBAct.SingleTable
Imports DB.Base
Imports DB.LSBAct.DBFace
Imports DB.LSBAct.MultiTable
Imports DB.LSBAct.BizLogic

Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds, but does not run, a SELECT that returns Code and Name pairs for the plan codes
    ''' (codPlanCode as A) that the visas of one work year point at. Visas come from actVisa joined
    ''' to actMain. Its parameter list matches GetLastOulCodeSQL, so callers can switch between plan
    ''' and outlay lookups, and the rules on Code, OutlayCode, LevelStr, DateStr and GetFlag work
    ''' the same way in both.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL( _
        Optional WorkYear As Int32 = Nothing, Optional DepCode As String = Nothing, Optional TeamKind As String = Nothing, Optional OutlayCode As String = Nothing, _
        Optional LevelStr As String = Nothing, Optional DateStr As String = Nothing, Optional oulYear As Int32 = Nothing, Optional Code As String = Nothing, _
        Optional SelectField As String = Nothing, Optional Filter As String = Nothing, Optional GetFlag As Int32 = 1, Optional FullNameFlag As Boolean = False, _
        Optional JoinCodeFlag As String = ":") As String
        ' A SelectField that does not begin with a comma replaces the whole column list, so
        ' "A.plnPlanCode" gives "SELECT A.plnPlanCode". One that begins with a comma is appended
        ' after the default Code and Name columns instead.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            GetLastPlanCodeSQL = "SELECT " + SelectField
        Else
            ' With the default ":" the Code column is the code version and the plan code joined by
            ' the flag. For example, version 112 and code 0101 give "112:0101", which is the same
            ' shape the Code and OutlayCode parameters accept back. With an empty flag, Code is
            ' the bare plan code.
            If JoinCodeFlag <> "" Then GetLastPlanCodeSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" + JoinCodeFlag + "'+" Else GetLastPlanCodeSQL = "SELECT DISTINCT "
            If FullNameFlag Then
                ' When join C finds a parent one level up, the parent's name is put in front,
                ' giving something like "0101 (112年度)Parent－Child". Without a parent, only A's own
                ' name follows the year tag.
                GetLastPlanCodeSQL = GetLastPlanCodeSQL & "A.plnPlanCode as Code," _
                    & "A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'" _
                    & "+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName " _
                    & "WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                GetLastPlanCodeSQL = GetLastPlanCodeSQL & "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+" _
                    & "Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then GetLastPlanCodeSQL = GetLastPlanCodeSQL & SelectField
        End If

        ' A visa row is kept only when its work year is later than its outlay year. A visa outlay
        ' year of 0 matches every code version, and an empty visa plan code matches every plan
        ' code. Otherwise A's code must be a prefix of the visa's plan code, so ancestors of the
        ' visa's code match as well.
        GetLastPlanCodeSQL = GetLastPlanCodeSQL _
                + " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo " _
                + "And W.acmYear>W.acvOutlayYear JOIN codPlanCode A" _
            + " ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B is any strictly longer code in the same version that starts with A's code, that
            ' is, a descendant of A. The GetFlag tests at the end depend on whether B is NULL.
            GetLastPlanCodeSQL = GetLastPlanCodeSQL & " LEFT OUTER JOIN codPlanCode B" &
                " ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' A nonzero number from atoi becomes a minimum level. When atoi gives zero, the
                ' text is placed after the column as it stands and must carry its own comparison.
                If atoi(LevelStr) Then
                    GetLastPlanCodeSQL = GetLastPlanCodeSQL & " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    GetLastPlanCodeSQL = GetLastPlanCodeSQL & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        ' C is A's direct parent: it has the same version, its code is a prefix of A's, and it
        ' sits exactly one level above.
        If FullNameFlag Then GetLastPlanCodeSQL = GetLastPlanCodeSQL & " LEFT OUTER JOIN codPlanCode C" &
        " ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        Dim FilterSQL As String = ""
        ' A Code containing the join flag, or failing that an OutlayCode containing it, carries
        ' its version in front of the flag. A nonzero number read from it overrides oulYear, so
        ' "112:0101" restricts A.codCodeVer as well as the code.
        If JoinCodeFlag <> "" Then
            Dim i As Int32 = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                i = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                i = atoi(OutlayCode)
            End If
            If i <> 0 Then oulYear = i
        End If
        ' For Int32 parameters Nothing is 0, so an omitted WorkYear is derived from DateStr
        ' through GetWorkCYear.
        If WorkYear = Nothing Then WorkYear = GetWorkCYear(DateStr, 0)
        FilterSQL = " W.acmYear=" + CStr(WorkYear)
        ' An oulYear of 0, whether omitted or not taken from a code, leaves every code version
        ' allowed.
        If oulYear <> 0 Then FilterSQL = FilterSQL & " AND A.codCodeVer=" & oulYear

        If DateStr <> Nothing Then
            Dim BgnDate, MaxDate As String
            ' A value of "a,b" takes the start from the first part and the end from the second,
            ' while a single value supplies both ends. A code is kept if it was created on or
            ' before the end and is either not stopped or stopped after the start. A NULL creation
            ' date compares as an empty string and so passes the end test.
            If DateStr.IndexOf(",") >= 0 Then
                Dim s() As String = DateStr.Split(New Char() {","c})
                BgnDate = StrToDate(s(0), 1) : MaxDate = StrToDate(s(1), 31)
            Else
                BgnDate = StrToDate(DateStr, 1) : MaxDate = StrToDate(DateStr, 31)
            End If
            FilterSQL = FilterSQL & "  AND (ISNULL( A.plnCreateDate,'')<='" + MaxDate + "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" + BgnDate + "')) "
        End If

        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' Only the part after the flag is matched, so "112:01%" matches plan codes
                ' beginning with 01 in version 112. Single quotes are doubled before the value
                ' goes into the literal.
                FilterSQL = FilterSQL & " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                FilterSQL = FilterSQL & " AND A.plnPlanCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) Then
                FilterSQL = FilterSQL & " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                FilterSQL = FilterSQL & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            ' A visa's unit is its budget unit, or its work unit when the budget unit is NULL or
            ' empty.
            FilterSQL = FilterSQL & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ' Visas with an empty outlay code pass whatever the pattern is.
                FilterSQL = FilterSQL & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                FilterSQL = FilterSQL & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        ' Filter is appended as raw SQL text and must be a complete condition on its own.
        If Filter <> Nothing Then
            FilterSQl = FilterSQl & " AND " & Filter
        End If

        If FilterSQL <> Nothing Then
            GetLastPlanCodeSQL = GetLastPlanCodeSQL & " WHERE (" & FilterSQl & ")"
        Else
            GetLastPlanCodeSQL = GetLastPlanCodeSQL & " WHERE 1=1 "
        End If
        ' GetFlag 1 keeps only leaf codes, those with no descendant B. With FullNameFlag, codes
        ' that have a parent C are kept as well. GetFlag 2 appends the same filter with " A."
        ' columns rewritten to " B.", so rows whose descendant satisfies it also qualify. GetFlag
        ' 0 adds nothing here and skips the B join entirely.
        If GetFlag = 2 Then
            GetLastPlanCodeSQL = GetLastPlanCodeSQL & " OR (" & FilterSQL.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                GetLastPlanCodeSQL = GetLastPlanCodeSQL & " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                GetLastPlanCodeSQL = GetLastPlanCodeSQL & " AND B.plnPlanCode IS NULL"
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the same query as GetLastPlanCodeSQL, but over outlay codes (codOutlayCode with oul
    ''' columns), and sorts the result by its first column.
    ''' </summary>
    Public Shared Function GetLastOulCodeSQL(
        Optional WorkYear As Int32 = Nothing, Optional DepCode As String = Nothing, Optional TeamKind As String = Nothing, Optional OutlayCode As String = Nothing,
        Optional LevelStr As String = Nothing, Optional DateStr As String = Nothing, Optional oulYear As Int32 = Nothing, Optional Code As String = Nothing,
        Optional SelectField As String = Nothing, Optional Filter As String = Nothing, Optional GetFlag As Int32 = 1, Optional FullNameFlag As Boolean = False,
        Optional JoinCodeFlag As String = ":") As String
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            GetLastOulCodeSQL = "SELECT " + SelectField
        Else
            If JoinCodeFlag <> "" Then GetLastOulCodeSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" + JoinCodeFlag + "'+" Else GetLastOulCodeSQL = "SELECT DISTINCT "
            If FullNameFlag Then
                GetLastOulCodeSQL = GetLastOulCodeSQL & "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName " &
                          "WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                GetLastOulCodeSQL = GetLastOulCodeSQL & "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then GetLastOulCodeSQL = GetLastOulCodeSQL & SelectField
        End If
        ' Here the prefix test in the join runs on the visa's outlay code. The OutlayCode
        ' parameter filters that same visa column again further down.
        GetLastOulCodeSQL = GetLastOulCodeSQL _
                + " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo " _
                + "And W.acmYear>W.acvOutlayYear JOIN codOutlayCode A" _
            + " ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"
        If GetFlag > 0 Then
            GetLastOulCodeSQL = GetLastOulCodeSQL & " LEFT OUTER JOIN codOutlayCode B" &
                " ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If atoi(LevelStr) Then
                    GetLastOulCodeSQL = GetLastOulCodeSQL & " AND A.oulLevel >=" & atoi(LevelStr) & " "
                Else
                    GetLastOulCodeSQL = GetLastOulCodeSQL & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If

        ' Without FullNameFlag, C is never joined, so the GetFlag 1 test below relies on B alone.
        If FullNameFlag Then GetLastOulCodeSQL = GetLastOulCodeSQL & " LEFT OUTER JOIN codOutlayCode C" &
          " ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"

        Dim FilterSQL As String = ""
        If JoinCodeFlag <> "" Then
            Dim i As Int32 = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                i = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                i = atoi(OutlayCode)
            End If
            If i <> 0 Then oulYear = i
        End If

        If WorkYear = Nothing Then WorkYear = GetWorkCYear(DateStr, 0)
        FilterSQL = " W.acmYear=" + CStr(WorkYear)
        If oulYear <> 0 Then FilterSQL = FilterSQL & " AND A.codCodeVer=" & oulYear

        If DateStr <> Nothing Then
            Dim BgnDate, MaxDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim s() As String = DateStr.Split(New Char() {","c})
                BgnDate = StrToDate(s(0), 1) : MaxDate = StrToDate(s(1), 31)
            Else
                BgnDate = StrToDate(DateStr, 1) : MaxDate = StrToDate(DateStr, 31)
            End If
            FilterSQL = FilterSQL & "  AND (ISNULL( A.oulCreateDate,'')<='" + MaxDate + "' AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.oulStopDate>'" + BgnDate + "')) "
        End If

        ' Uses the same split as the plan version, so "112:5%" matches outlay codes starting with
        ' 5 in version 112.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                FilterSQL = FilterSQL & " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                FilterSQL = FilterSQL & " AND A.oulOutlayCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) Then
                FilterSQL = FilterSQL & " AND A.oulLevel >=" & atoi(LevelStr) & " "
            Else
                FilterSQL = FilterSQL & " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            FilterSQL = FilterSQL & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                FilterSQL = FilterSQL & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                FilterSQL = FilterSQL & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        If Filter <> Nothing Then
            FilterSQl = FilterSQl & " AND " & Filter
        End If

        If FilterSQL <> Nothing Then
            GetLastOulCodeSQL = GetLastOulCodeSQL & " WHERE (" & FilterSQl & ")"
        Else
            GetLastOulCodeSQL = GetLastOulCodeSQL & " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            GetLastOulCodeSQL = GetLastOulCodeSQL & " OR (" & FilterSQL.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                GetLastOulCodeSQL = GetLastOulCodeSQL & " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                GetLastOulCodeSQL = GetLastOulCodeSQL & " AND B.oulOutlayCode IS NULL"
            End If
        End If

        ' Ordering is by the Code column as text. With the join flag that column begins with the
        ' version, so rows group by version first.
        GetLastOulCodeSQL = GetLastOulCodeSQL + " Order By 1 "
    End Function

    ''' <summary>
    ''' Writes a script block into the response that, when the browser runs it, points the parent
    ''' window's frame named parFrameName at OpenReport.aspx, passing parPath as the _src query
    ''' value.
    ''' </summary>
    Function OpenRptInFrame(ByVal parPath As String, ByVal parFrameName As String, ByVal parPage As System.Web.UI.Page)
        Dim Str As String = "<SCRIPT>OpenPageInFrame(); function OpenPageInFrame()" + _
                                "{parent.frames['" & parFrameName & _
                                "'].location='OpenReport.aspx?_src=" & parPath & "'; }</SCRIPT>"
        Response.Write(Str)
    End Function

    Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing)
        ' Opens OpenReport.aspx for parPath in a browser window named parFrameName. The window is
        ' resizable, with scrollbars and a menu bar, but no toolbar, status bar or location bar.
        Dim Str As String = "<script>window.open('OpenReport.aspx?_src=" & parPath & "', '" & parFrameName & _
                                "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>"
        Response.Write(Str)
    End Function

End Class
