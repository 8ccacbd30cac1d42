<%@ Page %>
<html><body><form runat="server">
    <asp:TextBox ID="Your_Name" runat="server" /> <asp:TextBox ID="Email" runat="server" />
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail MailToAddr="html@example.com" HTMLFormat="True" HTMLTemplateFile="mail.htm"
        AR_ToAddr="<#Email#>" AR_FromAddr="shop@example.com" AR_TemplateFile="reply.txt" runat="server" />
    <ae:AutoEmail MailToAddr="text@example.com" HTMLFormat="True" HTMLTemplateFile="missing.htm"
        RedirectURL="Thanks.aspx" runat="server" />
</form></body></html>
