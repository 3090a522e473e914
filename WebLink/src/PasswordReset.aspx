<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.PasswordReset" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Password reset</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="New password:" />
        <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /><br />
        <asp:Label ID="Label2" runat="server" Text="Confirm password:" />
        <asp:TextBox ID="txtPassword2" runat="server" TextMode="Password" /><br />
        <asp:ImageButton ID="ibtnSubmit" runat="server" ImageUrl="~/img/blank.jpg" AlternateText="Submit" /><br />
        <asp:Label ID="lblError" runat="server" ForeColor="Red" Visible="false" />
    </form>
</body>
</html>
