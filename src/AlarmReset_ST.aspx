<%@ Page Title="WSTM Alarm Reset" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="AlarmReset_ST" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WSTM Alarm Reset</h3>
    <asp:GridView ID="GridView1" runat="server" DataKeyNames="nodeid">
        <Columns>
            <asp:ButtonField ButtonType="Button" CommandName="Reset" Text="Reset" />
        </Columns>
    </asp:GridView>
    <asp:Button ID="Button1" runat="server" Text="Reset All" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
</asp:Content>
