<%@ Page %>
<%@ Register TagPrefix="t" TagName="Part" Src="Part.ascx" %>
<html><body><form runat="server">
    <asp:TextBox ID="Your_Name" runat="server" />
    <asp:RequiredFieldValidator ControlToValidate="Your_Name" ErrorMessage="Required" runat="server" />
    <asp:TextBox ID="Email" runat="server" />
    <asp:RadioButton ID="Coffee" GroupName="Drink" runat="server" />
    <asp:RadioButton ID="Cocoa" GroupName="Drink" runat="server" />
    <asp:DropDownList ID="Size" runat="server"><asp:ListItem>Small</asp:ListItem><asp:ListItem>Large</asp:ListItem></asp:DropDownList>
    <asp:CheckBox ID="Newsletter" runat="server" />
    <textarea id="Comments" runat="server"></textarea>
    <t:Part runat="server" />
    <asp:CheckBoxList ID="Extras" runat="server"><asp:ListItem>Tea</asp:ListItem><asp:ListItem>Cake</asp:ListItem></asp:CheckBoxList>
    <asp:RadioButtonList ID="Pick" runat="server"><asp:ListItem>Yes</asp:ListItem><asp:ListItem>No</asp:ListItem></asp:RadioButtonList>
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail MailCCAddr="<#Email#>" MsgHeader="Dear <#Your_Name#>,/nyour form:" MsgPriority="High"
        XMLFileName="App_Data/form.xml" runat="server" />
</form></body></html>
