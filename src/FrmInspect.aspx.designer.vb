Option Strict On
Option Explicit On


Partial Public Class FrmInspect

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBBDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLStatus 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents DDLStatus As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnListData 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents BtnListData As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''UCBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''As 修改為變數宣告為控制項的類型。
    '''</remarks>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar
End Class
