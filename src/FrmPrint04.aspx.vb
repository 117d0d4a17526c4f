' Declares the server controls and per-request fields of an ASP.NET page, with no page logic of
' its own. The controls are date text boxes paired with calendar controls, drop-down lists, list
' boxes and check box lists for selections, option check boxes, a row-count text box, a print
' button, and a DataGrid plus two GridViews for tabular output. Each control field is WithEvents,
' so methods of this class can handle that control's events through Handles clauses. The plain
' fields live on the page instance, and ASP.NET creates a new instance for every request, so their
' values last only for one request.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Math

Imports System.Object

Imports ComponentArt.Web.UI
Imports ExcelHelper
Imports ToolsFun
Imports BudgetDat = DB.LSBAct.DAT
Imports BasicDat = DB.BasicData.DAT
Imports SysDat = DB.SystemData.DAT
Imports DBIntf = DB.Base.Biz

Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each control field must use the same ID as its control in the page markup, because ASP.NET
    ''' binds the control to the field by that name.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TBBDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents CBMonthly As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' An HtmlInputHidden holds a value that goes to the browser and comes back on each postback,
    ''' so it can carry state between requests that the class fields below lose.
    ''' </summary>
    Protected WithEvents TBGroupFiled As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DDLTeamName As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents LBYear As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DDLAcmYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TABLE1 As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ListBox1 As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents ListBox2 As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents DDLBgtSource As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBiz As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBStaffName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBacmWordNum As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCaseNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LBPayName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CBShowLevel As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents CBLPlanLevel As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents CBPlanKind As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents CBLOulLevel As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents CBOulKind As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBBidMoney As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBBidLeft As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBOffSetLeft As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBCloseLeft As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccNo As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBReload As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBOrderFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents TBMaxRec As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CBDownLoad As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' This DataGrid and the two GridViews below are separate grid controls, each with its own
    ''' columns and binding.
    ''' </summary>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' The calendars come from the ComponentArt library imported above, unlike the standard
    ''' WebControls used for the other inputs.
    ''' </summary>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar
    Protected WithEvents Grid As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Grid1 As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' A class-level Dim is Private, and in a list such as "Dim a, b As String" every name takes
    ''' the trailing type, so both names here are Strings.
    ''' </summary>
    Dim strModFlag, strRptFlag As String
    Dim intDefYear, intDefMonth As Integer
    Dim strDefDepNo, strDefUserNo, strDefUserName, strDefDepName, strDefRankNo As String
    Dim strDefTeamNo, strDefTeamName As String
    ''' <summary>
    ''' BindFlag starts as False on every request because the page object is rebuilt each time.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Dim strAddYear, strAddNo As String
    Dim strLoginDepName, strLoginUserName, strLoginDepNo, strLoginUserNo As String
    ''' <summary>
    ''' strShowPath is Public, unlike the Dim fields, so code outside the class, including inline
    ''' expressions in the page markup, can read it.
    ''' </summary>
    Public strShowPath As String
    Dim strRptKind As String
    Dim strMyYear, strMyOulCode, strMyPlanCode, strMyBizCode, strMyBgtUnitNo, strMyWorkUnitNo As String
    Dim strMyAccKind, strMyBgtSource As String
    Dim strMyOulYear, strMyTeamNo As String
    Dim strMyOulName, strMyPlanName, strMyPlanName1, strMyPlanName2, strMyPlanName3, strMyBizName As String
    Dim strMyBgtDepName, strMyWorkDepName As String
    Dim strMyBgtSourceName, strMyAccKindName, GroupOrder As String
    Dim strDataLevel As String
    ''' <summary>
    ''' tmpYear is set to 0 explicitly, while the other Integer fields get the default of 0 and the
    ''' String fields start as Nothing.
    ''' </summary>
    Dim tmpYear As Integer = 0
    Dim tmpOulCode, tmpPlanCode, tmpBizCode As String
    Dim tmpGroupField, strPlanLevel, strOulLevel As String
    ''' <summary>
    ''' These Double fields start at 0 for each request, so any total kept in them begins from zero
    ''' on every page load and postback.
    ''' </summary>
    Dim dblMyTotalPay, dblMyTotalKeep, dblMyTotalAll, dblMyTotalReturn As Double

    ''' <summary>
    ''' The explicit parameterless constructor does nothing beyond the implicit call to the Page
    ''' base constructor, and ASP.NET needs a parameterless constructor to create the page.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
