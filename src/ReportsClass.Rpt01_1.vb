' Adds to the partial ReportsClass a private function, ShowRpt01_1, whose signature accepts many
' optional date, code, text, flag and level arguments and is declared to return a DataTable.
Imports System.Data
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class ReportsClass

   ''' <summary>
   ''' Integer parameters defaulted to Nothing, such as acmYear, acvOutlayYear and OtherFieldKind,
   ''' arrive as 0 when omitted. By contrast, parEMonth, parSMonth and parBgtKind default to -1,
   ''' ShowLevelFlag to 1, SubPlanLevel to 3 and TopCnt to 0. The Chk flags default to False, while
   ''' UserRes1Flag and the four Kind flags default to True. SQL and Params are ByRef, so a caller's
   ''' variables passed there can be reassigned by the function.
   ''' </summary>
   Private Function ShowRpt01_1(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = Nothing, Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing, Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False, Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, Optional ByVal plnLevel As String = Nothing, Optional ByVal oulLevel As String = Nothing, Optional ByVal OtherFieldKind As Integer = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal parEMonth As Integer = -1, Optional ByVal parSMonth As Integer = -1, Optional ByVal Filter As String = Nothing, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, Optional ByVal ShowLevelFlag As Integer = 1, Optional ByVal GroupFilter As String = Nothing, Optional ByVal SubPlanLevel As Integer = 3, Optional ByVal TopCnt As Integer = 0, Optional ByVal SDateChkMarkFlag As Boolean = False, Optional ByVal parMonthFlag As Boolean = False, Optional ByVal parBgtKind As Integer = -1) As DataTable

   End Function

End Class
