' Lists alarm readings (rows flagged above the upper or below the lower control limit) for a
' chosen set of nodes and a time window, in a grouping grid, and can send them as a tab-separated
' download. On the first request the node drop-down is filled from the node settings table and the
' start and end pickers default to the surrounding hours. Node choices build up as a
' comma-separated ID list in SelectedNodeID_TextBox, fed by the drop-down, the add button and the
' all-nodes checkbox. Update reads that list and the date pickers, queries the database and binds
' the grid, and Export runs Update again and streams the bound DataTable. Sort values travel
' through session, but the query itself orders by timestamp, newest first.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Globalization
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Web.UI.WebControls.Shared
Partial Class AlarmHistory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used by every handler for logging, culture lookup, node-list parsing and the user-facing
    ''' error text.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim SortField As String
    Dim SortType As String
    Dim ModuleName As String = "AlarmHistory.aspx.vb"
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

    End Sub
    ''' <summary>
    ''' Runs on every request, before any button or change handler of a postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        ' Defaults are set only on the first request, so the user's picks survive postbacks.
        If Not IsPostBack Then
            FillNodeList()
            ' The value has no leading zero ("9:00", "14:00") and must match an item of the list.
            ' At 14:35 the start becomes 12:00 today and the end 15:00; at 00:30 the start is
            ' 22:00 on the previous day, because the hour and the date both come from the shifted
            ' time.
            StartTime_DropDownList.SelectedValue = Date.Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Date.Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = Date.Now.AddHours(1).Hour & ":00"
            EndDT_TextBox.Value = Date.Now.AddHours(1).Date

        End If


        ' Reset on every request, so the handlers that run after Page_Load always read NodeID and
        ' ASC.
        Session.Item("SortField") = "NodeID"
        Session.Item("SortType") = "ASC"

        ' Cleared each request so an error shown earlier doesn't carry over.
        ErrorDisplay_Label.Text = ""
    End Sub
    ''' <summary>
    ''' Fills the drop-down with a "Select" placeholder at index 0, then one "NodeID-description"
    ''' item per matching node. Other handlers take the text before the first "-" as the node ID.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim NodeID As String
        Dim dbQuery As String = ""
        NodeID = ""
        dbQuery = "SELECT [NodeID],[description] FROM [dbo].[Nodesettings]  where (DeviceDetail='TALVITRA') or (DeviceDetail='WTR')"

        Using dbconn As New SqlConnection(connectionString)
            dbconn.Open()
            Dim cmd As New SqlCommand(dbQuery, dbconn)
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            ' With no rows only the placeholder remains; leaving the Using block still closes the
            ' connection.
            If Not reader.HasRows Then Return
            While reader.Read()
                NodeID = reader.Item(0) & "-" & reader.Item(1)
                StartNodeID_DropDownList.Items.Add(NodeID)
            End While
            dbconn.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Empties the grid when the selected list is empty or ends in a comma; otherwise runs the
    ''' query.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        If Me.IsNodeIdListValid = False Then
            GridGroupingControl_TALVITRAAlarmHistory.DataSource = Nothing
            GridGroupingControl_TALVITRAAlarmHistory.DataBind()
        Else
            Update(Session.Item("SortField"), Session.Item("SortType"))
            globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        End If
    End Sub
    ''' <summary>
    ''' Splits the list on commas and looks only at the last element: "3,7," gives {"3","7",""} and
    ''' returns False, "3,7" returns True, and an empty text returns False.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean

        Dim NodeIDArray As String()


        If Me.SelectedNodeID_TextBox.Text <> "" Then

            NodeIDArray = Me.SelectedNodeID_TextBox.Text.Split(",")

            If NodeIDArray(NodeIDArray.Length - 1) = "" Then
                Return False
            Else
                Return True
            End If
        Else

            Return False

        End If

    End Function
    ''' <summary>
    ''' Clears the session sort values when the page object is disposed; Page_Load sets them again
    ''' on the next request.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Session.Item("SortField") = ""
        Session.Item("SortType") = ""

    End Sub
    ''' <summary>
    ''' Builds the node list and the time window from the controls, runs the alarm query and binds
    ''' the result to the grid. Any failure (unparsable date text, database error) is logged and the
    ''' generic error text is shown.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)


        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim i As Integer
        Dim Enddate As DateTime
        Dim Startdate As DateTime
        Dim enddt As String
        Dim CurrentLanguage As String
        Dim NodeArray As List(Of Integer)
        Dim sSQLQuery As String
        sSQLQuery = ""
        Dim strstartdate As String
        Dim strenddate As String

        Try
            If Sortfield1 = "" Then
                Sortfield1 = "NodeID"
            End If
            If SortType = "" Then
                SortType = "ASC"
            End If
            ' No nodes selected: the grid is emptied and no query runs.
            If SelectedNodeID_TextBox.Text = "" Then
                GridGroupingControl_TALVITRAAlarmHistory.DataSource = Nothing
                GridGroupingControl_TALVITRAAlarmHistory.DataBind()
                Exit Sub
            End If

            ' The helper turns the text into integers, which are joined back into a comma list for
            ' the IN clause, e.g. text "12,5" gives "12,5".
            NodeArray = globalObject.GetNodeList(Me.SelectedNodeID_TextBox.Text)
            Dim Allnode = ""
            For i = 0 To NodeArray.Count - 1
                If Allnode <> "" Then
                    Allnode = Allnode & "," & NodeArray(i)
                Else
                    Allnode = NodeArray(i)
                End If
            Next


            ' Date text, a space, then the hour value such as "14:00".
            Dim sdate = Me.StartDT_TextBox.Text & " " & Me.StartTime_DropDownList.SelectedValue
            enddt = Me.EndDT_TextBox.Text & " " & Me.EndTime_DropDownList.SelectedValue


            CurrentLanguage = globalObject.FirstUserLanguage(Request)
            ' A language with a region part (as in "de-DE") is parsed with that culture; a bare
            ' language falls back to the current thread culture set in InitializeCulture.
            If CurrentLanguage.Contains("-") Then
                Startdate = DateTime.Parse(sdate, New System.Globalization.CultureInfo(CurrentLanguage))
            Else
                Startdate = DateTime.Parse(sdate)
            End If

            ' Re-formatted as en-US text (month/day/year, 12-hour clock) and passed as a string
            ' parameter.
            strstartdate = Startdate.ToString(New System.Globalization.CultureInfo("en-US"))
            If CurrentLanguage.Contains("-") Then
                Enddate = DateTime.Parse(enddt, New System.Globalization.CultureInfo(CurrentLanguage))
            Else
                Enddate = DateTime.Parse(enddt)
            End If

            strenddate = Enddate.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Readings are joined to node settings and to status rows of the same node at the
            ' exact same timestamp, so a reading without such a status row drops out. BETWEEN
            ' includes both ends. The cast keeps two decimals and at most four integer digits.
            sSQLQuery = "SELECT dbo.[Readings_EngValue].[Timestamp], dbo.[Readings_EngValue].[NodeID], dbo.[Nodesettings].[description], " & _
                        " dbo.[Nodesettings].[MinValue], dbo.[Nodesettings].[MaxValue],dbo.[Nodesettings].[LCL], dbo.[Nodesettings].[UCL], CAST (dbo.[Readings_EngValue].[Reading] as DEC(6,2)) AS Reading, " & _
                        " dbo.[Nodesettings].[Units], [Above UCL] AS Above_UCL, [Below LCL] AS Below_LCL, NSH.BatteryStatus " & _
                        " FROM [Readings_EngValue] INNER JOIN " & _
                        " dbo.NodeSettings ON dbo.[Readings_EngValue].NodeID = dbo.NodeSettings.NodeID " & _
                        " JOIN Node_Status_and_Health NSH on NSH.NodeID = dbo.[Readings_EngValue].NodeID " & _
                        "and NSH.Timestamp = dbo.[Readings_EngValue].Timestamp " & _
                        "WHERE (([Above UCL] = 'TRUE') or([Below LCL] = 'TRUE')) and " & _
                        " dbo.[Readings_EngValue].NodeID in (" & Allnode & ") and " & _
                        " dbo.[Readings_EngValue].Timestamp between @StartDate and @EndDate " & _
                        "order by dbo.[Readings_EngValue].[timestamp] DESC "

            ' The whole result is loaded into a DataTable, which Export later reads back from the
            ' grid's DataSource.
            Using dbconn As New SqlConnection(connectionString)
                dbconn.Open()
                Dim cmd As New SqlCommand(sSQLQuery, dbconn)
                cmd.Parameters.AddWithValue("@StartDate", strstartdate)
                cmd.Parameters.AddWithValue("@EndDate", strenddate)
                Dim myReader As SqlDataReader = cmd.ExecuteReader()
                Dim dt As New DataTable()
                dt.Load(myReader)
                myReader.Close()
                GridGroupingControl_TALVITRAAlarmHistory.DataSource = dt
                GridGroupingControl_TALVITRAAlarmHistory.DataBind()
                dbconn.Close()
            End Using
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", "AlarmHistory.aspx.vb")
            ErrorDisplay_Label.Text = globalObject.Error_Message

        End Try


    End Sub
    ''' <summary>
    ''' Rebuilds the data through Update, then replaces the page output with a tab-separated text:
    ''' one header line of column names, then one line per row.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try
            Update(Session.Item("SortField"), Session.Item("SortType"))
            ' With an empty node list Update sets the source to Nothing, so dt is Nothing and the
            ' general handler below reports the error.
            Dim dt As DataTable = DirectCast(GridGroupingControl_TALVITRAAlarmHistory.DataSource, DataTable)
            Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
            ' Discards the page markup buffered so far, so only the table reaches the browser.
            context.Response.Clear()
            '--For Column value extraction
            Dim iColumnCount As Integer = dt.Columns.Count
            For i As Integer = 0 To iColumnCount - 1
                context.Response.Write(dt.Columns(i).ToString & vbTab)
            Next
            context.Response.Write(Environment.NewLine)
            For Each row As DataRow In dt.Rows
                For j As Integer = 0 To iColumnCount - 1
                    ' Semicolons are stripped from each value; each value, the last included, is
                    ' followed by a tab.
                    context.Response.Write(row(j).ToString().Replace(";", String.Empty) + vbTab)
                Next


                context.Response.Write(Environment.NewLine)
            Next
            context.Response.ContentType = "text/csv"
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=AlarmTableHistory_TALVITRA.xls")
            context.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        ' Reached only when the export fails, since the abort raised by Response.End is raised
        ' again at the end of its catch block.
        globalObject.Log("exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub
    ''' <summary>
    ''' Left empty so rendering controls outside a server form raises no error.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub

        If Me.SelectedNodeID_TextBox.Text <> "" Then
            ' Appends the ID part of the chosen item without a duplicate check: "3" plus item
            ' "7-B" gives "3,7".
            Me.SelectedNodeID_TextBox.Text = Me.SelectedNodeID_TextBox.Text & "," & Me.StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            Me.SelectedNodeID_TextBox.Text = Me.StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub

    ''' <summary>
    ''' Checked: replaces the list with every node ID in the drop-down and shows them; unchecked:
    ''' clears the list and the grid.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        Dim AllNodes As String
        If Me.AllNodes_CheckBox.Checked = True Then
            ' Only the placeholder is present, so there is nothing to select.
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Return
            End If

            Me.SelectedNodeID_TextBox.Text = ""
            AllNodes = ""
            Dim str As String
            ' Index 0 is the placeholder, so the list starts from item 1: items "Select", "3-A",
            ' "7-B" give "3,7".
            AllNodes = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)
            Dim indx As Integer
            For indx = 2 To StartNodeID_DropDownList.Items.Count - 1
                str = StartNodeID_DropDownList.Items(indx).Text
                If (str <> "Select") Then
                    AllNodes = AllNodes & "," & StartNodeID_DropDownList.Items(indx).Text.Split("-")(0)
                End If

            Next
            Me.SelectedNodeID_TextBox.Text = AllNodes
        Else
            Me.SelectedNodeID_TextBox.Text = ""
        End If
        ' If the text box was just cleared, Update empties the grid.
        Update("", "")
    End Sub

    ''' <summary>
    ''' The clicked item's text is a day count; the start date is set to the end date minus that
    ''' many days. Text that isn't a number makes the conversion throw and the error text is shown.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Dim Enddate As DateTime
        Dim Startdate As DateTime
        Dim startdt As String
        Dim enddt As String
        Dim numOfDay As Integer

        Dim culture As String
        Try
            numOfDay = 0
            If e.Item.Text <> "" Then numOfDay = e.Item.Text
            culture = globalObject.FirstUserLanguage(Request)
            startdt = StartDT_TextBox.Text
            enddt = EndDT_TextBox.Text
            If culture.Contains("-") Then
                Startdate = DateTime.Parse(startdt, New System.Globalization.CultureInfo(culture))
            Else
                Startdate = DateTime.Parse(startdt)
            End If

            If culture.Contains("-") Then
                Enddate = DateTime.Parse(enddt, New System.Globalization.CultureInfo(culture))
            Else
                Enddate = DateTime.Parse(enddt)
            End If

            ' The Date is turned into text under the current culture; both Text and Value are set.
            StartDT_TextBox.Text = Enddate.AddDays(-numOfDay)

            StartDT_TextBox.Value = Enddate.AddDays(-numOfDay)

            ' CompareTo returns 1 when the previously entered start was after the end; in that
            ' case nothing else happens, otherwise Page_Load is run again, which on a postback
            ' only resets the sort values and the error label.
            If Startdate.CompareTo(Enddate) = 1 Then
            Else
                Page_Load(sender, e)
            End If
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the chosen node's ID unless it is already in the list: with "3,7", choosing "7-B"
    ''' leaves the text unchanged.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub

        If Me.SelectedNodeID_TextBox.Text <> "" Then
            If Me.SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-")(0)) Then Exit Sub

            Me.SelectedNodeID_TextBox.Text = Me.SelectedNodeID_TextBox.Text & "," & Me.StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            Me.SelectedNodeID_TextBox.Text = Me.StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub
    ''' <summary>
    ''' Editing the start date by hand clears the highlighted day-range menu item.
    ''' </summary>
    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_TextBox.TextChanged
        For Each Mitem As MenuItem In Menu1.Items
            Mitem.Selected = False
        Next
    End Sub
    ''' <summary>
    ''' Runs before the controls load, so the first browser language sets the culture that date
    ''' parsing and display use; an empty language keeps the defaults.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim Language As String
        Language = globalObject.FirstUserLanguage(Request)
        If Language <> "" Then
            globalObject.SetCulture(Language, Language)
        End If
    End Sub


    ''' <summary>
    ''' Header cells are left-aligned, and Handled stops the grid from applying its own style to
    ''' them.
    ''' </summary>
    Protected Sub GridGroupingControl_TALVITRAAlarmHistory_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_TALVITRAAlarmHistory.QueryCellStyleInfo
        If e.TableCellIdentity.TableCellType = GridTableCellType.Header Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Left

            e.Handled = True
        End If
    End Sub
End Class
