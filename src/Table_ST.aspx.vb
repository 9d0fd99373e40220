' Web page that shows and exports sensor readings for a user-chosen set of device IDs over a date
' and time window. The user builds a comma-separated ID list in SelectedNodeID_TextBox, either one
' device at a time from the dropdown that FillNodeList fills or all at once with the check box.
' The Update button, a dropdown change and the check box all lead to Update, which turns the list
' and the window into one SQL query and binds the result to the grid. Export runs Update again and
' streams the bound table as tab-separated text. The DataType query-string value is read on every
' load and passed to each database read, and the browser's first language decides how the window's
' dates are parsed.
Imports System.Configuration
Imports System.Data.SqlClient.SqlConnection
Imports System.Web
Imports System.Web.HttpContext
Imports System.Diagnostics
Imports System.Data
Imports System.Data.Sql
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.String
Imports System.Globalization

Public Class Table_ST
    Inherits System.Web.UI.Page

    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents StartNodeID_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the comma-separated device IDs that every query uses; the dropdown change handler, the
    ''' add button and the check box all write into it.
    ''' </summary>
    Protected WithEvents SelectedNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents AddNode_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Update_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents StartDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl
    Protected WithEvents StartTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents EndDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl
    Protected WithEvents EndTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents GridPager1 As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridPager
    Protected WithEvents GridGroupingControl_WSTMTable As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridGroupingControl
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    Private SortField As String
    Private SortType As String
    ''' <summary>
    ''' Every log, database read and culture call on this page goes through this instance, which is
    ''' created new with each page object.
    ''' </summary>
    Dim globalObject As New CGlobal
    Private Const ModuleName As String = "Table_ST.aspx.vb"
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Stays empty unless the query string supplies a value; Page_Load sets it before any postback
    ''' handler runs, and both database reads pass it on.
    ''' </summary>
    Dim DataType As String = ""
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Protected Sub Update_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Update_Button.Click

        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)

        ' A list that is empty or ends in a comma, such as "5,7,", clears the grid instead of
        ' querying.
        If (Not IsNodeIdListValid()) Then
            'clear the gridcontrol.
            Me.GridGroupingControl_WSTMTable.DataSource = Nothing
            Me.GridGroupingControl_WSTMTable.DataBind()
        Else
            ' First load stores NodeID and ASC in the session; when the entries are empty, Update
            ' substitutes its own defaults.
            Call Update(Session("SortField"), Session("SortType"))
            globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        End If

    End Sub
    ''' <summary>
    ''' Only the last element is checked: "3,,5" passes, while "3,5," (split into "3","5","") and ""
    ''' both fail.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean
        Dim lresult As Boolean
        'Check if the nodeidlist is null
        If (Me.SelectedNodeID_TextBox.Text <> "") Then
            Dim idlist As String = Me.SelectedNodeID_TextBox.Text
            Dim nodeids() As String = idlist.Split(",")
            Dim lastidinlist As String = nodeids(nodeids.Length() - 1)
            If lastidinlist = "" Then
                lresult = False
            Else
                lresult = True
            End If
        Else
            lresult = False
        End If

        Return lresult

    End Function
    ''' <summary>
    ''' Builds and runs the readings query for the current list and window, then binds the result to
    ''' the grid; any exception is logged, written to the event log and shown as the generic error
    ''' message, and the grid keeps its earlier data.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Try
            If (Me.SelectedNodeID_TextBox.Text = "") Then
                'clear the gridcontrol.
                Me.GridGroupingControl_WSTMTable.DataSource = Nothing
                Me.GridGroupingControl_WSTMTable.DataBind()
            Else
                Dim str_ As String = ""
                Dim NodeIDSelListCount As Integer

                If Sortfield1 = "" Then
                    Sortfield1 = "NodeID"
                End If

                If SortType = "" Then
                    SortType = "ASC"
                End If
                If (Me.SelectedNodeID_TextBox.Text = "") Then
                    Exit Sub
                End If
                ' GetNodeList parses the text box into integers, and the IN list is rebuilt from
                ' those values rather than from the raw text.
                Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(Me.SelectedNodeID_TextBox.Text)
                'Code for building the In Query
                Dim nodeidstr = ""
                ' The first item starts the string and each later one is prefixed with a comma, so
                ' {3, 7, 12} gives "3,7,12".
                For NodeIDSelListCount = 0 To NodeIDList.Count - 1
                    If nodeidstr <> "" Then
                        nodeidstr = nodeidstr + "," + CStr(NodeIDList.Item(NodeIDSelListCount))


                    Else
                        nodeidstr = NodeIDList.Item(NodeIDSelListCount)
                    End If
                Next



                Dim EndDateTime As String = ""
                Dim NowDateTime As String = ""


                ' Joins the calendar's date text with the hour dropdown's value, such as "14:00",
                ' giving a string in the user's own date layout.
                NowDateTime = CType(Me.StartDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.BaseEditTextBox).Text + " " + Me.StartTime_DropDownList.SelectedValue

                EndDateTime = CType(Me.EndDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.BaseEditTextBox).Text + " " + Me.EndTime_DropDownList.SelectedValue

                Dim culture As String = globalObject.FirstUserLanguage(Request)
                Dim dtNow As DateTime

                ' A culture name with a hyphen, such as "de-DE", is used to parse; a bare language
                ' such as "de" falls back to the current thread culture.
                If culture.Contains("-") Then
                    dtNow = System.DateTime.Parse(NowDateTime, New CultureInfo(culture))
                Else
                    dtNow = System.DateTime.Parse(NowDateTime)
                End If


                ' Both bounds are rendered again in en-US form (month/day/year with an AM/PM
                ' time), so the literals in the query keep one layout whatever language the
                ' browser sends.
                NowDateTime = dtNow.ToString(New CultureInfo("en-US"))

                Dim dtEndTime As DateTime

                If culture.Contains("-") Then
                    dtEndTime = System.DateTime.Parse(EndDateTime, New CultureInfo(culture))
                Else
                    dtEndTime = System.DateTime.Parse(EndDateTime)
                End If


                EndDateTime = dtEndTime.ToString(New CultureInfo("en-US"))


                ' BETWEEN includes both bounds, and the rows come grouped by device in ascending
                ' order, newest reading first within each device.
                str_ = "Select DeviceID, TimeStamp,InletTemp, OutletTemp,DeltaTemp, Name,Location,Application,Pressure,Manufacturer,Model,Size,Battery,RSSI,ColdJunctionTemp,Condition,Type from dbo.WSTMReadings_engValue   where DeviceID in (" + nodeidstr + ") and  [Timestamp] between '" + NowDateTime + "' and '" + EndDateTime + "' ORDER by DeviceID ASC,[timestamp] DESC"
                Dim newTbl As DataTable = globalObject.GetDBSelectResult(str_, DataType)

                ' Bound even when empty, so a window without readings shows no rows of an earlier one.
                'Update TableControl data values 
                Me.GridGroupingControl_WSTMTable.DataSource = newTbl
                Me.GridGroupingControl_WSTMTable.DataBind()
            End If
        Catch ex As Exception
            ' The user sees only the generic message from Error_Message, while the exception text
            ' goes to the event log and the app log.
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message 'System error     
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub
    ''' <summary>
    ''' When the page is disposed, the session sort entries are reset to empty strings; Page_Load
    ''' restores NodeID and ASC only on a first, non-postback load.
    ''' </summary>
    Protected Sub Page_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""

    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Read on every request, postbacks included, because page fields do not survive between
        ' requests.
        Dim param = Request.QueryString("DataType")
        If param IsNot Nothing Then
            DataType = param
        End If
        If Not IsPostBack Then
            'Fill Time dropdown list
            Me.StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            CType(Me.StartDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.DateTimeTextBox).Value = Now.AddHours(-2).Date
            Me.EndTime_DropDownList.SelectedValue = Now.AddHours(+1).Hour & ":00"

            CType(Me.EndDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.DateTimeTextBox).Value = Now.AddHours(+1).Date

            Call FillNodeList()
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"

        End If
        ' Cleared on every request; postback handlers run after Load, so a message shows only for
        ' the request whose handler set it.
        ErrorDisplay_Label.Text = ""

    End Sub
    ''' <summary>
    ''' Update runs first so that the file matches the current inputs; if the list is empty,
    ''' DataSource is Nothing, reading its columns throws, and the generic error is shown.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            'Export GridViewAlerts
            Call Update(Session("SortField"), Session("SortType"))
            Dim dt As DataTable = Me.GridGroupingControl_WSTMTable.DataSource
            Dim context As HttpContext = HttpContext.Current
            context.Response.Clear()
            Dim intColsCount As Integer = dt.Columns.Count()
            Dim i As Integer
            Dim outstring = New StringBuilder()

            ' The header is one tab-separated line, and the Replace calls relabel columns named
            ' Reading3 to Reading5. They act on the whole text, so a name such as "Reading30"
            ' would become "InletTemp0".
            For i = 0 To intColsCount - 1
                outstring.Append(dt.Columns.Item(i).ToString() & vbTab)
            Next
            outstring.Replace("Reading3", "InletTemp")
            outstring.Replace("Reading4", "OutletTemp")
            outstring.Replace("Reading5", "DeltaTemp")

            context.Response.Write(outstring.ToString())
            context.Response.Write(Environment.NewLine)
            Dim row As DataRow

            For Each row In dt.Rows
                Dim j As Integer
                For j = 0 To intColsCount - 1
                    ' Semicolons are removed from each value, and every value is followed by a
                    ' tab, so each line ends with a trailing tab.
                    context.Response.Write(row(j).ToString().Replace(";", String.Empty) & vbTab)
                Next
                context.Response.Write(Environment.NewLine)
            Next
            ' These headers are set after the body is written, which relies on output still being
            ' buffered, because headers cannot be added once output has been flushed.
            context.Response.ContentType = "text/csv"
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=TableHistory_WSTM.xls")
            context.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message 'System error     
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub
    ''' <summary>
    ''' Each entry reads "DeviceID-Name", and later handlers take the text before the first hyphen
    ''' as the ID: "12-Pump-A" gives "12".
    ''' </summary>
    Private Sub FillNodeList()

        Me.StartNodeID_DropDownList.Items.Clear()
        ' "Select" sits at index 0; the check-box handler starts at index 1 to skip it, and the
        ' other handlers ignore it.
        Me.StartNodeID_DropDownList.Items.Add("Select")

        Dim nodelistitem As String = ""
        Dim select_str As String = ""
        select_str = "SELECT [DeviceID],[Name] FROM [dbo].[DeviceInfo]"
        Try
            Dim dsResult As DataTable = globalObject.GetDBSelectResult(select_str, DataType)
            Dim idx As Integer = 0
            For idx = 0 To dsResult.Rows.Count - 1

                nodelistitem = dsResult.Rows(idx).Item(0) & "-" & dsResult.Rows(idx).Item(1)
                Me.StartNodeID_DropDownList.Items.Add(nodelistitem)

            Next


        Catch ex As Exception
            ' On failure the list holds only "Select".
            ErrorDisplay_Label.Text = globalObject.Error_Message 'System error  
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' The empty override stops the page from throwing when a control is rendered outside a
    ''' server-side form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        ' Verifies that the control is rendered 
    End Sub

    ''' <summary>
    ''' Unlike the dropdown change handler, this handler neither skips IDs already in the list nor
    ''' refreshes the grid.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub


        If (Me.SelectedNodeID_TextBox.Text <> "") Then
            Me.SelectedNodeID_TextBox.Text = Me.SelectedNodeID_TextBox.Text + "," + Me.StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            Me.SelectedNodeID_TextBox.Text = Me.StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub
    Protected Sub AllNodes_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        ' Rebuilds the list from every dropdown entry after "Select": items "Select", "3-A", "7-B"
        ' give "3,7". Unchecking empties the list, and Update then clears the grid.
        If (Me.AllNodes_CheckBox.Checked = True) Then


            Me.SelectedNodeID_TextBox.Text = ""
            Dim i As Integer = 0
            Dim strnodeids As String = ""
            'first item is the text "Select" and the rest in the list is node id
            If (Me.StartNodeID_DropDownList.Items.Count < 2) Then
                Exit Sub
            End If

            strnodeids = Me.StartNodeID_DropDownList.Items(1).Text.Split("-")(0)
            For i = 2 To Me.StartNodeID_DropDownList.Items.Count - 1
                strnodeids = strnodeids + "," + Me.StartNodeID_DropDownList.Items(i).Text.Split("-")(0)
            Next
            Me.SelectedNodeID_TextBox.Text = strnodeids
        Else
            Me.SelectedNodeID_TextBox.Text = ""
        End If
        Call Update("", "")
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' The clicked item's text is a number of days, and the start date is moved to the end date
    ''' minus that many days: with "7" and an end on day 20, the start becomes day 13. Empty text
    ''' gives an offset of 0, and non-numeric text throws in CInt and shows the generic error.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            Dim dLang As String
            Dim iOffSet As Integer = 0
            If (e.Item.Text <> "") Then
                iOffSet = CInt(e.Item.Text)

            End If
            dLang = globalObject.FirstUserLanguage(Request)
            Dim dEnd As DateTime
            Dim dNow As DateTime
            Dim strNow As String = CType(Me.StartDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.BaseEditTextBox).Text
            Dim strEnd As String = CType(Me.EndDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.BaseEditTextBox).Text
            If dLang.Contains("-") Then
                dNow = System.DateTime.Parse(strNow, New CultureInfo(dLang))
            Else
                dNow = System.DateTime.Parse(strNow)
            End If

            If dLang.Contains("-") Then
                dEnd = System.DateTime.Parse(strEnd, New CultureInfo(dLang))

            Else
                dEnd = System.DateTime.Parse(strEnd)
            End If

            ' The DateTime is turned into text in the current culture, and Value is set too so
            ' that both properties of the calendar agree.
            CType(Me.StartDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.BaseEditTextBox).Text = dEnd.AddDays(-iOffSet)
            CType(Me.StartDT_TextBox, Syncfusion.Web.UI.WebControls.Shared.DateTimeTextBox).Value = dEnd.AddDays(-iOffSet)
            ' The comparison uses the start date parsed before the change. When that start was
            ' later than the end, the handler stops; otherwise Page_Load runs, which on a postback
            ' only rereads DataType and clears the error label, so the grid is not requeried.
            If dNow.CompareTo(dEnd) = 1 Then
                Exit Sub
            Else
                Page_Load(sender, e)
            End If

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try


    End Sub
    ''' <summary>
    ''' Adds the chosen ID only if it is not already in the list, then requeries. Contains compares
    ''' whole elements, so with "3,12" picking "1-X" gives "3,12,1".
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged

        If Me.StartNodeID_DropDownList.Text = "Select" Then

            Exit Sub
        End If
        If (Me.SelectedNodeID_TextBox.Text <> "") Then
            If (Me.SelectedNodeID_TextBox.Text.Split(","c).Contains(Me.StartNodeID_DropDownList.Text.Split("-")(0))) Then

                Exit Sub
            Else
                Me.SelectedNodeID_TextBox.Text = Me.SelectedNodeID_TextBox.Text + "," + Me.StartNodeID_DropDownList.Text.Split("-")(0)
            End If
        Else
            Me.SelectedNodeID_TextBox.Text = Me.StartNodeID_DropDownList.Text.Split("-")(0)
        End If
        Call Update("", "")

    End Sub
    ''' <summary>
    ''' Editing the start date by hand removes the highlight from any preset menu item, since the
    ''' window no longer matches it.
    ''' </summary>
    Protected Sub StartDT_TextBox_TextChanged(sender As Object, e As EventArgs) Handles StartDT_TextBox.TextChanged
        Dim item As MenuItem
        For Each item In Me.Menu1.Items
            item.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Runs before Load, so the culture is set before any handler parses dates. The first
    ''' Accept-Language entry, such as "de-DE" or "fr", is passed as both arguments; without one,
    ''' nothing is set here.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim dLang As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            dLang = Request.UserLanguages(0)
        End If
        If dLang <> "" Then
            globalObject.SetCulture(dLang, dLang)

        End If
    End Sub


End Class
