<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCAcpPayNoPrv" %>
<span>
    支付次別：<asp:DropDownList ID="DDLAcpPayNoPrv" runat="server" AutoPostBack="true"></asp:DropDownList>
    <input type="hidden" id="ctl_AcpPayNo" runat="server" />
</span>
