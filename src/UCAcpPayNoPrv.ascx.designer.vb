Option Strict On
Option Explicit On


Partial Public Class UCAcpPayNoPrv

    '''<summary>
    '''ctl_AcpPayNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具 (Designer) 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_AcpPayNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DDLAcpPayNoPrv 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具 (Designer) 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLAcpPayNoPrv As Global.System.Web.UI.WebControls.DropDownList
End Class
