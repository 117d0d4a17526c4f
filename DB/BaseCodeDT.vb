Namespace DB.LSBAct.DAT

    ''' <summary>The plans and outlays of the budget units: a unit's plans are those it has budget for (bgtBudget).</summary>
    Public Module BaseCodeDT

        ''' <summary>
        ''' The plans of a code year (of every year for 0) in force on DateStr, as "year:code" and
        ''' name; with DepCode only those the unit has budget for.
        ''' </summary>
        Public Function GetDepPlanDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal DateStr As Object = Nothing, Optional ByVal p6 As Integer = 1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal p8 As Boolean = False, Optional ByVal GetFlag As Integer = 2, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Boolean = False, Optional ByVal p13 As Boolean = False) As DataTable
            Dim Cmd As New SqlCommand(" Select " & IIf(SelectField = "", " LTRIM(STR(A.codCodeVer)) + @Join + A.plnPlanCode As Code, A.plnPlanName As Name ", SelectField) &
                " From codPlanCode A Where (@CodeVer = 0 Or A.codCodeVer = @CodeVer) " & InForce("pln") &
                " And (@DepCode = '' Or Exists (Select * From bgtBudget B Where B.bgtOutlayYear = A.codCodeVer And B.bgtPlanCode Like A.plnPlanCode + '%' And B.bgtDepCode = @DepCode)) " &
                " Order By 1 ")
            Cmd.Parameters.AddWithValue("@Join", JoinCodeFlag)
            Return Run(Cmd, CodeVer, DepCode, DateStr)
        End Function

        ''' <summary>
        ''' The outlays of a code year (of every year for 0) in force on DateStr; with PlanCode (a
        ''' code or a LIKE pattern) only those budgeted under the plan.
        ''' </summary>
        Public Function GetDepPlanOutlayDT(ByVal SelectField As String, Optional ByVal CodeVer As Integer = 0, Optional ByVal p3 As Object = Nothing, Optional ByVal PlanCode As String = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal DateStr As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal p9 As Boolean = False, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Boolean = False) As DataTable
            Dim Cmd As New SqlCommand(" Select " & SelectField & " From codOutlayCode A Where (@CodeVer = 0 Or A.codCodeVer = @CodeVer) " & InForce("oul") &
                " And (@PlanCode = '' Or Exists (Select * From bgtBudget B Where B.bgtOutlayYear = A.codCodeVer And B.bgtPlanCode Like @PlanCode + '%' And B.bgtOutlayCode Like A.oulOutlayCode + '%')) " &
                " Order By 1 ")
            Cmd.Parameters.AddWithValue("@PlanCode", PlanCode & "")
            Return Run(Cmd, CodeVer, "", DateStr)
        End Function

        ''' <summary>Created by @Date and not stopped then; every code without a date.</summary>
        Private Function InForce(ByVal Prefix As String) As String
            Return " And (@Date Is Null Or (IsNull(A." & Prefix & "CreateDate, '') <= @Date And (IsNull(A." & Prefix & "StopFlag, '') <> 'Y' Or A." & Prefix & "StopDate > @Date))) "
        End Function

        Private Function Run(ByVal Cmd As SqlCommand, ByVal CodeVer As Integer, ByVal DepCode As String, ByVal DateStr As Object) As DataTable
            Cmd.Parameters.AddWithValue("@CodeVer", CodeVer)
            Cmd.Parameters.AddWithValue("@DepCode", DepCode & "")
            Cmd.Parameters.Add("@Date", SqlDbType.DateTime).Value = IIf(DateStr & "" = "", DBNull.Value, DateStr)
            Return ToolsFun.MsDbFun.GetDbTable(Cmd)
        End Function

    End Module

End Namespace
