<%@ Page Title="WSTM" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="Default_ST" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WSTM Steam Trap Readings</h3>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
            <asp:Button ID="Export_Button" runat="server" Text="Export" />
            <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
            <syncfusion:GridGroupingControl ID="GridGroupingControl_WSTM" runat="server" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="Export_Button" /></Triggers>
    </asp:UpdatePanel>
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
</asp:Content>
