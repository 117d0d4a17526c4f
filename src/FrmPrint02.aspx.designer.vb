Option Strict On
Option Explicit On


Partial Public Class FrmPrint02

    '''<summary>
    '''TBBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents TBBDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLAcmYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLAcmYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLAccKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBiz 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLBiz As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''CBDownLoad 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents CBDownLoad As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改此欄位會將宣告從設計工具整份移到 codebehind 檔案中。
    '''</remarks>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox
End Class
