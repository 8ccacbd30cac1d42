<%@ Page EnableEventValidation="false" %>
<%@ Register TagPrefix="ae" Namespace="TaldeLio.AutoEmail" Assembly="TaldeLioAutoEmail" %>
<html>
<body>
<form runat="server">
    <p>Name: <asp:TextBox ID="Your_Name" runat="server" />
    <asp:RequiredFieldValidator ControlToValidate="Your_Name" ErrorMessage="Please give your name" runat="server" /></p>
    <p>Email: <asp:TextBox ID="Email" runat="server" /></p>
    <p><asp:RadioButton ID="Tea" GroupName="Drink" Text="Tea" runat="server" />
    <asp:RadioButton ID="Coffee" GroupName="Drink" Text="Coffee" runat="server" /></p>
    <p>Size: <asp:DropDownList ID="Size" runat="server">
        <asp:ListItem>Small</asp:ListItem><asp:ListItem>Large</asp:ListItem></asp:DropDownList></p>
    <p><asp:CheckBox ID="Newsletter" Text="Send me the newsletter" runat="server" /></p>
    <p>Comments: <textarea id="Comments" runat="server"></textarea></p>
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail runat="server" />
</form>
</body>
</html>
