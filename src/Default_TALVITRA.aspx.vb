' Code-behind for a TALVITRA readings page. Each request loads node metadata from the database and
' two limits from the registry, then records which nodes had only one distinct nonzero reading in
' the last two days. It also colours the alarm button from battery and excursion queries, and grid
' defaults are set only on the first request. The grid's cell-style event colours each row by a
' fixed status order and formats the Reading cell by node type or value span. It relies on
' NodeList, NodeSampleIntervalCount and BatteryVoltageTripLimit having been filled by Page_Load
' earlier in the same request. The export button sends the grid's DataTable as a tab-separated
' attachment.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Drawing
Imports System.Web
Imports System.Web.Configuration
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Web.UI.WebControls.RadioButtonList
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports System.Data.SqlClient
Imports System.String
Imports System.Security.Principal
Imports System.Threading.Thread
Imports System.Text

Partial Class Default_TALVITRA
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper used here for logging, event-log writes, node lists from the database,
    ''' per-node sample rates and the device list.
    ''' </summary>
    Dim globalObject As New CGlobal

    Dim myLabel As Label = New Label

    Dim EnableVerify As Boolean = False

    ''' <summary>
    ''' Maps node ID to 1 when GetDuplicateData found a single distinct nonzero reading for it in
    ''' the last two days, or to 2 when it found more; a node with no such readings has no entry.
    ''' </summary>
    Private ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Refilled from the database on every request; GetNodeIDDelta and IsVerifyEnabled scan it
    ''' linearly by NodeID.
    ''' </summary>
    Private NodeList As CGlobal.NodeInfo()

    Const ModuleName As String = "Default_TALVITRA.aspx.vb"
    ''' <summary>
    ''' Recomputed for each record cell as the sample interval times NodeSampleIntervalCount, in
    ''' seconds.
    ''' </summary>
    Dim POT As Integer = 0
    ''' <summary>
    ''' Default of 4 sample intervals before a node counts as inactive, unless the registry value
    ''' overrides it.
    ''' </summary>
    Dim NodeSampleIntervalCount As Integer = 4
    ''' <summary>
    ''' Compared with &lt;=, so with the default of 0 a battery status of 0 already counts as low.
    ''' </summary>
    Dim BatteryVoltageTripLimit As Integer = 0

    ' A structure to hold the node details
    Structure NodeDetails
        Public NodeID As Integer
        Public DataCount As Integer
        Public Reading As Decimal
    End Structure


    ''' <summary>
    ''' Runs on postbacks too, so the alarm button and duplicate data are refreshed each time. The
    ''' order matters: NodeList and the registry limits must be set before the queries and grid
    ''' events that use them. Any exception skips the remaining steps and is only logged.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        Try
            NodeList = globalObject.GetNodeInfoListFromDB
            Dim RegKey As Microsoft.Win32.RegistryKey
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)

            ' Without the key (Nothing) the defaults stay.
            If RegKey IsNot Nothing Then
                'NodeSampleIntervalCount
                If RegKey.GetValue("NodeSampleIntervalCount") <> "" Then
                    ' GetValue returns Nothing for a missing value, which VB compares as equal to
                    ' "", so the default stays; a non-numeric value makes CInt throw and the catch
                    ' skips the rest of the load.
                    NodeSampleIntervalCount = CInt(RegKey.GetValue("NodeSampleIntervalCount"))
                End If

                If (RegKey.GetValue("Low_Batt_Voltage_Trip_Limit") <> "") Then
                    BatteryVoltageTripLimit = CInt(RegKey.GetValue("Low_Batt_Voltage_Trip_Limit"))
                End If

                ' Closed only on the path where the key was opened; a throw above leaves this line
                ' unreached.
                RegKey.Close()
            End If
            ' Fills ServerNodeDetails, which IsDuplicate reads; it must run before anything calls
            ' IsDuplicate in this request.
            GetDuplicateData()

            UpdateAlarmStatus()
            If (Page.IsPostBack = False) Then
                LoadDefault()
            End If

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub
    ''' <summary>
    ''' Sets Button1 to red or lime from the battery query, and the excursion query can then only
    ''' turn it red. For example, with a trip limit of 3 and a first row whose BatteryStatus is 2,
    ''' the first query yields 'TRUE' and the button turns red with a "Lower Battery" tooltip. No
    ''' rows gives Nothing, which is not "TRUE", so the button turns lime.
    ''' </summary>
    Private Sub UpdateAlarmStatus()
        Dim StrCriteria As String
        Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim objCommand As SqlCommand
        StrCriteria = ""
        Try

            Using sqlConn As New SqlConnection(ConnectionString)
                sqlConn.Open()
                StrCriteria = "SELECT   CASE WHEN (dbo.LastReadings.BatteryStatus <= @TripLimit) THEN 'TRUE' ELSE '' END AS BatteryExcursion from LastReadings where dbo.LastReadings.NodeID in (Select NodeID from Nodesettings where DeviceDetail='TALVITRA') "

                objCommand = New SqlCommand(StrCriteria, sqlConn)
                ' The registry limit is sent as a parameter value rather than pasted into the SQL
                ' text.
                objCommand.Parameters.AddWithValue("@TripLimit", BatteryVoltageTripLimit)
                ' ExecuteScalar reads only the first row's first column, so only one TALVITRA node's
                ' battery state decides this.
                If objCommand.ExecuteScalar = "TRUE" Then
                    globalObject.Log("BatteryExcursionDetect = TRUE", "TALVITRAWebApp", ModuleName)
                    Button1.BackColor = System.Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                    Button1.ToolTip = "Lower Battery"
                Else
                    globalObject.Log("BatteryExcursionDetect = FALSE", "TALVITRAWebApp", ModuleName)
                    Button1.BackColor = System.Drawing.Color.Lime
                    Button1.Text = "Alarm Status"
                End If


                ' An excursion turns the button red too; without one, the colour of the battery
                ' check above stays.
                StrCriteria = "SELECT * FROM ExcursionDetect"
                ' Only a first row whose first column reads "TRUE" sets red; an empty table gives
                ' Nothing and leaves the colour as it is.
                objCommand = New SqlCommand(StrCriteria, sqlConn)
                If objCommand.ExecuteScalar = "TRUE" Then
                    Button1.BackColor = System.Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                Else
                    Button1.Text = "Alarm Status"
                End If
                sqlConn.Close()
            End Using

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub
    ''' <summary>
    ''' Called only on the first request, not on postbacks. It fixes the Timestamp display format,
    ''' turns off cell wrapping, and sets paging and column resizing.
    ''' </summary>
    Private Sub LoadDefault()
        GridGroupingControl_TALVITRA.TableDescriptor.Columns.GetColumnDescriptor("Timestamp").Appearance.AnyCell.Format = "MM/dd/yyyy HH:mm:ss"
        GridGroupingControl_TALVITRA.Appearance.AnyCell.WrapText = False
        GridGroupingControl_TALVITRA.PageSize = -1
        GridGroupingControl_TALVITRA.CurrentPage = 0
        GridGroupingControl_TALVITRA.TableDescriptor.AllowColumnResize = True

    End Sub
    ''' <summary>
    ''' Returns the node's MaxValue minus MinValue, rounded by CInt. For example, a minimum of -20
    ''' and a maximum of 100 gives 120. Precision and NodeDetail are written only when the node is
    ''' found; otherwise the caller's values stay and the result is 0, which also happens after a
    ''' logged exception.
    ''' </summary>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        Dim idx As Integer
        Try
            idx = 0
            For idx = 0 To NodeList.Length - 1
                If NodeID = NodeList(idx).NodeID Then
                    Precision = NodeList(idx).Precision
                    NodeDetail = NodeList(idx).NodeDetail
                    'get the node min and max value
                    GetNodeIDDelta = CInt(NodeList(idx).MaxValue - NodeList(idx).MinValue)
                    Exit Function
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        GetNodeIDDelta = 0
    End Function

    ''' <summary>
    ''' True only when the node's config detail contains the exact, case-sensitive text
    ''' "EnableVerify=True"; an unknown node or an exception gives False.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean
        Dim idx As Integer
        Try
            idx = 0
            For idx = 0 To NodeList.Length - 1
                If NodeID = NodeList(idx).NodeID Then
                    If (NodeList(idx).NodeConfigDetail <> "") And (NodeList(idx).NodeConfigDetail.Contains("EnableVerify=True")) Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return False
    End Function
    ' Verify if data is already present
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean

        ' Returns True only when the node has an entry whose value is 1, meaning a single distinct
        ' reading. An absent node, a value of 2 or an empty dictionary gives False.
        For i As Integer = 0 To ServerNodeDetails.Count - 1
            If ServerNodeDetails.ContainsKey(NodeID) = False Then
                Return False
            ElseIf ServerNodeDetails.Item(NodeID) < 2 Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Looks at the last two days of readings, leaving out those equal to '0.0', and counts up to
    ''' two distinct values per node into ServerNodeDetails. For example, a node with readings 1.2
    ''' and 1.3 returns two rows and ends at 2. A node that only ever read 1.2 returns one row and
    ''' ends at 1.
    ''' </summary>
    Private Function GetDuplicateData() As Boolean
        ' Dates, not text, go to SQL Server, so neither side's date format can misread them.
        Dim StartDate As Date = DateAndTime.Now.AddDays(-2)
        Dim EndDate As Date = DateAndTime.Now
        Dim sqlConnectionString As String
        Dim tempNodeList As List(Of Integer)
        Dim sqlCmd As SqlCommand
        Dim sqlConn As SqlConnection

        Try
            tempNodeList = globalObject.GetNodeIDListFromDB()
            sqlConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

            Dim sqlString As New StringBuilder
            Dim idx As Integer = 0
            sqlConn = New SqlConnection(sqlConnectionString)
            ' One SELECT per node, joined by UNION ALL, each with its own @NodeN parameter, so the
            ' whole check is a single round trip. With no nodes the SQL text is empty, and the
            ' catch closes the connection and logs the error.
            For idx = 0 To tempNodeList.Count - 1
                ' TOP(2) applies to each node's SELECT, which is enough to tell one distinct value
                ' from several; grouping by Nodeid and Reading makes each row one distinct value.
                sqlString.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading  from dbo.Readings_EngValue where  timestamp between @StartDate and @EndDate and nodeID=@Node" & CStr(idx) & " and Reading<>'0.0' group by Nodeid,Reading ")
                If idx < tempNodeList.Count - 1 Then
                    sqlString.Append(" union all ")
                End If
            Next
            sqlConn.Open()
            sqlCmd = New SqlCommand(sqlString.ToString, sqlConn)
            sqlCmd.Parameters.AddWithValue("@StartDate", StartDate)
            sqlCmd.Parameters.AddWithValue("@EndDate", EndDate)
            For idx = 0 To tempNodeList.Count - 1
                ' The parameter names @Node0, @Node1, … match the text built above by the same
                ' index, so the lists must stay in the same order.
                sqlCmd.Parameters.AddWithValue("@Node" & CStr(idx), tempNodeList.Item(idx))
            Next
            Dim reader As SqlDataReader = sqlCmd.ExecuteReader()
            While (reader.Read())
                ' Column 1 is nodeid, the second item in the select list. A second row for the
                ' same node raises its count to 2.
                If ServerNodeDetails.ContainsKey(CInt(reader(1))) Then
                    ServerNodeDetails(CInt(reader(1))) = 2 'if there are more than 1 entry for a Node it is a duplicate node
                Else
                    ServerNodeDetails.Add(CInt(reader(1)), 1)
                End If
            End While

            sqlConn.Close()
        Catch ex As Exception
            If sqlConn IsNot Nothing Then
                sqlConn.Close()
            End If
            globalObject.Log("GetDuplicateData() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Function

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Reads the grid's DataSource as a DataTable; if it is some other type, the cast throws and
    ''' the general catch logs it. Each column name and each value is followed by a tab and each row
    ''' ends with a newline. For example, columns NodeID and Reading give the first line
    ''' "NodeID&lt;tab&gt;Reading&lt;tab&gt;".
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click

        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try

            Dim dt As DataTable = GridGroupingControl_TALVITRA.DataSource
            'http context 
            Dim context As HttpContext = HttpContext.Current

            ' Discards page output buffered so far, so only the table text reaches the download.
            context.Response.Clear()

            'get number of columns
            Dim columns As Integer = dt.Columns.Count

            'show the column names
            For i As Integer = 0 To columns - 1
                context.Response.Write(dt.Columns(i).ToString() + ControlChars.Tab)
            Next
            context.Response.Write(Environment.NewLine)
            For Each row As DataRow In dt.Rows
                For i As Integer = 0 To columns - 1
                    ' Semicolons are removed from every value before it is written.
                    context.Response.Write(row(i).ToString().Replace(";", [String].Empty) + ControlChars.Tab)
                Next
                context.Response.Write(Environment.NewLine)
            Next

            context.Response.ContentType = "text/csv"
            ' The browser is told to save the response as TALVITRAReadings.xls rather than display
            ' it.
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=TALVITRAReadings.xls")
            ' Response.End stops the request by throwing ThreadAbortException, which the first catch
            ' below lets pass as no error.
            context.Response.End()


        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            ' Errors go to both the Windows event log and the application log.
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)


    End Sub
    ''' <summary>
    ''' Splits the device list text on ';' and redirects only when there are exactly two parts and
    ''' the second is WSTM, WFM or WBM; any other text leaves the page as it is. GetDeviceList is
    ''' called outside the Try, so an exception there is not caught here.
    ''' </summary>
    Private Sub FindDeviceList()
        'when IIS seetings = anonymous Get the correct app pool account
        'set impersonation=true in web.config
        globalObject.Log("enter GetDeviceList()", "TALVITRAWebApp", ModuleName)
        Dim objStr As String
        Dim arrStrs As String()
        objStr = globalObject.GetDeviceList()

        Try
            arrStrs = objStr.Split(";")
            If arrStrs.Length = 0 Then
                Exit Sub
            End If
            If arrStrs.Length = 2 And arrStrs(1) = "WSTM" Then
                Response.Redirect("Default_ST.aspx")
            ElseIf arrStrs.Length = 2 And arrStrs(1) = "WFM" Then
                Response.Redirect("Default_Freezer.aspx")
            ElseIf arrStrs.Length = 2 And arrStrs(1) = "WBM" Then
                Response.Redirect("Default_UPS.aspx")
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("exit GetDeviceList()", "TALVITRAWebApp", ModuleName)
    End Sub


    ''' <summary>
    ''' Header cells are only right-aligned. For record cells, one status is worked out for the
    ''' whole row and its colour is applied to every cell, while the text goes only into the Status
    ''' and Reading columns. The event fires per cell, so the row's lookups repeat for each column.
    ''' </summary>
    Protected Sub GridGroupingControl_TALVITRA_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_TALVITRA.QueryCellStyleInfo
        If e.TableCellIdentity.TableCellType = GridTableCellType.ColumnHeaderCell Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Right
            e.Handled = True
        End If
        Dim isLagging As Boolean = False
        Dim sampleInterval As Integer = 0
        Dim statusMessage As String = ""
        If (e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell) Or (e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell) Then
            Dim parentRecord As Syncfusion.Grouping.Record = e.TableCellIdentity.DisplayElement.ParentRecord
            Dim nodeId As String
            Dim rowValue As Decimal
            nodeId = parentRecord.GetValue("NodeID").ToString()
            ' GetNodeSampleRate fills sampleInterval by reference; if it stays 0, POT is 0 and the
            ' lagging check is skipped.
            globalObject.GetNodeSampleRate(CInt(nodeId), sampleInterval)

            Dim BatteryStatus As Integer = -1
            ' An empty BatteryStatus stays -1, which keeps the row out of the low-battery branch.
            If parentRecord.GetValue("BatteryStatus").ToString() <> "" Then BatteryStatus = CInt(parentRecord.GetValue("BatteryStatus"))

            ' For example, a 60-second interval times 4 gives 240, so a last timestamp 240 seconds
            ' or more before now marks the row as lagging.
            POT = sampleInterval * NodeSampleIntervalCount

            If (POT <> 0) Then
                Dim timeStampNow As DateTime = DateAndTime.Now.AddSeconds(-POT)
                Dim dtLastTimeStamp As DateTime
                ' An empty Timestamp leaves dtLastTimeStamp at DateTime.MinValue, which counts as
                ' lagging, but the "No Data" branch is checked first and wins.
                If parentRecord.GetValue("Timestamp").ToString() <> "" Then
                    dtLastTimeStamp = CDate(parentRecord.GetValue("Timestamp").ToString())
                End If
                If dtLastTimeStamp <= timeStampNow Then
                    isLagging = True
                End If

            End If

            Dim errorValue As String = ""
            If parentRecord.GetValue("Error_val").ToString() <> "" Then
                errorValue = parentRecord.GetValue("Error_val").ToString()
            End If
            'lagging
            If parentRecord.GetValue("Timestamp").ToString() = "" Then
                statusMessage = "No Data"
                e.Style.BackColor = System.Drawing.Color.LightGray
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            ElseIf isLagging = True Then
                statusMessage = "Inactive"
                e.Style.BackColor = System.Drawing.Color.LightBlue
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            ElseIf parentRecord.GetValue("Errors").ToString() = "ERROR" Then
                statusMessage = "Error-" & errorValue
                e.Style.BackColor = System.Drawing.Color.LightPink
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            ElseIf parentRecord.GetValue("Below_LCL").ToString() = "TRUE" Then
                statusMessage = "Lower Ctl Limit"
                e.Style.BackColor = System.Drawing.Color.PeachPuff
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            ElseIf parentRecord.GetValue("Above_UCL").ToString() = "TRUE" Then
                statusMessage = "Upper Ctl Limit"
                e.Style.BackColor = System.Drawing.Color.PeachPuff
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            ElseIf (BatteryStatus <> -1) And (BatteryStatus <= BatteryVoltageTripLimit) Then
                statusMessage = "Low Battery"
                e.Style.BackColor = System.Drawing.Color.Yellow
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            Else
                statusMessage = "OK"
                e.Style.BackColor = System.Drawing.Color.White
                If (e.TableCellIdentity.Column.Name = "Status") Then
                    e.Style.CellValue = statusMessage
                End If
            End If
            ' Display Reading in Engineering value
            If parentRecord.GetValue("Reading") Is DBNull.Value Then
                e.Handled = True
                Exit Sub
            Else
                Dim nodePrecision As Integer = 0
                Dim nodeDetail As String = ""
                ' For a node not in NodeList, precision stays 0 and the span is 0, so a numeric
                ' reading is shown with no decimals.
                Dim Span As Integer = GetNodeIDDelta(CInt(nodeId), nodePrecision, nodeDetail)

                rowValue = CDec(parentRecord.GetValue("Reading"))
                ' Binary node types show the first word when the reading is above zero and the
                ' second for zero or below; BINARY-C/O uses the reverse words of BINARY-O/C.
                If nodeDetail = "BINARY-T/F" Then
                    If rowValue > 0 Then
                        statusMessage = "TRUE"
                    Else
                        statusMessage = "FALSE"
                    End If
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf nodeDetail = "BINARY-O/O" Then
                    If rowValue > 0 Then
                        statusMessage = "ON"
                    Else
                        statusMessage = "OFF"
                    End If
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf nodeDetail = "BINARY-A/I" Then
                    If rowValue > 0 Then
                        statusMessage = "ACTIVE"
                    Else
                        statusMessage = "INACTIVE"
                    End If
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf nodeDetail = "BINARY-O/C" Then
                    If rowValue > 0 Then
                        statusMessage = "OPEN"
                    Else
                        statusMessage = "CLOSE"
                    End If
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf nodeDetail = "BINARY-C/O" Then
                    If rowValue > 0 Then
                        statusMessage = "CLOSE"
                    Else
                        statusMessage = "OPEN"
                    End If
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf (nodePrecision <> -1) Then
                    statusMessage = FormatNumber(rowValue, nodePrecision, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf Span > 999 Then
                    ' CInt rounds halves to the nearest even number, so 2.5 shows as 2 and 3.5 as
                    ' 4; the integer is then turned into text for the cell.
                    statusMessage = CInt(rowValue)
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf (Span > 99) Then
                    statusMessage = FormatNumber(rowValue, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                ElseIf (Span > 9) Then
                    statusMessage = FormatNumber(rowValue, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                Else
                    statusMessage = FormatNumber(rowValue, 3, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                    If (e.TableCellIdentity.Column.Name = "Reading") Then
                        e.Style.CellValue = statusMessage
                    End If
                End If

            End If

        End If

        ' Every cell is marked handled so the grid keeps the styles set in this event.
        e.Handled = True

    End Sub
End Class
