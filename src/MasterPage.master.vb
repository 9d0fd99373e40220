''' <summary>
''' The frame of every page: the menu and the ScriptManager the pages' UpdatePanels need.
''' </summary>
Public Class MasterPage
    Inherits System.Web.UI.MasterPage

    Protected WithEvents Menu_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents User_Label As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Menu entries: the device type whose presence in CGlobal.GetDeviceList shows the entry
    ''' ("" = always shown), its text and its page.
    ''' </summary>
    Private Shared ReadOnly MenuEntries As String(,) = {
        {"TALVITRA/WTR", "TALVITRA/WTR", "Default_TALVITRA.aspx"},
        {"TALVITRA/WTR", "Alarm History", "AlarmHistory.aspx"},
        {"WFM", "WFM", "Default_Freezer.aspx"},
        {"WSTM", "WSTM", "Default_ST.aspx"},
        {"WSTM", "WSTM Readings Table", "Table_ST.aspx"},
        {"WSTM", "WSTM Alarm Reset", "AlarmReset_ST.aspx"},
        {"WFM", "WFM Packet Graph", "Graph_Diagnostic_WFM.aspx"},
        {"WSTM", "WSTM Packet Graph", "WSTM_PACKET_Reading_Graph.aspx"},
        {"WBM", "WBM", "Default_UPS.aspx"},
        {"WBM", "WBM Packet Graph", "Graph_Diagnostic_UPS.aspx"},
        {"WBM", "WBM Sequence/RSSI Graph", "Graph_BTRS_WBM.aspx"},
        {"WBC", "UPS Bank Current Graph", "Graph_UPSCurrent.aspx"},
        {"WBC", "UPS Bank Current", "Table_UPSCurrent.aspx"},
        {"WBC", "UPS Bank Current Table", "Table_UPSCurrent.2.aspx"},
        {"", "Node Data", "NodeData1.aspx"},
        {"", "Admin", "Admin.aspx"}}

    ''' <summary>
    ''' Mono does not always carry Response.End's abort past a page's Catch block, so a page that
    ''' has just sent a download would go on to render itself into the file. A response that is no
    ''' longer HTML is left as the page wrote it.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        If Response.ContentType = "text/html" Then MyBase.Render(writer)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        UpdateMenu()
    End Sub

    ''' <summary>
    ''' Rebuilds the menu from the stored device list; Admin calls it after saving the list.
    ''' </summary>
    Public Sub UpdateMenu()
        Dim deviceList As String = New CGlobal().GetDeviceList()
        Menu_Panel.Controls.Clear()
        For i As Integer = 0 To MenuEntries.GetLength(0) - 1
            If MenuEntries(i, 0) = "" OrElse deviceList.Contains(MenuEntries(i, 0)) Then
                Dim link As New HyperLink()
                link.Text = MenuEntries(i, 1)
                link.NavigateUrl = "~/" & MenuEntries(i, 2)
                link.CssClass = "menu-item"
                Menu_Panel.Controls.Add(link)
            End If
        Next
        If Page.User IsNot Nothing AndAlso Page.User.Identity.IsAuthenticated Then
            User_Label.Text = "Signed in as " & Page.User.Identity.Name
        Else
            User_Label.Text = ""
        End If
    End Sub

End Class
