<%@ Page Language="C#" AutoEventWireup="false" Inherits="CRWebSamples.Document" %>
<html>
<body>
    <form runat="server">
        <asp:Label id="lblCustomer" runat="server" Text="Customer" />
        <asp:DropDownList id="cmbCustomer" runat="server" AutoPostBack="true" />
        <asp:Label id="lblOrderID" runat="server" Text="Order" />
        <asp:DropDownList id="cmbOrders" runat="server" />
        <asp:Button id="btnRunReport" runat="server" Text="Run Report" />
    </form>
</body>
</html>
