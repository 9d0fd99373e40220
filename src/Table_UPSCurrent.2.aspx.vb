' Shows current readings for selected UPS nodes over a chosen date-time window, either in a
' Syncfusion grouping grid or as a tab-separated download. On the first request, Page_Load sets a
' default window and fills the node drop-down. After that, the drop-down, the add button and the
' all-nodes check box build a comma-separated node list in a text box. Update turns that list and
' the window into one query and binds the result to the grid. Export calls Update first and then
' reads the grid's data source back as a DataTable. The DataType query-string value is read on
' every request and passed with each database query.
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class Table_UPSCurrent
    Inherits System.Web.UI.Page


    Private SortField As String
    Private SortType As String
    ''' <summary>
    ''' A new helper is created with each page instance, so nothing held in it survives between
    ''' requests.
    ''' </summary>
    Dim globalObject As CGlobal = New CGlobal
    Dim ModuleName As String = "Table_UPSCurrent.aspx.vb"
    ''' <summary>
    ''' Read when the page object is constructed, which happens on every request.
    ''' </summary>
    Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Stays empty unless the query string supplies a value; Page_Load sets it before any control
    ''' event handler runs.
    ''' </summary>
    Dim DataType As String = ""

    '''****************************************************************
    ''' <summary>
    ''' OnClick routine for the update botton on the screen, It updates the data table
    ''' for the current dates and siets
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Uses the SortField and SortType values stored in the session
    ''' for the database update.</remarks>
    '''****************************************************************
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        ' An unusable list clears the grid instead of leaving rows from an earlier search on
        ' screen.
        If IsNodeIdListValid() = False Then
            GridGroupingControl_UPSCurrentTable.DataSource = Nothing
            GridGroupingControl_UPSCurrentTable.DataBind()
            Exit Sub
        End If
        ' Session values arrive as Object and are converted to String; an expired or blank key
        ' compares equal to "" in Visual Basic, so Update falls back to its defaults.
        Update(Session("SortField"), Session("SortType"))
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Not permit to add "," on node list texbox
    ''' If invalid do not update.
    ''' </summary>
    ''' <returns>Boolean </returns>
    ''' <remarks></remarks>
    Private Function IsNodeIdListValid() As Boolean
        If SelectedNodeID_TextBox.Text <> "" Then
            ' A trailing comma leaves an empty last element, e.g. "12,15," splits into "12", "15"
            ' and "", so the list is rejected.
            Dim words() As String = SelectedNodeID_TextBox.Text.Split(",")
            If words(words.Length - 1) = "" Then
                Return False
            End If
        End If
        ' An empty box is rejected too, since there is nothing to query.
        If SelectedNodeID_TextBox.Text = "" Then
            Return False
        End If
        Return True
    End Function


    '''****************************************************************
    ''' <summary>
    ''' Update the fields like starttime, endtime and node id for retrieving the diagnostic data
    ''' </summary>
    ''' <param name="sortfield1">STRING, holds the field to be sorted</param>
    ''' <param name="sorttype1">STRING, holds the order to sort(ASC/DSC)</param>
    ''' <remarks></remarks>
    '''****************************************************************
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)

        Try
            Dim Query As String = ""

            ' Visual Basic treats Nothing as equal to "", so a missing session value also gets the
            ' NodeID default.
            If Sortfield1 = "" Then
                Sortfield1 = "NodeID"
            End If

            If SortType = "" Then
                SortType = "ASC"
            End If

            ' With no nodes selected, the grid is emptied and no query is sent.
            If SelectedNodeID_TextBox.Text = "" Then
                GridGroupingControl_UPSCurrentTable.DataSource = Nothing
                GridGroupingControl_UPSCurrentTable.DataBind()
                Exit Sub
            End If

            ' The list is rebuilt from the parsed integers rather than copied from the raw text.
            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim NodeID As String = ""

            ' Joins the integers with commas, e.g. 3, 7 and 9 become "3,7,9" for the IN clause.
            For i As Integer = 0 To NodeIDList.Count - 1
                If NodeID <> "" Then
                    NodeID = NodeID & "," & NodeIDList(i)
                Else
                    NodeID = NodeIDList(i)
                End If
            Next

            ' Combines the date text and the drop-down hour, e.g. a date followed by " 14:00".
            Dim Selectedstart As String = StartDT_TextBox.Text + " " + StartTime_DropDownList.SelectedValue
            Dim SelectedEnd As String = EndDT_TextBox.Text + " " + EndTime_DropDownList.SelectedValue
            Dim language As String = globalObject.FirstUserLanguage(Request)

            Dim SelectedstartTime As Date
            ' A tag with a region part, such as "fr-FR", is parsed with that culture; otherwise
            ' the thread culture set in InitializeCulture applies. Text that cannot be parsed
            ' throws and is handled by the catch below.
            If language.Contains("-") Then
                SelectedstartTime = Date.Parse(Selectedstart, New System.Globalization.CultureInfo(language))
            Else
                SelectedstartTime = Date.Parse(Selectedstart)
            End If

            ' Re-formatted in en-US so the query text always has month-first dates, whatever
            ' culture the user entered them in.
            Dim startTimeConverted As String = SelectedstartTime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim SelectedendTime As Date
            If language.Contains("-") Then
                SelectedendTime = Date.Parse(SelectedEnd, New System.Globalization.CultureInfo(language))
            Else
                SelectedendTime = Date.Parse(SelectedEnd)

            End If
            Dim endTimeConverted As String = SelectedendTime.ToString(New System.Globalization.CultureInfo("en-US"))
            ' Rows come grouped by node in ascending order, with the newest timestamp first within
            ' each node.
            Query = "Select NodeID, TimeStamp,Reading, " + _
                                            " Description from dbo.WTRUPSCurrent_Readings_EngValue  " + _
                                            " where NodeID in (" + NodeID + ")" + _
                                            " and  Timestamp between '" + startTimeConverted + "'" + _
                                            " and '" + endTimeConverted + _
            "' ORDER by NodeID ASC,timestamp DESC"
            Dim dt As DataTable = globalObject.GetDBSelectResult(Query, DataType)
            GridGroupingControl_UPSCurrentTable.DataSource = dt
            GridGroupingControl_UPSCurrentTable.DataBind()
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub


    '''****************************************************************
    ''' <summary>
    ''' Page disposed is called when the page is navigated away from, this routine
    ''' clears all the session variables stored for this page
    ''' </summary>
    ''' <param name="sender">OBJECT</param>
    ''' <param name="e">System.EventArgs</param>
    ''' <remarks></remarks>
    '''****************************************************************
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' The page object is disposed at the end of each request, so after any request these keys
        ' hold "" and later postbacks rely on the defaults in Update.
        Session("SortField") = ""
        Session("SortType") = ""

    End Sub

    '''****************************************************************
    ''' <summary>
    ''' On loading this page this routine gets called, it sets the date and time to the 
    ''' pickup checkbox, fills the node list and stores the sorting information
    ''' (NodeID, ASC) in session variables.
    ''' </summary>
    ''' <param name="sender">OBJECT</param>
    ''' <param name="e">System.EventArgs</param>
    ''' <remarks></remarks>
    '''****************************************************************
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Read on postbacks as well, because the field starts empty with each new page instance.
        If Request.QueryString("DataType") IsNot Nothing Then
            DataType = Request.QueryString("DataType")
        End If
        If Not IsPostBack Then
            ' Starts two hours back. CStr gives the hour without a leading zero, e.g. "9:00". At
            ' 01:30 both the hour (23) and the date come from the same shifted time, so the start
            ' falls on the previous day.
            StartTime_DropDownList.SelectedValue = CStr(Now.AddHours(-2).Hour) + ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date

            ' Ends one hour ahead; at 23:30 this becomes "0:00" on the next day.
            EndTime_DropDownList.SelectedValue = CStr(Now.AddHours(1).Hour) + ":00"
            EndDT_TextBox.Value = Now.AddHours(1).Date
            FillNodeList()
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"
        End If
        ' Cleared before the event handlers run, so only an error from this request is shown.
        ErrorDisplay_Label.Text = ""

    End Sub

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            ' Rebinds first so the export matches the current node list and window.
            Update(Session("SortField"), Session("SortType"))

            ' If Update did not bind a table, e.g. when the node box is empty, this is Nothing and
            ' the next lines throw into the general handler.
            Dim TableObject As DataTable = GridGroupingControl_UPSCurrentTable.DataSource
            Dim context As HttpContext = HttpContext.Current
            ' Discards any output already buffered for the page, so the response holds only the
            ' table.
            context.Response.Clear()
            Dim ColumnCount As Integer = TableObject.Columns.Count

            Dim columns As New StringBuilder

            For i As Integer = 0 To ColumnCount - 1
                ' Each column name is followed by a tab, including the last one.
                columns.Append(TableObject.Columns(i).ToString + vbTab)
            Next
            ' Renames the reading column only in the header line; the data values are unchanged.
            columns.Replace("Reading", "Bank Current(A)")
            context.Response.Write(columns.ToString)
            context.Response.Write(System.Environment.NewLine)
            For Each rows As DataRow In TableObject.Rows
                For i As Integer = 0 To ColumnCount - 1
                    ' Semicolons are removed from every value before it is written.
                    context.Response.Write(rows(i).ToString.Replace(";", String.Empty) + vbTab)
                Next
                context.Response.Write(System.Environment.NewLine)
            Next
            context.Response.ContentType = "text/csv"
            ' Sent as an attachment, so the browser offers a download instead of showing the data
            ' in the page.
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=UPSCurrentTableHistory.xls")
            context.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        ' Reached only when the export fails, because the thread abort from Response.End is raised
        ' again after its catch block ends.
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub


    Private Sub FillNodeList()
        ' Index 0 always holds the "Select" placeholder, which the all-nodes handler skips by
        ' starting at index 1.
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        Dim query As String = ""
        Dim Item As String = ""
        query = "SELECT [NodeID],[description] FROM [dbo].[Nodesettings] where DeviceType='UPS' and Units='A'"

        Try
            Dim dt As DataTable = globalObject.GetDBSelectResult(query, DataType)
            Dim i As Integer = 0
            For i = 0 To dt.Rows.Count - 1
                ' Each entry reads "NodeID-description", e.g. "12-Main UPS"; other handlers take
                ' the text before the first "-" as the node id.
                Item = dt.Rows(i)(0) & "-" & dt.Rows(i)(1)
                StartNodeID_DropDownList.Items.Add(Item)
            Next

        Catch ex As Exception
            ' After a failure the list keeps the placeholder and any rows added before the error.
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' The empty body skips the base check that a control is rendered inside a server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If SelectedNodeID_TextBox.Text <> "" Then
            ' Appends without a duplicate check, e.g. "3" plus "7-Bank" gives "3,7".
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub

    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        If AllNodes_CheckBox.Checked = True Then
            ' A list with no items at all leaves the node box unchanged.
            If StartNodeID_DropDownList.Items.Count() < 1 Then
                Exit Sub
            End If
            SelectedNodeID_TextBox.Text = ""
            Dim i As Integer
            Dim NodeID As String = ""
            ' With only the placeholder present, the node box stays cleared.
            If StartNodeID_DropDownList.Items.Count() < 2 Then
                Exit Sub
            End If
            ' Item 1 is the first real node, and the loop continues from item 2, e.g. items
            ' "Select", "3-A", "7-B" give "3,7".
            NodeID = StartNodeID_DropDownList.Items.Item(1).Text.Split("-")(0)
            For i = 2 To StartNodeID_DropDownList.Items.Count() - 1
                If StartNodeID_DropDownList.Items.Item(i).Text = "Select" Then
                    Continue For
                End If
                NodeID = NodeID + "," + StartNodeID_DropDownList.Items.Item(i).Text.Split("-")(0)
            Next

            SelectedNodeID_TextBox.Text = NodeID
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        ' Passing empty sort values lets Update use its defaults. Unchecking leaves the box empty,
        ' so Update clears the grid.
        Update("", "")
    End Sub

    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try

            Dim Days As Integer = 0

            If e.Item.Text <> "" Then
                ' Menu text such as "7" is converted to a day count; non-numeric text throws and
                ' ends up in the catch below.
                Days = e.Item.Text
            End If

            Dim language As String = globalObject.FirstUserLanguage(Request)

            Dim StartTime As Date
            Dim EndTime As Date
            Dim start As String = StartDT_TextBox.Text
            Dim endtexte As String = EndDT_TextBox.Text
            If language.Contains("-") Then
                StartTime = Date.Parse(start, New System.Globalization.CultureInfo(language))
            Else
                StartTime = Date.Parse(start)
            End If


            If language.Contains("-") Then
                EndTime = Date.Parse(endtexte, New System.Globalization.CultureInfo(language))
            Else
                EndTime = Date.Parse(endtexte)
            End If


            ' Moves the start to the end date minus the chosen days, e.g. "7" puts it seven days
            ' before the end. Both Text and Value are set so the control shows the new date.
            StartDT_TextBox.Text = EndTime.AddDays(-Days)
            StartDT_TextBox.Value = EndTime.AddDays(-Days)

            ' Compares the start as it was before this change. Page_Load runs again only if that
            ' start was not later than the end; on a postback this just re-reads DataType and
            ' clears the error label.
            If StartTime.CompareTo(EndTime) = 1 Then
            Else
                Page_Load(sender, e)
            End If
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' If click node in dropdownlist it is added in to nodelist)
    ''' If StartNodeID_DropDownList has "select" Or selected node already 
    ''' added to nodelist, Exit function.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If (StartNodeID_DropDownList.Text = "Select") Then
            Exit Sub
        End If
        If SelectedNodeID_TextBox.Text <> "" Then
            If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-")(0)) Then
                Exit Sub
            End If
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
        Exit Sub
    End Sub


    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_TextBox.TextChanged
        Dim mi As MenuItem
        ' Once the user types a start date, no preset range stays marked as selected.
        For Each mi In Menu1.Items
            mi.Selected = False
        Next
    End Sub


    Protected Overrides Sub InitializeCulture()
        ' The base call runs before the culture is set from the user's language. An empty language
        ' leaves the default culture in place for later date parsing.
        MyBase.InitializeCulture()
        Dim language As String = globalObject.FirstUserLanguage(Request)
        If language <> "" Then
            globalObject.SetCulture(language, language)
        End If
    End Sub

    Protected Sub GridGroupingControl_UPSCurrentTable_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_UPSCurrentTable.QueryCellStyleInfo
        ' Only covered cells are right-aligned; all other cell types keep their default style.
        If (e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.CoveredCell) Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Right
            e.Handled = True
        End If
    End Sub
End Class
