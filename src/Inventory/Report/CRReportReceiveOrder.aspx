<%@ Page AutoEventWireup="false" Inherits="Inventory_Report_CRReportReceiveOrder" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Receive from Order</title></head>
<body>
    <!-- Stand-in for the Crystal Reports report of the document, which can't run here: a plain printable page -->
    <asp:Literal ID="report" runat="server" />
</body>
</html>
