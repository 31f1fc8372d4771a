<%@ Page AutoEventWireup="false" Inherits="Inventory_ReceiveFromOrder" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Receive from Order</title>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <uc:Menu ID="menu" runat="server" />
        <h2><asp:Label ID="lt" runat="server" /></h2>
        <div class="toolbar">
            <button id="btnCreateDocument" runat="server" type="button"></button>
            <button id="btnCreateDocumentfromTemplate" runat="server" type="button"></button>
            <button id="btnSeachDocument" runat="server" type="button"></button>
            <button id="btnSave" runat="server" type="button"></button>
            <button id="btnTemplate" runat="server" type="button" style="display: none;"></button>
            <button id="btnAppove" runat="server" type="button"></button>
            <button id="btnCancelDocment" runat="server" type="button"></button>
            <button id="btnPreview" runat="server" type="button" style="display: none;"></button>
            <button id="btnPrint" runat="server" type="button"></button>
        </div>
        <asp:HiddenField ID="hdfDocumentID" runat="server" />
        <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
        <asp:HiddenField ID="hdfIndexList" runat="server" />
        <asp:HiddenField ID="hdfAuthoizeWindows" runat="server" />
        <table class="header">
            <tr>
                <td colspan="4"><b><asp:Label ID="lbDocumentName" runat="server" /></b></td>
            </tr>
            <tr>
                <td><asp:Label ID="lb1" runat="server" /></td>
                <td><asp:Label ID="lbDocumentStatus" runat="server" /></td>
                <td><asp:Label ID="lb2" runat="server" /></td>
                <td><asp:Label ID="lbDocumentNumber" runat="server" /></td>
            </tr>
            <tr>
                <td><asp:Label ID="lb3" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="ddlInv" runat="server" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="ddlInv" Text="*" />
                </td>
                <td><asp:Label ID="lb7" runat="server" /></td>
                <td><asp:DropDownList ID="ddlVendorGroup" runat="server" AutoPostBack="true" /></td>
            </tr>
            <tr>
                <td><asp:Label ID="lb4" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
                </td>
                <td><asp:Label ID="lb8" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="ddlVendor" runat="server" />
                    <asp:Button ID="btnSearchVendor" runat="server" Text="..." CausesValidation="false" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lb5" runat="server" /></td>
                <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
                <td><asp:Label ID="lb6" runat="server" /></td>
                <td><asp:TextBox ID="txtNote" runat="server" /></td>
            </tr>
            <tr>
                <td colspan="4">
                    <asp:FileUpload ID="FileUpload1" runat="server" />
                    <button id="btnUpload" runat="server" type="button">Import</button>
                </td>
            </tr>
        </table>
        <table class="adminlist">
            <thead>
                <tr>
                    <th>#</th>
                    <th><span id="chk" runat="server"></span></th>
                    <th><asp:Label ID="lh1" runat="server" /></th>
                    <th><asp:Label ID="lh2" runat="server" /></th>
                    <th><asp:Label ID="lh3" runat="server" /></th>
                    <th><asp:Label ID="lh5" runat="server" /></th>
                    <th><asp:Label ID="lh4" runat="server" /></th>
                    <th><asp:Label ID="lh6" runat="server" /></th>
                    <th><asp:Label ID="lh7" runat="server" /></th>
                    <th><asp:Label ID="lh8" runat="server" /></th>
                    <th></th>
                </tr>
            </thead>
            <tbody>
                <asp:Label ID="tr1" runat="server" />
                <tr id="trEdit" runat="server">
                    <td><button id="btnDelete" runat="server" type="button"></button></td>
                    <td><button id="btnCancelMaterial" runat="server" type="button"></button></td>
                    <td>
                        <asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" />
                        <div id="bts" runat="server"></div>
                    </td>
                    <td><asp:Label ID="lbMaterialName" runat="server" /></td>
                    <td><asp:TextBox ID="txtAmount" runat="server" Text="0" /></td>
                    <td><asp:DropDownList ID="ddlUnit" runat="server" AutoPostBack="true" /></td>
                    <td><asp:TextBox ID="txtPricePerUnit" runat="server" Text="0" /></td>
                    <td>
                        <asp:TextBox ID="txtDiscount" runat="server" Text="0" />
                        <asp:DropDownList ID="ddlDiscount" runat="server">
                            <asp:ListItem Value="1" Text="Amount" />
                            <asp:ListItem Value="2" Text="%" />
                        </asp:DropDownList>
                    </td>
                    <td>
                        <asp:DropDownList ID="ddlVAT" runat="server">
                            <asp:ListItem Value="0" Text="N" />
                            <asp:ListItem Value="1" Text="E" />
                            <asp:ListItem Value="2" Text="V" />
                        </asp:DropDownList>
                    </td>
                    <td><asp:Label ID="lbTotal" runat="server" /></td>
                    <td>
                        <button id="btnSaveMaterial" runat="server" type="button"></button>
                        <asp:HiddenField ID="hdfMaterialID" runat="server" />
                        <asp:HiddenField ID="hdfMaterialUnitID" runat="server" />
                        <asp:HiddenField ID="hdfDocDetailID" runat="server" />
                    </td>
                </tr>
                <asp:Label ID="tr2" runat="server" />
            </tbody>
            <tbody class="totals">
                <tr><td colspan="9"><asp:Label ID="lf1" runat="server" /></td><td colspan="2"><asp:Label ID="lbSubTotal" runat="server" /></td></tr>
                <tr><td colspan="9"><asp:Label ID="lf2" runat="server" /></td><td colspan="2"><asp:Label ID="lbDiscount" runat="server" /></td></tr>
                <tr><td colspan="9"><asp:Label ID="lf3" runat="server" /></td><td colspan="2"><asp:Label ID="lbNetPrice" runat="server" /></td></tr>
                <tr><td colspan="9"><asp:Label ID="lf4" runat="server" /></td><td colspan="2"><asp:Label ID="lbTotalVAT" runat="server" /></td></tr>
                <tr><td colspan="9"><asp:Label ID="lf5" runat="server" /></td><td colspan="2"><asp:Label ID="lbGrandTotal" runat="server" /></td></tr>
            </tbody>
            <asp:Label ID="ft" runat="server" />
        </table>
        <div id="responseText" runat="server">Import file: a header line, then shopcode|documentnumber|documentdate|materialcode|qty|NetPrice|VAT</div>
        <asp:Label ID="blValidateCode" runat="server" />
        <asp:Label ID="msgResponse" runat="server" ForeColor="Red" />
        <asp:HiddenField ID="hfd_action_button" runat="server" />
        <uc:Footer ID="Footer1" runat="server" />
    </form>
    <script type="text/javascript">
        document.addEventListener('change', function (e) {
            if (e.target.className == 'chks_11') {
                var boxes = document.getElementsByClassName('chks_12');
                for (var i = 0; i < boxes.length; i++) boxes[i].checked = e.target.checked;
            }
        });
    </script>
</body>
</html>
