<%@ Page AutoEventWireup="false" Inherits="DefaultPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Inventory</title></head>
<body>
    <uc:Menu ID="menu" runat="server" />
</body>
</html>
