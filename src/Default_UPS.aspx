<%@ Page Title="WBM" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WBM Battery Readings</h3>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="wgrdata" />
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
        SelectCommand="SELECT r.NodeID, r.description AS Description, r.Timestamp, r.Reading1 AS [Voltage(mV)], r.Reading2 AS [Temperature(C)], r.Reading3 AS [Resistance(mOhms)] FROM dbo.WTRUPSReadings_EngValue r WHERE r.Timestamp = (SELECT MAX(Timestamp) FROM dbo.WTRUPSReadings_EngValue WHERE NodeID = r.NodeID) ORDER BY r.NodeID" />
</asp:Content>
