<%@ Page Title="TALVITRA/WTR" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="Default_TALVITRA" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>TALVITRA/WTR Readings</h3>
    <asp:UpdatePanel ID="UpdatePanel10" runat="server">
        <ContentTemplate>
            <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
            <asp:Button ID="Export_Button" runat="server" Text="Export" />
            <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
            <syncfusion:GridGroupingControl ID="GridGroupingControl_TALVITRA" runat="server" DataSourceID="wgrdata" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="Export_Button" /></Triggers>
    </asp:UpdatePanel>
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
        SelectCommand="SELECT ns.NodeID, ns.description AS Description, lr.Timestamp, lr.Reading, '' AS Status, lr.BatteryStatus, lr.Errors, lr.Error_val, lr.Below_LCL, lr.Above_UCL FROM dbo.NodeSettings ns LEFT JOIN dbo.LastReadings lr ON lr.NodeID = ns.NodeID WHERE ns.DeviceDetail IN ('TALVITRA', 'WTR') ORDER BY ns.NodeID" />
</asp:Content>
