' Lets the user build a comma-separated list of UPS current node IDs and a start/end time window,
' then shows the matching readings in a grouping grid or downloads them as a tab-separated file.
' On the first request Page_Load sets a default window and fills the node dropdown from
' Nodesettings. The dropdown, the Add button and the All Nodes checkbox each write IDs into
' SelectedNodeID_TextBox. Both the Update and Export buttons go through Update, which reads that
' text box and the date controls, queries the readings table and binds the grid; Export then reads
' the grid's DataSource back. Sort values travel between requests in Session.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState

Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Globalization
Imports System.Text
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid

Partial Class AlarmHistory_UPSCurrent
    Inherits Page
    Implements IRequiresSessionState


    ''' <summary>
    ''' Page-level sort fields; the values carried between requests are kept in Session under the
    ''' same names.
    ''' </summary>
    Private SortField As String
    Private SortType As String

#Region "BuiltInObjects"

#End Region


#Region "VariableDeclarations"

    ''' <summary>
    ''' Shared helper used for logging, event log writes, browser language lookup, node list
    ''' parsing, culture setup and the generic error text.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Passed to every Log call so entries carry this source file's name.
    ''' </summary>
    Dim ModuleName As String = "Table_UPSCurrent.aspx.vb"

#End Region

#Region "Functions"

    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        'Updates Reading Changes occuring within settings(i.e. new)
        'that have been changed while the screen is viewed.

        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)

        ' An empty list or a list ending in a comma clears the grid instead of querying; binding
        ' Nothing leaves it with no rows.
        If Not IsNodeIdListValid() Then

            GridGroupingControl_WBCAlarmHistory.DataSource = Nothing
            GridGroupingControl_WBCAlarmHistory.DataBind()
            Exit Sub
        End If
        ' Sort values come from Session, which Page_Load fills on the first request.
        Update(Session("SortField"), Session("SortType"))

        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub
    ''' <summary>
    ''' True only when the text box is non-empty and its last comma piece is non-empty: "12,15"
    ''' passes, "12," splits to {"12",""} and fails, and "" fails.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean
        Dim Nodes As String()


        If SelectedNodeID_TextBox.Text <> "" Then
            Nodes = SelectedNodeID_TextBox.Text.Split(",")
            If Nodes(Nodes.Length - 1) = "" Then
                Return False
            End If
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Joins the node IDs into an IN list, turns the date boxes and hour dropdowns into two bounds,
    ''' runs the query and binds the result to the grid; any failure is logged and replaced by the
    ''' generic error text in the label.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        'Updates Reading Changes occuring within settings(i.e. new)
        'that have been changed while the screen is viewed.
        ''Get Connection String used to connect to the database.

        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        'set-up counter
        Dim Counter As Integer

        'Create string of Start and End date time separated by comma to use in between for query
        Dim StartDateTime As Date
        Dim EndDateTime As Date
        Dim strEndDateTime As String
        Dim SstrCurrentTime As String
        Dim ndslt As List(Of Integer)
        Dim strSQL As String
        Dim Result As String
        Dim strCulture As String
        Dim strStartDateTime As String
        Dim strNewEndDateTime As String


        Try
            strSQL = ""

            If Sortfield1 = "" Then
                Sortfield1 = "NodeID"
            End If

            If SortType = "" Then
                SortType = "ASC"
            End If

            ' An empty list exits before any query, so whatever the grid already holds stays
            ' bound.
            If SelectedNodeID_TextBox.Text = "" Then
                Exit Sub
            End If

            ndslt = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Result = ""

            ' The first ID is assigned directly and later ones are prefixed with a comma, so the
            ' IDs {3,7,9} give "3,7,9" with no leading or trailing comma.
            For Counter = 0 To ndslt.Count - 1
                If Result <> "" Then
                    Result = Result & "," & ndslt(Counter)

                Else
                    Result = ndslt(Counter)
                End If


            Next


            'Get CurrentTime
            SstrCurrentTime = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
            ' The date text is joined with the hour dropdown value, e.g. a date followed by "
            ' 14:00", so each bound falls on a whole hour.
            strEndDateTime = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue

            strCulture = globalObject.FirstUserLanguage(Request)


            ' Culture names with a hyphen, such as "de-DE", are parsed with that culture so
            ' day-first input is read correctly; otherwise the thread's current culture is used.
            If (strCulture.Contains("-")) Then
                StartDateTime = DateTime.Parse(SstrCurrentTime, New CultureInfo(strCulture))
            Else
                StartDateTime = DateTime.Parse(SstrCurrentTime)
            End If


            ' Re-formatting in en-US gives the parameter one fixed month-first text form whatever
            ' language the browser sent.
            strStartDateTime = StartDateTime.ToString(New CultureInfo("en-US"))


            If (strCulture.Contains("-")) Then
                EndDateTime = DateTime.Parse(strEndDateTime, New CultureInfo(strCulture))
            Else
                EndDateTime = DateTime.Parse(strEndDateTime)
            End If

            strNewEndDateTime = EndDateTime.ToString(New CultureInfo("en-US"))


            ' ReadingStatus prefers the upper-limit flag when both flags are set and is blank when
            ' neither is; rows come back by node, newest first, and BETWEEN includes both bounds.
            strSQL = "Select NodeID, TimeStamp,Reading,  Description, CASE When Above_UCL1='TRUE' THEN 'Upper Ctrl Limit' " & _
                    "WHEN Below_LCL1='TRUE' THEN 'Lower Ctrl Limit' else ''end as ReadingStatus from dbo.WTRUPSCurrent_Readings_EngValue  " & _
                    " where NodeID in (" & Result & _
                     ") and  Timestamp between @StartDateTime and @EndDateTime ORDER by NodeID ASC,timestamp DESC"

            Using sqlConnection As New SqlConnection(connectionString)
                sqlConnection.Open()
                Dim sqlCommand As New SqlCommand(strSQL, sqlConnection)
                sqlCommand.Parameters.AddWithValue("@StartDateTime", strStartDateTime)
                sqlCommand.Parameters.AddWithValue("@EndDateTime", strNewEndDateTime)
                Dim objDataReader As SqlDataReader = sqlCommand.ExecuteReader()

                Dim data_table As New DataTable
                ' Load reads the whole result set into memory, so the reader can be closed before
                ' the grid is bound.
                data_table.Load(objDataReader)
                objDataReader.Close()

                'Database tables are loaded in to data_table

                GridGroupingControl_WBCAlarmHistory.DataSource = data_table
                ' Export_Button_Click casts this DataSource back to a DataTable, so it must stay a
                ' DataTable.
                GridGroupingControl_WBCAlarmHistory.DataBind()

                sqlConnection.Close()
            End Using

        Catch ex As Exception
            ' The exception text goes only to the event log and the app log; the user sees
            ' Error_Message.
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            ' do not expose the real exception for security reasons
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub
    ''' <summary>
    ''' Blanks both sort values in Session when this page instance is disposed at the end of a
    ''' request.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' First request only: the start is two hours back and the end one hour ahead, each rounded
        ' down to the hour; at 10:25 the dropdowns get "8:00" and "11:00", and near midnight the
        ' start date falls on the previous day. The hour text must match an existing dropdown
        ' value.
        If Not IsPostBack Then
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_TextBox.Value = Now.AddHours(1).Date
            FillNodeList()
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"
        End If
        ' Cleared on every request so the label shows only an error from the current postback.
        ErrorDisplay_Label.Text = ""

    End Sub


    ''' <summary>
    ''' Re-runs Update so the data is fresh, then writes a header row and one line per row straight
    ''' into the response and ends it.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try
            Update(Session("SortField"), Session("SortType"))

            'Gets the underling data store to the variable DataTable
            Dim data_table As DataTable = CType(GridGroupingControl_WBCAlarmHistory.DataSource, DataTable)

            'Clears all content output from the buffer stream
            Dim response As HttpResponse = HttpContext.Current.Response
            ' Discards page markup already buffered so the download holds only the exported text.
            response.Clear()

            'Gets the number of columns
            Dim total_cols = data_table.Columns.Count
            Dim content As New StringBuilder


            'Appends the column names from the DataTable
            'to a new line in content with a tab deliminator
            'putting each value inbetween a tab
            'then prints out the column names
            Dim j As Integer = 0
            For j = 0 To total_cols - 1
                content.Append(data_table.Columns(j).ToString + vbTab)
            Next
            ' Header text is renamed by plain string replacement after all names have been
            ' appended.
            content.Replace("Reading", "Bank Current(A)")

            'Adding the Row Separator
            response.Write(content.ToString)
            response.Write(Environment.NewLine)
            'Moves the Identity to the next output line
            'Writes Tab Deliniated Data

            'write each row
            For Each dr As DataRow In data_table.Rows
                Dim i As Integer = 0
                While (i <= total_cols - 1)
                    ' Semicolons are stripped from each value and every value is followed by a
                    ' tab, so each line ends with a trailing tab.
                    response.Write(dr(i).ToString.Replace(";", String.Empty) + vbTab)
                    i = (i + 1)
                End While
                response.Write(Environment.NewLine)
            Next

            ' The attachment header with an .xls name makes the browser offer the tab-separated
            ' text as a file.
            response.ContentType = "text/csv"
            'forces the brower to ask the user if they wan't to open it
            'or save it
            response.AppendHeader("Content-Disposition", "attachment; filename=UPSCurrentTableHistory.xls")
            ' Response.End aborts the thread; ThreadAbortException is raised again after its catch
            ' block, so the exit log line below runs only after another exception was caught.
            response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            ' do not expose the real exception for security reasons
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Resets the dropdown to the "Select" placeholder and adds one "ID-description" entry per UPS
    ''' node measured in amps; with no rows, only the placeholder remains.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim strSQL As String = ""


        Dim nodeStr As String
        nodeStr = ""
        strSQL = "SELECT [NodeID],[description] FROM [dbo].[Nodesettings] where DeviceType='UPS' and Units='A'"
        'Open a SqlConnection
        Using sqlConnection As New SqlConnection(connectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(strSQL, sqlConnection)
            Dim objDataReader As SqlDataReader = sqlCommand.ExecuteReader()
            If Not objDataReader.HasRows Then
                Exit Sub
            Else
                While objDataReader.Read()
                    ' Other handlers recover the ID with Split("-")(0), so "12-UPS A" yields "12";
                    ' the ID is the text before the first hyphen.
                    nodeStr = objDataReader(0) & "-" & objDataReader(1)
                    StartNodeID_DropDownList.Items.Add(nodeStr)
                    If nodeStr.Contains("BAT") Then
                        StartNodeID_DropDownList.Items.Add(nodeStr)
                    End If
                End While
            End If

            sqlConnection.Close()
        End Using

    End Sub
    ''' <summary>
    ''' The empty override skips the base check that a server control is rendered inside a server
    ''' form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        ' Verifies that the control is rendered 
    End Sub
    ''' <summary>
    ''' Appends the selected ID with a comma separator; unlike the SelectedIndexChanged handler, it
    ''' does no duplicate check.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If SelectedNodeID_TextBox.Text <> "" Then

            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)

        End If
    End Sub

    ''' <summary>
    ''' Checking rebuilds the list from every dropdown item after the placeholder at index 0,
    ''' skipping items named "Select": "Select","3-A","7-B" gives "3,7". With only the placeholder
    ''' present, the box is cleared and nothing is added. Unchecking clears the list.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        Dim i As Integer
        Dim nodeStr As String
        If AllNodes_CheckBox.Checked = True Then
            If StartNodeID_DropDownList.Items.Count() < 1 Then
                Exit Sub
            End If
            SelectedNodeID_TextBox.Text = ""
            nodeStr = ""
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            Else
                nodeStr = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)
            End If
            For i = 2 To StartNodeID_DropDownList.Items.Count - 1
                If StartNodeID_DropDownList.Items(i).Text = "Select" Then
                    Continue For
                Else
                    nodeStr = nodeStr & "," & StartNodeID_DropDownList.Items(i).Text.Split("-")(0)
                End If

            Next

            SelectedNodeID_TextBox.Text = nodeStr
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Each menu item's text is a day count: the start date becomes the end date minus that many
    ''' days, so "7" puts the start a week before the end and empty text gives 0, start equal to
    ''' end. Non-numeric text fails the conversion and lands in the Catch.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            Dim EndDateTime As Date
            Dim SdateTime As String
            Dim EdateTime As String
            Dim numOfDay As Integer
            Dim strCulture As String
            Dim startdate As Date

            numOfDay = 0
            If e.Item.Text <> "" Then
                numOfDay = e.Item.Text
            End If

            strCulture = globalObject.FirstUserLanguage(Request)
            SdateTime = StartDT_TextBox.Text

            EdateTime = EndDT_TextBox.Text


            If (strCulture.Contains("-")) Then
                startdate = DateTime.Parse(SdateTime, New CultureInfo(strCulture))
            Else
                startdate = DateTime.Parse(SdateTime)
            End If




            If (strCulture.Contains("-")) Then
                EndDateTime = DateTime.Parse(EdateTime, New CultureInfo(strCulture))
            Else
                EndDateTime = DateTime.Parse(EdateTime)
            End If
            ' Both Text and Value are set so the date control shows and posts the new date.
            StartDT_TextBox.Text = EndDateTime.AddDays(-numOfDay)
            StartDT_TextBox.Value = EndDateTime.AddDays(-numOfDay)

            ' Compares the start as it was before the change with the end; when it was not later,
            ' Page_Load is called, which on a postback only clears the error label.
            If startdate.CompareTo(EndDateTime) = 1 Then

            Else

                Page_Load(sender, e)

            End If
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            ' do not expose the real exception for security reasons
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Choosing a real node appends its ID, unless the placeholder is selected or the ID is already
    ''' listed.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text <> "Select" Then
            If SelectedNodeID_TextBox.Text <> "" Then
                ' The add is skipped when the ID is already one of the list's IDs.
                If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-")(0)) Then
                    Exit Sub
                End If
                SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
            Else
                SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Editing the start date deselects every day-range menu item, since the range no longer
    ''' matches a shortcut.
    ''' </summary>
    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_TextBox.TextChanged
        Dim mnuItm As MenuItem
        For Each mnuItm In Menu1.Items
            mnuItm.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' The browser's first language is applied before controls load so date parsing and display
    ''' follow it; an empty value keeps the default culture.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()

        ' Get the language from the browser
        Dim lang As String = globalObject.FirstUserLanguage(Request)

        If lang <> "" Then

            ' and set the controls being used to that language
            globalObject.SetCulture(lang, lang)


        End If
    End Sub

    ''' <summary>
    ''' Every data cell is centered; Handled = True tells the grid the style has already been
    ''' supplied.
    ''' </summary>
    Protected Sub GridGroupingControl_UPSCurrentTable_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WBCAlarmHistory.QueryCellStyleInfo
        If e.TableCellIdentity.TableCellType = GridTableCellType.DataCell Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub
#End Region


End Class
