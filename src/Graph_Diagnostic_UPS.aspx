<%@ Page Title="WBM Packet Graph" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="Graph_Diagnostic_UPS" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WBM Node Packet Graph</h3>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="Label8" runat="server" Text="UPS" /> <asp:DropDownList ID="UPS_DropDownList" runat="server" />
            <asp:Label ID="Label9" runat="server" Text="Bank" /> <asp:DropDownList ID="Bank_DropDownList" runat="server" />
            <asp:Label ID="Label10" runat="server" Text="Battery" /> <asp:ListBox ID="Battery_ListBox" runat="server" SelectionMode="Multiple" Rows="4" />
            <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" ReadOnly="true" Width="300" />
            <br />
            <asp:Label ID="Label4" runat="server" Text="Start" />
            <syncfusion:DropDownCalendarControl ID="StartDT_TextBox" runat="server" AutoPostBack="true" />
            <asp:DropDownList ID="StartTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem> <asp:ListItem>1:00</asp:ListItem> <asp:ListItem>2:00</asp:ListItem> <asp:ListItem>3:00</asp:ListItem> <asp:ListItem>4:00</asp:ListItem> <asp:ListItem>5:00</asp:ListItem> <asp:ListItem>6:00</asp:ListItem> <asp:ListItem>7:00</asp:ListItem> <asp:ListItem>8:00</asp:ListItem> <asp:ListItem>9:00</asp:ListItem> <asp:ListItem>10:00</asp:ListItem> <asp:ListItem>11:00</asp:ListItem> <asp:ListItem>12:00</asp:ListItem> <asp:ListItem>13:00</asp:ListItem> <asp:ListItem>14:00</asp:ListItem> <asp:ListItem>15:00</asp:ListItem> <asp:ListItem>16:00</asp:ListItem> <asp:ListItem>17:00</asp:ListItem> <asp:ListItem>18:00</asp:ListItem> <asp:ListItem>19:00</asp:ListItem> <asp:ListItem>20:00</asp:ListItem> <asp:ListItem>21:00</asp:ListItem> <asp:ListItem>22:00</asp:ListItem> <asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
            <asp:Label ID="Label5" runat="server" Text="End" />
            <syncfusion:DropDownCalendarControl ID="EndDT_TextBox" runat="server" />
            <asp:DropDownList ID="EndTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem> <asp:ListItem>1:00</asp:ListItem> <asp:ListItem>2:00</asp:ListItem> <asp:ListItem>3:00</asp:ListItem> <asp:ListItem>4:00</asp:ListItem> <asp:ListItem>5:00</asp:ListItem> <asp:ListItem>6:00</asp:ListItem> <asp:ListItem>7:00</asp:ListItem> <asp:ListItem>8:00</asp:ListItem> <asp:ListItem>9:00</asp:ListItem> <asp:ListItem>10:00</asp:ListItem> <asp:ListItem>11:00</asp:ListItem> <asp:ListItem>12:00</asp:ListItem> <asp:ListItem>13:00</asp:ListItem> <asp:ListItem>14:00</asp:ListItem> <asp:ListItem>15:00</asp:ListItem> <asp:ListItem>16:00</asp:ListItem> <asp:ListItem>17:00</asp:ListItem> <asp:ListItem>18:00</asp:ListItem> <asp:ListItem>19:00</asp:ListItem> <asp:ListItem>20:00</asp:ListItem> <asp:ListItem>21:00</asp:ListItem> <asp:ListItem>22:00</asp:ListItem> <asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
            <asp:Label ID="Label7" runat="server" Text="Days back:" />
            <asp:Menu ID="Menu1" runat="server" Orientation="Horizontal" RenderingMode="Table">
                <Items><asp:MenuItem Text="1" /><asp:MenuItem Text="7" /><asp:MenuItem Text="30" /></Items>
            </asp:Menu>
            <br />
            <asp:CheckBox ID="AutoScale_CheckBox" runat="server" Text="Auto scale" Checked="true" AutoPostBack="true" />
            <asp:Label ID="Label3" runat="server" Text="Min" /> <asp:TextBox ID="Min_TextBox" runat="server" Width="60" Enabled="false" />
            <asp:Label ID="Label6" runat="server" Text="Max" /> <asp:TextBox ID="Max_TextBox" runat="server" Width="60" Enabled="false" />
            <asp:CheckBox ID="Tooltip_CheckBox" runat="server" Text="Tooltips" />
            <asp:CheckBox ID="Legend_CheckBox" runat="server" Text="Legend" Checked="true" />
            <asp:CheckBox ID="YAXISZOOM_CheckBox" runat="server" Text="Y zoom" />
            <asp:CheckBox ID="Voltage_CheckBox" runat="server" Text="Voltage" Checked="true" />
            <asp:CheckBox ID="Temperature_CheckBox" runat="server" Text="Temperature" />
            <asp:CheckBox ID="Resistance_CheckBox" runat="server" Text="Resistance" />
            <br />
            <asp:Button ID="Add_Button" runat="server" Text="Plot" />
            <asp:Button ID="Remove_Button" runat="server" Text="Clear" />
            <asp:Button ID="ResetZoom_Button" runat="server" Text="Reset Zoom" />
            <asp:Button ID="ResetZoom_Button0" runat="server" Text="Reset and Plot" />
            <asp:Button ID="Export_Button" runat="server" Text="Export" />
            <asp:Button ID="Button1" runat="server" Text="Alarm Status" Visible="false" />
        </asp:Panel>
            <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
            <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
            <syncfusion:ChartWebControl ID="Chart1" runat="server" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="Export_Button" /></Triggers>
    </asp:UpdatePanel>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
</asp:Content>
