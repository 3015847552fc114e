Option Strict On
Option Explicit On


Partial Public Class UCActWordNum

    '''<summary>
    '''ctl_AcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將宣告從設計工具檔案移到 Code-Behind 檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將宣告從設計工具檔案移到 Code-Behind 檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將宣告從設計工具檔案移到 Code-Behind 檔案。
    '''</remarks>
    Protected WithEvents ctl_AcmMoney As Global.System.Web.UI.WebControls.TextBox
End Class
