<%@ Page Title="Admin" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="admin" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>Admin</h3>
    <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
    <syncfusion:TabStrip ID="TabStrip1" runat="server" MultiPageID="MultiPage1">
        <syncfusion:TabStripItem runat="server" Text="Device Types" />
        <syncfusion:TabStripItem runat="server" Text="Delete Data" />
        <syncfusion:TabStripItem runat="server" Text="Log Files" />
        <syncfusion:TabStripItem runat="server" Text="Diagnostic Data-WSTM" />
        <syncfusion:TabStripItem runat="server" Text="Diagnostic Data-TALVITRA/WTR" />
        <syncfusion:TabStripItem runat="server" Text="Diagnostic Data-WFM" />
        <syncfusion:TabStripItem runat="server" Text="Diagnostic Data-WBM" />
    </syncfusion:TabStrip>
    <syncfusion:MultiPage ID="MultiPage1" runat="server">
        <syncfusion:PageView ID="MultiPage1_page1" runat="server">
            <asp:Panel ID="Panel3" runat="server">
                <asp:Label ID="Label13" runat="server" Text="Device types of this site:" />
                <asp:CheckBoxList ID="DeviceType_CheckBoxList" runat="server">
                    <asp:ListItem>TALVITRA/WTR</asp:ListItem><asp:ListItem>WFM</asp:ListItem><asp:ListItem>WSTM</asp:ListItem><asp:ListItem>WBM</asp:ListItem><asp:ListItem>WBC</asp:ListItem>
                </asp:CheckBoxList>
                <asp:Button ID="Update_Button" runat="server" Text="Update" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page2" runat="server">
            <asp:Panel ID="Panel1" runat="server">
                <asp:Label ID="Label15" runat="server" Text="Delete readings and diagnostics from" />
                <asp:TextBox ID="StartDT_TextBox" runat="server" />
                <asp:Label ID="Label4" runat="server" Text="to" />
                <asp:TextBox ID="EndDT_TextBox" runat="server" />
                <asp:Button ID="Delete_Button" runat="server" Text="Delete" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page3" runat="server">
            <asp:Panel ID="Panel2" runat="server">
                <asp:Label ID="Label6" runat="server" Text="Log files" />
                <asp:ListBox ID="ListBox1" runat="server" Rows="6" />
                <asp:Button ID="Button7" runat="server" Text="Show" />
                <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/NodeData1.aspx" Text="Node Data" />
                <br />
                <asp:TextBox ID="TextBox1" runat="server" TextMode="MultiLine" Rows="20" Columns="120" ReadOnly="true" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page4" runat="server">
            <asp:Panel ID="Panel4" runat="server">
                <asp:Button ID="Button2" runat="server" Text="Packet Graph" OnClientClick="location.href='WSTM_PACKET_Reading_Graph.aspx';return false;" />
                <asp:Button ID="Button4" runat="server" Text="Readings Table" OnClientClick="location.href='Table_ST.aspx';return false;" />
                <asp:Button ID="Button6" runat="server" Text="Alarm Reset" OnClientClick="location.href='AlarmReset_ST.aspx';return false;" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page5" runat="server">
            <asp:Panel ID="Panel5" runat="server">
                <asp:Button ID="Button1" runat="server" Text="Alarm History" OnClientClick="location.href='AlarmHistory.aspx';return false;" />
                <asp:Button ID="Button8" runat="server" Text="Node Data" OnClientClick="location.href='NodeData1.aspx';return false;" />
                <asp:Button ID="Button9" runat="server" Text="Readings" OnClientClick="location.href='Default_TALVITRA.aspx';return false;" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page6" runat="server">
            <asp:Panel ID="Panel6" runat="server">
                <asp:Button ID="Button5" runat="server" Text="Packet Graph" OnClientClick="location.href='Graph_Diagnostic_WFM.aspx';return false;" />
                <asp:Button ID="Button10" runat="server" Text="Readings" OnClientClick="location.href='Default_Freezer.aspx';return false;" />
                <asp:Button ID="Button11" runat="server" Text="Node Data" OnClientClick="location.href='NodeData1.aspx';return false;" />
            </asp:Panel>
        </syncfusion:PageView>
        <syncfusion:PageView ID="MultiPage1_page7" runat="server">
            <asp:Panel ID="Panel7" runat="server">
                <asp:Button ID="Button3" runat="server" Text="Packet Graph" OnClientClick="location.href='Graph_Diagnostic_UPS.aspx';return false;" />
                <asp:Button ID="Button12" runat="server" Text="Sequence/RSSI Graph" OnClientClick="location.href='Graph_BTRS_WBM.aspx';return false;" />
                <asp:Button ID="Button13" runat="server" Text="Bank Current Graph" OnClientClick="location.href='Graph_UPSCurrent.aspx';return false;" />
            </asp:Panel>
        </syncfusion:PageView>
    </syncfusion:MultiPage>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
</asp:Content>
