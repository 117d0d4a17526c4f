#Region " 命名空间引用 "

Imports ComponentArt.Web.UI
Imports ToolsFun

#End Region

Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds, without running it, a SELECT of plan codes from codPlanCode that visas (actVisa
    ''' joined to actMain) of one work year point at; the caller executes it, for example through
    ''' GetDbTable. Each non-empty filter argument adds one condition. GetFlag 0 adds no child join,
    ''' 1 keeps only codes without a deeper code, 2 also accepts a code when one of its children
    ''' meets the filters.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL( _
     Optional ByVal WorkYear As Integer = 0, _
     Optional ByVal DepCode As String = Nothing, _
     Optional ByVal TeamKind As String = Nothing, _
     Optional ByVal OutlayCode As String = Nothing, _
     Optional ByVal LevelStr As String = Nothing, _
     Optional ByVal DateStr As String = Nothing, _
     Optional ByVal oulYear As Integer = 0, _
     Optional ByVal Code As String = Nothing, _
     Optional ByVal SelectField As String = Nothing, _
     Optional ByVal Filter As String = Nothing, _
     Optional ByVal GetFlag As Integer = 1, _
     Optional ByVal FullNameFlag As Boolean = False, _
      Optional ByVal JoinCodeFlag As String = ":" _
     ) As String

        Dim strSQL As String
        ' A SelectField not starting with "," replaces the whole select list; one starting with
        ' "," is appended after the Code and Name columns.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' With the default ":" the Code column carries its version: version 113 and code
                ' "A01" give "113:A01"; LTRIM strips the padding that STR adds.
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If

            If FullNameFlag Then
                ' The name runs code, version in parentheses, then the direct parent's name and
                ' "－" before the code's own name when the C join finds a parent.
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName " & _
                    "WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If

            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If

        ' Visas whose acmYear is not above acvOutlayYear are dropped. An outlay year 0 matches
        ' every version and an empty acvPlanCode every code; otherwise the visa's code must start
        ' with A's code, so a visa on "A0102" reaches both "A01" and "A0102".
        strSQL &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear " & _
            "JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"

        If GetFlag > 0 Then
            ' B is any longer code in the same version under A, since '_%' needs at least one more
            ' character; it is joined only to test whether A has children.
            strSQL &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"

            ' The level test also goes into B's ON clause, where an A row that fails it gets no B
            ' match at all.
            If LevelStr <> Nothing Then
                ' atoi reads a leading number: "3" gives "A.plnLevel >=3", while text such as "IN
                ' (2,3)" reads as 0 and is appended as it stands, giving "A.plnLevel IN (2,3)".
                If atoi(LevelStr) <> 0 Then
                    strSQL &= " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL &= " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If


        If FullNameFlag Then
            ' C is the direct parent: a shorter code that A starts with, one level up.
            strSQL &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        Dim strCommSQL As String = ""
        ' A code written with the version prefix, such as "113:A01", sets the version through atoi
        ' (113) and overrides oulYear; Code is checked before OutlayCode.
        If JoinCodeFlag <> "" Then
            Dim intCodeVer As Integer = 0
            If Code <> Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then
                intCodeVer = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then
                intCodeVer = atoi(OutlayCode)
            End If

            If intCodeVer <> 0 Then
                oulYear = intCodeVer
            End If
        End If

        ' Without WorkYear, the Minguo year of DateStr, or of today, is compared with W.acmYear.
        If WorkYear = 0 Then WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)

        strCommSQL = " W.acmYear=" & WorkYear
        If oulYear <> 0 Then strCommSQL &= " AND A.codCodeVer=" & oulYear

        ' DateStr is one period or "start,end". "113/05" gives StartDate "2024/05/01" and EndDate
        ' "2024/05/31"; a code is kept when it was created by the end and is either not stopped or
        ' stopped after the start.
        If DateStr <> Nothing Then
            Dim StartDate As String
            Dim EndDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim ArrDate As String() = DateStr.Split(New Char() {","c})
                StartDate = WebDateFun.StrToDate(ArrDate(0), 1)
                EndDate = WebDateFun.StrToDate(ArrDate(1), 31)
            Else
                StartDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            strCommSQL &= "  AND (ISNULL( A.plnCreateDate,'')<='" & EndDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & StartDate & "')) "
        End If
        If Code <> Nothing Then



            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then

                ' Only the part after the separator is matched, so "113:A0%" compares codes LIKE
                ' 'A0%'; single quotes are doubled.
                strCommSQL &= " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                strCommSQL &= " AND A.plnPlanCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then

            If atoi(LevelStr) <> 0 Then
                strCommSQL &= " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                strCommSQL &= " AND A.plnLevel " & LevelStr & " "
            End If

        End If
        If DepCode <> Nothing Then

            ' The department is the budget unit, or the work unit when the budget unit is NULL or
            ' empty.
            strCommSQL &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"

        End If
        If OutlayCode <> Nothing Then

            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then
                ' Visas with no outlay code pass along with those whose code matches.
                strCommSQL &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else

                strCommSQL &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If


        End If


        If Filter <> Nothing Then

            strCommSQL &= " AND " & Filter
        End If

        ' strCommSQL always holds at least the year test here, so the conditions always end up
        ' wrapped in WHERE (...).
        If strCommSQL <> Nothing Then
            strSQL &= " WHERE (" & strCommSQL & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If

        ' The OR repeats every condition with " A." switched to " B.", so a code also passes when
        ' one of its children meets them; an alias not preceded by a space, such as "(A." in
        ' Filter, stays on A.
        If GetFlag = 2 Then
            strSQL &= " OR (" & strCommSQL.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' A code passes when it has no child or, with full names, when it has a parent.
                strSQL &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL &= " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return strSQL
    End Function
    ''' <summary>
    ''' Builds the same query over outlay codes in codOutlayCode with the oul columns, in the same
    ''' steps as GetLastPlanCodeSQL, and ends it with an ORDER BY.
    ''' </summary>
    Public Shared Function GetLastOulCodeSQL( _
           Optional ByVal WorkYear As Integer = 0, _
           Optional ByVal DepCode As String = Nothing, _
           Optional ByVal TeamKind As String = Nothing, _
           Optional ByVal OutlayCode As String = Nothing, _
           Optional ByVal LevelStr As String = Nothing, _
           Optional ByVal DateStr As String = Nothing, _
           Optional ByVal oulYear As Integer = 0, _
           Optional ByVal Code As String = Nothing, _
           Optional ByVal SelectField As String = Nothing, _
           Optional ByVal Filter As String = Nothing, _
           Optional ByVal GetFlag As Integer = 1, _
           Optional ByVal FullNameFlag As Boolean = False, _
            Optional ByVal JoinCodeFlag As String = ":" _
           ) As String
        Dim strSQL As String
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                strSQL &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName " & _
                    "WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                strSQL &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If

            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If

        ' Here the visa is matched to A through acvOutlayCode: an empty one matches every code,
        ' otherwise the visa's code must start with A's.
        strSQL &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear " & _
            "JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"

        If GetFlag > 0 Then
            strSQL &= " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"

            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    strSQL &= " AND A.oulLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL &= " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If


        If FullNameFlag Then
            strSQL &= " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If

        Dim strCommSQL As String = ""
        If JoinCodeFlag <> "" Then
            Dim intCodeVer As Integer = 0
            If Code <> Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then
                intCodeVer = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then
                intCodeVer = atoi(OutlayCode)
            End If

            If intCodeVer <> 0 Then
                oulYear = intCodeVer
            End If
        End If
        If WorkYear = 0 Then WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)
        strCommSQL = " W.acmYear=" & WorkYear
        If oulYear <> 0 Then strCommSQL &= " AND A.codCodeVer=" & oulYear

        If DateStr <> Nothing Then
            Dim StartDate As String
            Dim EndDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim ArrDate As String() = DateStr.Split(New Char() {","c})
                StartDate = WebDateFun.StrToDate(ArrDate(0), 1)
                EndDate = WebDateFun.StrToDate(ArrDate(1), 31)
            Else
                StartDate = WebDateFun.StrToDate(DateStr, 1)
                EndDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            strCommSQL &= "  AND (ISNULL( A.oulCreateDate,'')<='" & EndDate & "' AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.oulStopDate>'" & StartDate & "')) "
        End If
        If Code <> Nothing Then


            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Not Code.IndexOf(JoinCodeFlag) < 0 Then
                strCommSQL &= " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                strCommSQL &= " AND A.oulOutlayCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then

            If atoi(LevelStr) <> 0 Then
                strCommSQL &= " AND A.oulLevel >=" & atoi(LevelStr) & " "
            Else
                strCommSQL &= " AND A.oulLevel " & LevelStr & " "
            End If

        End If
        If DepCode <> Nothing Then

            strCommSQL &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"

        End If
        If OutlayCode <> Nothing Then

            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso Not OutlayCode.IndexOf(JoinCodeFlag) < 0 Then
                ' OutlayCode tests the visa's own outlay code, while Code tests A's code.
                strCommSQL &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                strCommSQL &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If


        End If
        If Filter <> Nothing Then

            strCommSQL &= " AND " & Filter
        End If

        If strCommSQL <> Nothing Then
            strSQL &= " WHERE (" & strCommSQL & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If

        If GetFlag = 2 Then
            strSQL &= " OR (" & strCommSQL.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                strSQL &= " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                strSQL &= " AND B.oulOutlayCode IS NULL"
            End If
        End If
        ' ORDER BY 1 sorts on the first column as text, so with the version prefix "113:A01" comes
        ' before "99:A01".
        strSQL &= " Order By 1 "
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes a script into the response at once that points the frame named parFrameName in the
    ''' parent window to OpenReport.aspx, with parPath as _src; having no return type, it gives
    ''' Nothing.
    ''' </summary>
    Public Function OpenRptInFrame(ByVal parPath As String, ByVal parFrameName As String, ByVal parPage As Web.UI.Page)

        Dim sScript As String = "<SCRIPT>OpenPageInFrame(); function OpenPageInFrame(){" & _
            "parent.frames['" & parFrameName & "'].location='OpenReport.aspx?_src=" & parPath & "'; }</SCRIPT>"

        Response.Write(sScript)
    End Function

    Public Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing)

        ' A parFrameName of Nothing joins as "", and window.open with an empty name opens a new
        ' window on each call, while a given name reuses the window of that name.
        Dim sScript As String = "<script>window.open(" & _
             "'OpenReport.aspx?_src=" & parPath & "'," & _
             " '" & parFrameName & "','" & _
             "resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no" & _
             "');</script>"
        Response.Write(sScript)

    End Function

End Class
