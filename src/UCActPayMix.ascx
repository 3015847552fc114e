<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActPayMix" %>
<table>
    <tr>
        <td>案號</td>
        <td>
            <asp:TextBox ID="ctl_AcmYear" runat="server" ReadOnly="true" Columns="4"></asp:TextBox>-<asp:TextBox ID="ctl_AcmNo" runat="server" ReadOnly="true" Columns="6"></asp:TextBox>-<asp:TextBox ID="ctl_AcmNo1" runat="server" ReadOnly="true" Columns="3"></asp:TextBox>
        </td>
        <td>支付年度</td>
        <td><asp:TextBox ID="ctl_AcpPayYear" runat="server" ReadOnly="true" Columns="4"></asp:TextBox></td>
    </tr>
    <tr>
        <td>支付次別</td>
        <td><asp:TextBox ID="ctl_AcpPayNoPrv" runat="server" ReadOnly="true" Columns="4"></asp:TextBox></td>
        <td>支付金額</td>
        <td><asp:TextBox ID="ctl_AcpMoney" runat="server" ReadOnly="true" Columns="12"></asp:TextBox></td>
    </tr>
    <tr>
        <td>群號</td>
        <td><asp:TextBox ID="ctl_AcpGroupNo" runat="server" Columns="6"></asp:TextBox></td>
        <td>朱批日期</td>
        <td><asp:TextBox ID="ctl_AcpMarkDate" runat="server" Columns="10"></asp:TextBox></td>
    </tr>
    <tr>
        <td>經辦人員</td>
        <td colspan="3"><asp:TextBox ID="ctl_AcpMarkUserNo" runat="server" Columns="10"></asp:TextBox></td>
    </tr>
    <tr id="trTrl" runat="server">
        <td>衡平分項名稱</td>
        <td><asp:TextBox ID="TBAcpPayName" runat="server" Columns="30"></asp:TextBox></td>
        <td>其他代支字號</td>
        <td><asp:TextBox ID="TBAcpEtcPayWordNum" runat="server" Columns="20"></asp:TextBox></td>
    </tr>
    <tr id="tractBuyKind" runat="server">
        <td>採購類別</td>
        <td colspan="3">
            <asp:DropDownList ID="ddlactBuyKind" runat="server">
                <asp:ListItem Value="0" Text="一般"></asp:ListItem>
                <asp:ListItem Value="1" Text="共同供應契約"></asp:ListItem>
            </asp:DropDownList>
        </td>
    </tr>
    <tr>
        <td>控帳事由</td>
        <td colspan="3">
            <asp:TextBox ID="ctl_AcpMemo" runat="server" Columns="60"></asp:TextBox>
            <input type="button" id="BtnPhrase" runat="server" value="片語" />
        </td>
    </tr>
    <tr>
        <td>報支事由</td>
        <td colspan="3">
            <asp:TextBox ID="ctl_AcpSubMemo" runat="server" Columns="60"></asp:TextBox>
            <input type="button" id="BtnSubPhrase" runat="server" value="片語" />
        </td>
    </tr>
</table>
