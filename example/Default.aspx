<%@ Page Language="C#" AutoEventWireup="false" Inherits="Example.DefaultPage" %>
<%@ Register TagPrefix="uc" TagName="AcpPayNoPrv" Src="~/UCAcpPayNoPrv.ascx" %>
<%@ Register TagPrefix="uc" TagName="ActPayVisaMix" Src="~/UCActPayVisaMix.ascx" %>
<%@ Register TagPrefix="uc" TagName="ActWordNum" Src="~/UCActWordNum.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>傳票併付</title>
    <script type="text/javascript">
        function fnCallPhraseDialog(id) {
            var text = prompt('片語', '');
            if (text != null) document.getElementById(id).value = text;
        }
        function fnCallTravelDialog(menuId) {
            var no = prompt('出差單號 (' + menuId + ')', '');
            if (no != null) document.querySelector('[name$=TBacpTrlAbsenceNo]').value = no;
        }
        function GetAutoAdjMoney(box, row) {
            var tr = box.closest('tr');
            var adjust = tr.querySelector('[name$=TBdgAdjustMoney]');
            var left = Number(tr.querySelector('[name$=TBdgAcvMoney]').value.replace(/,/g, ''));
            document.querySelectorAll('[name$=TBdlAcvMoney][MyParentIndex="' + row + '"]').forEach(function (line) {
                left -= Number(line.value.replace(/,/g, ''));
            });
            adjust.value = box.checked ? left : 0;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <uc:AcpPayNoPrv ID="UCAcpPayNoPrv1" runat="server" />
        <asp:PlaceHolder ID="PHHeader" runat="server" />
        <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="72菸酒 旅費" />
        <asp:CheckBox ID="CBEPayment" runat="server" Text="其他代支" />
        <asp:CheckBox ID="CBAutoTempPay" runat="server" Text="轉自動暫付" />
        <uc:ActPayVisaMix ID="UCActPayVisaMix1" runat="server" />
        <div>合計：<asp:Label ID="LBTotalAcvMoney" runat="server" />　預算單位：<asp:Label ID="LBBgtDep" runat="server" /></div>
        <uc:ActWordNum ID="UCActWordNum1" runat="server" />
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
    </form>
</body>
</html>
