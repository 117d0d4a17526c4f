' Declares the server controls and per-request state for a report printing page built on an
' ASP.NET Page. The WithEvents fields are the form's controls: text boxes, drop-down and list
' filters, check boxes, labels, a hidden input and audit panels. The plain fields hold defaults,
' login details, the chosen codes and names, grouping keys and running totals as strings, integers
' and doubles.
Imports System.Data.SqlClient
Imports Wage
Imports PRIVIVAN.Logic
Imports PRIVIVAN.Component
Imports ExcelHelper
Imports ReportBase.ClsFinance
Imports Microsoft.Office.Interop

Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TBBDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBEDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents CBMonthly As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' A hidden input posts its value back with the form, so this field can carry a value between
    ''' round trips without showing it.
    ''' </summary>
    Protected WithEvents TBGroupFiled As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Protected WithEvents DDLTeamName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LBYear As System.Web.UI.WebControls.Label
    Protected WithEvents DDLAcmYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TABLE1 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ListBox1 As System.Web.UI.WebControls.ListBox
    Protected WithEvents ListBox2 As System.Web.UI.WebControls.ListBox
    Protected WithEvents DDLBgtSource As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLAccKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBgtDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBiz As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBStaffName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBacmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCaseNo As System.Web.UI.WebControls.TextBox

    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBPayName As System.Web.UI.WebControls.Label
    Protected WithEvents TBPayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLVisa As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLPay As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Setting Visible on either panel shows or hides every control placed inside it.
    ''' </summary>
    Protected WithEvents panIsAuditName As System.Web.UI.WebControls.Panel
    Protected WithEvents panIsAudit As System.Web.UI.WebControls.Panel
    Protected WithEvents ddltsbIsAudit As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CBShowLevel As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Declared as a ListBox despite the drop-down style prefix, so code must use the ListBox API
    ''' here.
    ''' </summary>
    Protected WithEvents DDLPlan As System.Web.UI.WebControls.ListBox

    ''' <summary>
    ''' Fields declared with Dim at class level are Private, and ASP.NET builds a fresh page object
    ''' per request, so none of these values survive a postback unless reloaded.
    ''' </summary>
    Dim strModFlag As String
    Dim strRptFlag As String
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    ''' <summary>
    ''' Starts False on every request for the same reason.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Dim strAddYear As String
    Dim strAddNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String
    ''' <summary>
    ''' The only Public field, so it can be read from outside the class.
    ''' </summary>
    Public strShowPath As String
    Dim strRptKind As String
    Dim strMyYear As String
    Dim strMyOulCode As String
    Dim strMyPlanCode As String
    Dim strMyBizCode As String
    Dim strMyBgtUnitNo As String
    Dim strMyWorkUnitNo As String
    Dim strMyAccKind As String
    Dim strMyBgtSource As String
    Dim strMyOulYear As String
    Dim strMyTeamNo As String

    Dim strMyOulName As String
    Dim strMyPlanName As String
    Dim strMyPlanName1 As String
    Dim strMyPlanName2 As String
    Dim strMyPlanName3 As String
    Dim strMyBizName As String
    Dim strMyBgtDepName As String
    Dim strMyWorkDepName As String
    Dim strMyBgtSourceName As String
    Dim strMyAccKindName As String
    Dim GroupOrder As String
    Dim strDataLevel As String
    '合计欄位使用
    Dim tmpYear As Integer = 0
    ''' <summary>
    ''' These start as Nothing, unlike tmpYear, which is explicitly set to zero.
    ''' </summary>
    Dim tmpOulCode As String
    Dim tmpPlanCode As String
    Dim tmpBizCode As String
    Dim tmpGroupField As String

    Dim strPlanLevel As String
    Dim strOulLevel As String

    Dim dblMyTotalPay As Double 'AS 計畫已執行數
    Dim dblMyTotalKeep As Double 'AS 計畫保留數
    ''' <summary>
    ''' These two totals have no explicit initializer, so as Double fields they start at 0.
    ''' </summary>
    Dim dblMyTotalAll As Double
    Dim dblMyTotalReturn As Double
    Dim strrptName As String

#End Region

    ''' <summary>
    ''' The empty constructor adds no work; the base Page constructor still runs implicitly.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
