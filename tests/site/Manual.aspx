<%@ Page Inherits="TaldeLio.AutoEmail.Tests.ManualPage" %>
<html><body><form runat="server">
    <asp:TextBox ID="Your_Name" runat="server" />
    <asp:Button ID="Later" Text="Later" runat="server" />
    <asp:Button ID="Now" Text="Now" OnClick="Now_Click" runat="server" />
    <ae:AutoEmail ID="Mailer" AutoInitiate="False" runat="server" />
</form></body></html>
