<%@ Control %>
<asp:TextBox ID="Phone" runat="server" />
