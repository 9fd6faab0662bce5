<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.ObbeNor.Web.FrmDailyFee" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>日支費</title></head>
<body>
    <form id="form1" runat="server">
        職級：<asp:DropDownList ID="DDLRankLevel" runat="server" AutoPostBack="True" />
        <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="ctl_Select" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="職級代碼" HeaderText="職級代碼" />
                <asp:BoundField DataField="職級名稱" HeaderText="職級名稱" />
                <asp:TemplateField HeaderText="住宿費"><ItemTemplate><asp:Label ID="LBStay" runat="server" Text='<%# Eval("住宿費", "{0:N0}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="膳雜費"><ItemTemplate><asp:Label ID="LBMisce" runat="server" Text='<%# Eval("膳雜費", "{0:N0}") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Button ID="BtnOK" runat="server" Text="確定" />
    </form>
</body>
</html>
