Partial Public Class UCActPayVisaMix

    '''<summary>
    '''MyshowDeductReason 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents MyshowDeductReason As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkacpOption6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents chkacpOption6 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtacpWho6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txtacpWho6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtacpWho26 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txtacpWho26 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtacpWho36 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txtacpWho36 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''savescrollpos 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents savescrollpos As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改它可能必須移動欄位宣告范例，將它從設計師檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid
End Class
