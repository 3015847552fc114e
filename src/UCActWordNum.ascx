<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActWordNum" %>
<table>
    <tr>
        <td>動支字號</td>
        <td><asp:TextBox ID="ctl_AcmWordNum" runat="server"></asp:TextBox></td>
        <td>朱批日期</td>
        <td><asp:TextBox ID="ctl_AcmMarkDate" runat="server" Columns="10"></asp:TextBox></td>
        <td>動支金額</td>
        <td><asp:TextBox ID="ctl_AcmMoney" runat="server" Columns="12"></asp:TextBox></td>
    </tr>
</table>
