<%@ Page AutoEventWireup="false" CodeBehind="FrmGBA2Voucher.aspx.vb" Inherits="UI.Voucher.Web.FrmGBA2Voucher" %>
<%@ Register TagPrefix="TM" Namespace="TM.ServerControl" Assembly="UIVoucherWeb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>GBA2傳票號碼登錄</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="GBA2傳票號碼登錄" Font-Bold="true" />
        <asp:Button ID="BtnSave" runat="server" Text="儲存" />
        <div>
            報支金額合計 <asp:Label ID="LBPayTotal" runat="server" />
            轉正金額合計 <asp:Label ID="LBOffsetTotal" runat="server" />
            繳回款合計 <asp:Label ID="LBPayBackTotal" runat="server" />
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" CellPadding="3" BorderWidth="1">
            <HeaderStyle Font-Bold="true" BackColor="#DDDDDD" />
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:BoundColumn DataField="acpGroupNo" HeaderText="群組" />
                <asp:BoundColumn DataField="acpPassDate" HeaderText="核准日期" />
                <asp:BoundColumn DataField="acmWordNum" HeaderText="字號" />
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                <asp:BoundColumn DataField="WorkDepName" HeaderText="承辦單位" />
                <asp:BoundColumn DataField="acmPayName" HeaderText="受款人" />
                <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
                <asp:BoundColumn DataField="報支金額" HeaderText="報支金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="轉正金額" HeaderText="轉正金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="繳回款" HeaderText="繳回款" DataFormatString="{0:#,0}" />
                <asp:TemplateColumn HeaderText="GBA2傳票號">
                    <ItemTemplate>
                        <asp:TextBox ID="TBdgAccNo" runat="server" Text='<%# Eval("acvWExchNo") %>' ToolTip='<%# Eval("acvWExchNo") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="轉正傳票號">
                    <ItemTemplate>
                        <asp:TextBox ID="TBdgOffSetAccNo" runat="server" Text='<%# Eval("acvWExchNo1") %>' ToolTip='<%# Eval("acvWExchNo1") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="轉正製票日期/過帳日期">
                    <ItemTemplate>
                        <TM:DatePickerTextBox ID="txtacvExchMakeDate1" runat="server" Text='<%# Eval("acvWExchMakeDate1") %>' />
                        <TM:DatePickerTextBox ID="txtacvExchPassDate1" runat="server" Text='<%# Eval("acvWExchPassDate1") %>' />
                        <asp:Label ID="labacvExchMakeDate1" runat="server" Visible="false" Text='<%# Eval("acvWExchMakeDate1") %>' />
                        <asp:Label ID="labacvExchPassDate1" runat="server" Visible="false" Text='<%# Eval("acvWExchPassDate1") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn Visible="false">
                    <ItemTemplate>
                        <asp:Label ID="labacmYear" runat="server" Text='<%# Eval("acmYear") %>' />
                        <asp:Label ID="labacmNo" runat="server" Text='<%# Eval("acmNo") %>' />
                        <asp:Label ID="labacmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />
                        <asp:Label ID="labacmNo2" runat="server" Text='<%# Eval("acmNo2") %>' />
                        <asp:Label ID="labacvNo" runat="server" Text='<%# Eval("acvNo") %>' />
                        <asp:Label ID="labacvNo1" runat="server" Text='<%# Eval("acvNo1") %>' />
                        <asp:Label ID="labacvNo2" runat="server" Text='<%# Eval("acvNo2") %>' />
                        <asp:Label ID="labacpPayYear" runat="server" Text='<%# Eval("acpPayYear") %>' />
                        <asp:Label ID="labacpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' />
                        <asp:Label ID="labacvSubNo" runat="server" Text='<%# Eval("acvSubNo") %>' />
                        <asp:Label ID="labacpPayNo1" runat="server" Text='<%# Eval("acpPayNo1") %>' />
                        <asp:Label ID="labacvSubNo1" runat="server" Text='<%# Eval("acvSubNo1") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="製票日期/過帳日期">
                    <ItemTemplate>
                        <TM:DatePickerTextBox ID="txtacvExchMakeDate" runat="server" Text='<%# Eval("acvWExchMakeDate") %>' />
                        <TM:DatePickerTextBox ID="txtacvExchPassDate" runat="server" Text='<%# Eval("acvWExchPassDate") %>' />
                        <asp:Label ID="labacvExchMakeDate" runat="server" Visible="false" Text='<%# Eval("acvWExchMakeDate") %>' />
                        <asp:Label ID="labacvExchPassDate" runat="server" Visible="false" Text='<%# Eval("acvWExchPassDate") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
