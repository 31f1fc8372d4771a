<%@ Page AutoEventWireup="false" Inherits="Inventory_SearchList" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Search</title></head>
<body>
    <asp:Literal ID="list" runat="server" />
</body>
</html>
