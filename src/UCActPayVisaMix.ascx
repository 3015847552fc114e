<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActPayVisaMix" %>
<div id="MyshowDeductReason" runat="server">
    <asp:CheckBox ID="chkacpOption6" runat="server" Text="應扣除事由" />
    內容一<asp:TextBox ID="txtacpWho6" runat="server"></asp:TextBox>
    內容二<asp:TextBox ID="txtacpWho26" runat="server"></asp:TextBox>
    內容三<asp:TextBox ID="txtacpWho36" runat="server"></asp:TextBox>
</div>
<input type="hidden" id="savescrollpos" runat="server" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" ShowHeader="True">
    <Columns>
        <asp:TemplateColumn HeaderText="動支編號">
            <ItemTemplate>
                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "acvNo") %>'></asp:Label>
                <asp:Image ID="IMdAcvPrePayFlag" runat="server" AlternateText="預付" Width="8" Height="8" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAP8AAP///ywAAAAAAQABAAACAkQBADs=" />
                <asp:TextBox ID="TBAcPrePayFlag" runat="server" style="display:none"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算年月">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBgtYear" runat="server" Columns="3"></asp:TextBox>/<asp:TextBox ID="TBdgBgtMonth" runat="server" Columns="2"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="支出科目">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAccKindName" runat="server" Columns="10"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="經費來源">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBgtSourName" runat="server" Columns="10"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="業務費分配政策">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBgtDepName" runat="server" Columns="10"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="業務費分類">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBizName" runat="server" Columns="10"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="計畫">
            <ItemTemplate>
                <asp:TextBox ID="TBdgPlanName" runat="server" Columns="14"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="用途別科目">
            <ItemTemplate>
                <asp:TextBox ID="TBdgOulName" runat="server" Columns="14"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="檢據">
            <ItemTemplate>
                <asp:TextBox ID="TBdgInspectName" runat="server" Columns="6"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="可支付金額">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvMoney" runat="server" Columns="10"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="調整數">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAdjustMoney" runat="server" Columns="8"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="還款次別">
            <ItemTemplate>
                <asp:TextBox ID="TBdgRePayNo" runat="server" Columns="3"></asp:TextBox>
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="結案">
            <ItemTemplate>
                <asp:CheckBox ID="CBdgClose" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="拆分">
            <ItemTemplate>
                <asp:Button ID="BtnSplit" runat="server" Text="拆分" CssClass='<%# Container.ItemIndex %>' OnClick="BtnSplit_Click" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
            <HeaderTemplate>
                支付明細（項次、支出科目、經費來源、業務費分配政策、業務費分類、計畫、用途別科目、檢據、金額、說明、刪除）
                <asp:Label ID="LBPKDetailNoTitle" runat="server" Text="明細號"></asp:Label>
            </HeaderTemplate>
            <ItemTemplate>
                <asp:DataList ID="DataList1" runat="server" OnItemDataBound="DataList1_ItemDataBound" OnItemCreated="DataList1_ItemCreated">
                    <ItemTemplate>
                        <asp:Label ID="LBdlNo" runat="server" Text='<%# Container.ItemIndex + 1 %>'></asp:Label>
                        <asp:Image ID="IMdlacvExchNo" runat="server" AlternateText="沖收款" Width="8" Height="8" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAAAA/////ywAAAAAAQABAAACAkQBADs=" />
                        <asp:DropDownList ID="DDLdlAccKind" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlBgtSour" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlBgtDepName" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlBizName" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlPlanName" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlOulName" runat="server"></asp:DropDownList>
                        <asp:DropDownList ID="DDLdlInspect" runat="server"></asp:DropDownList>
                        <asp:TextBox ID="TBdlAcvMoney" runat="server" Columns="10"></asp:TextBox>
                        <asp:TextBox ID="TBdlAcvDesc" runat="server" Columns="20"></asp:TextBox>
                        <asp:CheckBox ID="CBdlDel" runat="server" Text="刪除" />
                        <asp:Label ID="LBdlPKDetailNo" runat="server"></asp:Label>
                        <asp:TextBox ID="TBdlExchNo" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlTranID" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlTranBNo" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlTranDTime" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlTranUser" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlVisaNo" runat="server" style="display:none"></asp:TextBox>
                        <asp:TextBox ID="TBdlDetailNo" runat="server" style="display:none"></asp:TextBox>
                    </ItemTemplate>
                </asp:DataList>
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
