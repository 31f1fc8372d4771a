<%@ Control AutoEventWireup="false" Inherits="UserControl_Menu" %>
<div class="menu">
    <asp:HyperLink ID="lnkHome" runat="server" Text="Home" /> |
    <asp:HyperLink ID="lnkReceiveFromOrder" runat="server" Text="Receive from Order" /> |
    <asp:HyperLink ID="lnkLogout" runat="server" NavigateUrl="~/logout.aspx" Text="Log out" />
</div>
