Option Strict On
Option Explicit On


Partial Public Class UCActPayMix

    '''<summary>
    '''ctl_AcpPayYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpPayYear 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpPayYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpPayNoPrv 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpPayNoPrv 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpPayNoPrv As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpMoney 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpGroupNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpGroupNo 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpGroupNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpMarkDate 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpMarkUserNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpMarkUserNo 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpMarkUserNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trTrl 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 trTrl 控制項的類型。
    '''</remarks>
    Protected WithEvents trTrl As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''TBAcpPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 TBAcpPayName 控制項的類型。
    '''</remarks>
    Protected WithEvents TBAcpPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tractBuyKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 tractBuyKind 控制項的類型。
    '''</remarks>
    Protected WithEvents tractBuyKind As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ddlactBuyKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ddlactBuyKind 控制項的類型。
    '''</remarks>
    Protected WithEvents ddlactBuyKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBAcpEtcPayWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 TBAcpEtcPayWordNum 控制項的類型。
    '''</remarks>
    Protected WithEvents TBAcpEtcPayWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcpSubMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpSubMemo 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpSubMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnSubPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 BtnSubPhrase 控制項的類型。
    '''</remarks>
    Protected WithEvents BtnSubPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''ctl_AcpMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcpMemo 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcpMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 BtnPhrase 控制項的類型。
    '''</remarks>
    Protected WithEvents BtnPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''ctl_AcmYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcmYear 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcmYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcmNo 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcmNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_AcmNo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會變更 ctl_AcmNo1 控制項的類型。
    '''</remarks>
    Protected WithEvents ctl_AcmNo1 As Global.System.Web.UI.WebControls.TextBox
End Class
