<%@ Page Title="Sign in" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="login" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>Sign in</h3>
    <table>
        <tr><td>User name</td><td><asp:TextBox ID="UserName_TextBox" runat="server" /></td></tr>
        <tr><td>Password</td><td><asp:TextBox ID="Password_TextBox" runat="server" TextMode="Password" /></td></tr>
    </table>
    <asp:Button ID="Login_Button" runat="server" Text="Sign in" />
    <asp:Label ID="Message_Label" runat="server" ForeColor="Red" />
</asp:Content>
