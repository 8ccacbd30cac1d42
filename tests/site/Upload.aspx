<%@ Page %>
<html><body><form enctype="multipart/form-data" runat="server">
    <asp:TextBox ID="Your_Name" runat="server" />
    <input id="Small" type="file" runat="server" /> <input id="Big" type="file" runat="server" />
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail TempDir="/tmp/autoemail/" MaxAttachmentSize="1" runat="server" />
</form></body></html>
