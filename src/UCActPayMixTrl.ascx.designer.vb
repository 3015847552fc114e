Option Strict On
Option Explicit On

Partial Public Class UCActPayMixTrl

    '''<summary>
    '''ctl_AcpPayYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpPayYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpPayNoPrv 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpPayNoPrv As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpGroupNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpGroupNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMarkUserNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpMarkUserNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trTrl 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents trTrl As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''TBAcpPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcpPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcpEtcPayWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcpEtcPayWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBacpTrlAbsenceNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBacpTrlAbsenceNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpSubMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpSubMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnTravel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnTravel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''ctl_AcmYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmNo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmNo1 As Global.System.Web.UI.WebControls.TextBox
End Class
