<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.ShowTenantInvoices" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Invoices</title></head>
<body>
    <form id="form1" runat="server">
        <asp:ImageButton ID="ibtnHideHeader" runat="server" ImageUrl="~/img/minus.jpg" AlternateText="Hide header" />
        <asp:Button ID="btnDone" runat="server" Text="Done" />
        <asp:ImageButton ID="ibtnMainMenu" runat="server" ImageUrl="~/img/blank.jpg" AlternateText="Main menu" />
        <asp:Button ID="btnLogout" runat="server" Text="Logout" />
        <asp:ImageButton ID="ibtnLogout" runat="server" ImageUrl="~/img/blank.jpg" AlternateText="Logout" />
        <asp:Label ID="lblContext" runat="server" Text="Invoices" />
        <asp:Button ID="btnViewAll" runat="server" Text="View all" />
        <asp:Label ID="lblContext0" runat="server" Text="Custom invoice" />
        <asp:Button ID="btnRunDLL" runat="server" Text="Run DLL" />
        <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/TenantInvoices.html" Text="Invoices" />
        <asp:HyperLink ID="HyperLink2" runat="server" NavigateUrl="~/Landing_page.aspx" Text="Main menu" /><br />
        <asp:Label ID="lblDateRange" runat="server" />
    </form>
</body>
</html>
