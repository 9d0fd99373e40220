<%@ Page Title="UPS Bank Current" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="AlarmHistory_UPSCurrent" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>UPS Bank Current with Limit Status</h3>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
        <asp:Panel ID="Panel1" runat="server">
            <asp:Button ID="Button1" runat="server" Text="Alarm Status" Visible="false" />
            <asp:Label ID="Label6" runat="server" Text="Node" />
            <asp:DropDownList ID="StartNodeID_DropDownList" runat="server" AutoPostBack="true" />
            <asp:CheckBox ID="AllNodes_CheckBox" runat="server" Text="All nodes" AutoPostBack="true" />
            <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" Width="300" />
            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="SelectedNodeID_TextBox" FilterType="Custom, Numbers" ValidChars=",-" />
            <asp:Button ID="AddNode_Button" runat="server" Text="Add" />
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
        </asp:Panel>
            <asp:Button ID="Update_Button" runat="server" Text="Update" />
            <asp:Button ID="Export_Button" runat="server" Text="Export" />
            <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
            <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
            <syncfusion:GridGroupingControl ID="GridGroupingControl_WBCAlarmHistory" runat="server" />
            <syncfusion:GridPager ID="GridPager1" runat="server" />
        </ContentTemplate>
        <Triggers><asp:PostBackTrigger ControlID="Export_Button" /></Triggers>
    </asp:UpdatePanel>
</asp:Content>
