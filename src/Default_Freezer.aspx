<%@ Page Title="WFM" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="Default_Freezer" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WFM Freezer Readings</h3>
    <asp:UpdatePanel ID="UpdatePanel3" runat="server">
        <ContentTemplate>
            <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
            <asp:Button ID="Export_Button" runat="server" Text="Export" />
            <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
            <syncfusion:GridGroupingControl ID="GridGroupingControl_WFM" runat="server" DataSourceID="wgrdata" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="Export_Button" /></Triggers>
    </asp:UpdatePanel>
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
        SelectCommand="SELECT ns.NodeID, ns.description AS Description, w.Timestamp, w.Reading1, w.Reading2, w.Reading5, w.Reading4, w.BatteryStatus, w.Below_LCL5, w.Above_UCL5 FROM dbo.NodeSettings ns LEFT JOIN dbo.WTRLastReadings w ON w.NodeID = ns.NodeID WHERE ns.DeviceDetail = 'WFM' AND ns.NodeID = ns.DeviceID ORDER BY ns.NodeID" />
</asp:Content>
