<%@ Page Title="Node Data" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="NodeData1" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><asp:Label ID="Label1" runat="server" Text="Node Data" /></h3>
    <asp:Label ID="Label2" runat="server" Text="Start" /> <asp:TextBox ID="StartDT_TextBox" runat="server" />
    <asp:Label ID="Label3" runat="server" Text="End" /> <asp:TextBox ID="EndDT_TextBox" runat="server" />
    <asp:Label ID="Label4" runat="server" Text="Start NodeID" /> <asp:TextBox ID="StartNodeID_TextBox" runat="server" Width="50" />
    <asp:Label ID="Label5" runat="server" Text="End NodeID" /> <asp:TextBox ID="EndNodeID_TextBox" runat="server" Width="50" />
    <asp:Button ID="Button1" runat="server" Text="Show" />
    <asp:Button ID="Export_Button" runat="server" Text="Export" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AllowPaging="True" PageSize="50" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server"
        ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
        SelectCommand="SELECT NodeID, Timestamp, Reading FROM dbo.Readings_EngValue WHERE Timestamp BETWEEN @StartDT AND @EndDT AND NodeID BETWEEN @StartNodeID AND @EndNodeID ORDER BY NodeID, Timestamp">
        <SelectParameters>
            <asp:ControlParameter Name="StartDT" ControlID="StartDT_TextBox" PropertyName="Text" />
            <asp:ControlParameter Name="EndDT" ControlID="EndDT_TextBox" PropertyName="Text" />
            <asp:ControlParameter Name="StartNodeID" ControlID="StartNodeID_TextBox" PropertyName="Text" Type="Int32" />
            <asp:ControlParameter Name="EndNodeID" ControlID="EndNodeID_TextBox" PropertyName="Text" Type="Int32" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
