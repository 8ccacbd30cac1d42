<%@ Page %>
<html><body><form runat="server">
    <asp:TextBox ID="Your_Name" runat="server" /> <asp:TextBox ID="Email" runat="server" />
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail XMLFileName="../App_Data/log.xml" XMLOnly="True" IncludeUserIdentity="True" runat="server" />
    <ae:AutoEmail XMLFileName="../App_Data/served.xml" XMLOnly="True" MailServer="localhost" runat="server" />
</form></body></html>
