Namespace DB.BasicData.DAT

    ''' <summary>The session check, and the SQL of the basic code tables.</summary>
    Public Module BasicData

        ''' <summary>Sends a request without a signed-in user to the sign-in page, which brings the user back.</summary>
        Public Sub CheckSession(ByVal Page As Page, ByVal UserName As Object, ByVal Mode As Integer)
            If UserName & "" <> "" Then Return
            Page.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(Page.Request.RawUrl), True)
        End Sub

        Public Function GetBgtSourceSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal BgtSourceCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetBgtSourceSql")
        End Function

        Public Function GetAccKindSql(ByVal SelectField As String, Optional ByVal AccKind As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetAccKindSql")
        End Function

        Public Function GetDepSql(ByVal SelectField As String, Optional ByVal DepCode As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetDepSql")
        End Function

        Public Function GetBizNameSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal BizCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetBizNameSql")
        End Function

        Public Function GetOutlaySql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As String = Nothing, Optional ByVal TableName As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetOutlaySql")
        End Function

        Public Function GetPlanSql(ByVal SelectField As String, Optional ByVal CodeVer As Object = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal Level As String = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByVal p10 As Integer = 0, Optional ByVal TableName As String = Nothing) As String
            Throw New NotImplementedException("BasicData.GetPlanSql")
        End Function

    End Module

    ''' <summary>The basic code tables as DataTables for the pages' lists.</summary>
    Public Module BasicDataDT

        Public Function GetTeamDT(Optional ByVal p1 As Object = Nothing, Optional ByVal TeamNo As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetTeamDT")
        End Function

        Public Function GetDepDT(Optional ByVal SelectField As String = Nothing, Optional ByVal DepCode As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetDepDT")
        End Function

        Public Function GetAccKindDT(Optional ByVal p1 As Object = Nothing, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetAccKindDT")
        End Function

        Public Function GetBgtSourceDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Integer = 1, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetBgtSourceDT")
        End Function

        Public Function GetCtrlDepBizDT(ByVal SelectField As String, ByVal CodeVer As Integer, ByVal DepCode As String, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As String = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetCtrlDepBizDT")
        End Function

        Public Function GetPlanDT(ByVal SelectField As String, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal Level As String = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Boolean = False, Optional ByVal Filter As String = Nothing, Optional ByVal p10 As Object = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal TableName As String = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetPlanDT")
        End Function

        Public Function GetSubCatDT(ByVal CodeVer As Integer, ByVal SelectField As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal OrderBy As String = Nothing) As DataTable
            Throw New NotImplementedException("BasicDataDT.GetSubCatDT")
        End Function

    End Module

End Namespace
