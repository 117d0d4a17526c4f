Option Strict On
Option Explicit On


Partial Public Class FrmPrint01

    '''<summary>
    '''form1 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBBDate 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents TBBDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEDate 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label2 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CBMonthly 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents CBMonthly As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Label1 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLTeamName 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLTeamName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLAcmYear 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLAcmYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtSource 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLBgtSource As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLAccKind 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtDep 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLWorkDep 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBiz 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLBiz As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBStaffName 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents TBStaffName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBShowLevel 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents CBShowLevel As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''DDLPlan 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''CBLPlanLevel 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents CBLPlanLevel As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''DDLOul 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''CBLOulLevel 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents CBLOulLevel As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''BtnPrint 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBMaxRec 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents TBMaxRec As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBDownLoad 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents CBDownLoad As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCEDate 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCBDate 控制項.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''對欄位宣告進行修改可將它移至設計工具產生的程式碼檔案中。
    '''</remarks>
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar
End Class
