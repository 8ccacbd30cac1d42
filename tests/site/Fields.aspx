<%@ Page %>
<html><body><form runat="server">
    <input id="Ignored" type="text" runat="server" />
    <input id="Contact" type="text" runat="server" />
    <input id="First_Name" type="text" runat="server" />
    <asp:TextBox ID="Last_Name" runat="server" />
    <input id="Secret" type="hidden" value="kept" runat="server" />
    <input id="Agree" type="checkbox" value="agreed" runat="server" />
    <input id="Yes" name="Answer" type="radio" runat="server" />
    <input id="No" name="Answer" type="radio" runat="server" />
    <select id="Colour" runat="server"><option>Red</option><option>Blue</option></select>
    <input id="City" type="text" runat="server" />
    <input id="Country" type="text" runat="server" />
    <input id="Eleventh" type="text" runat="server" />
    <asp:Button ID="Send" Text="Send" runat="server" />
    <ae:AutoEmail MailToAddr="<#Contact#>" MailFromAddr="not an address" IgnoreFieldList="Ignored"
        NiceNames="First_Name(Given name) Colour(Favourite colour)" ReplaceUnderscores="False"
        IncludeUserIdentity="True" runat="server" />
</form></body></html>
