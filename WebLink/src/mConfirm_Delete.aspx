<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.mConfirm_Delete" %>
<!DOCTYPE html>
<html>
<head><title>Confirm deletion</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lblFirst" runat="server" Text="Name: " />
        <asp:TextBox ID="txtName" runat="server" ReadOnly="true" /><br />
        <asp:Label ID="lblSecond" runat="server" />
        <asp:TextBox ID="txtSecond" runat="server" ReadOnly="true" /><br />
        <asp:Label ID="lblConfirm" runat="server" Visible="false" /><br />
        <asp:ImageButton ID="ibtnConfirm" runat="server" ImageUrl="~/img/blank.jpg" AlternateText="Confirm" />
        <asp:ImageButton ID="ibtnCancel" runat="server" ImageUrl="~/img/blank.jpg" AlternateText="Cancel" />
        <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    </form>
</body>
</html>
