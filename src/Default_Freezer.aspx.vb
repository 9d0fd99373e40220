' Serves a page that shows node readings in a grouping grid, colours and labels each record by
' status, drives an alarm button and exports the grid to Excel. Page_Load reads two registry
' settings and the node metadata list. It then fills a per-node map of distinct Reading5 values
' from the last two days and sets the alarm button from the excursion and last-reading tables. The
' grid's QueryCellStyleInfo handler runs for each drawn cell and uses that list, map and settings
' to pick a status and rewrite the reading text. All of this state lives in the page object, which
' is rebuilt on every request.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Web.UI.WebControls
Imports Syncfusion.Grouping
Imports Microsoft.Win32
Imports Syncfusion.Web
Imports System.Web.UI
Imports Syncfusion.Web.UI
Imports System.Configuration
Imports System.Collections.Generic


Partial Class Default_Freezer
    Inherits System.Web.UI.Page

    Public Structure NodeDetails
        Dim NodeID As Integer
        Dim DataCount As Integer
        Dim Reading As Decimal
    End Structure

    ''' <summary>
    ''' Supplies logging, node metadata from the database and each node's sample rate to the methods
    ''' here.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim myLabel As New Label()
    ''' <summary>
    ''' Overwritten for every record cell the grid styles, from the configuration of the node two
    ''' IDs above the record's NodeID.
    ''' </summary>
    Dim EnableVerify As Boolean = False
    ''' <summary>
    ''' Maps a NodeID to 1 or 2, as filled by GetDuplicateData. The page object is new on each
    ''' request, so GetDuplicateData fills it on every request, postbacks included.
    ''' </summary>
    Dim ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    Private Const ModuleName As String = "Default_Freezer.aspx.vb"
    ''' <summary>
    ''' Seconds of silence after which a record counts as inactive; recomputed for each record cell
    ''' as the sample interval times NodeSampleIntervalCount.
    ''' </summary>
    Dim POT As Integer = 0
    ''' <summary>
    ''' Number of sample intervals a node may miss before its record shows as inactive; the default
    ''' 4 is replaced by the registry value when one is set.
    ''' </summary>
    Dim NodeSampleIntervalCount As Integer = 4
    ''' <summary>
    ''' Node metadata loaded in Page_Load and reloaded in UpdateAlarmStatus; every lookup method
    ''' searches it linearly, and if it is Nothing the lookup throws inside its Try and returns its
    ''' default.
    ''' </summary>
    Dim NodeList As CGlobal.NodeInfo()
    Dim CurrentNodeInfo As CGlobal.NodeInfo
    ''' <summary>
    ''' Battery statuses at or below this value show as Low Battery; with the default 0, only
    ''' statuses of 0 or below, other than the -1 blank marker, trip it.
    ''' </summary>
    Dim BatteryVoltageTripLimit As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", "Default.aspx.vb")
        Try

            ' If the key does not exist, OpenSubKey returns Nothing and the defaults stay.
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            ' Loaded before any cell is styled, because the lookup methods the cell handler calls
            ' all read this field.
            NodeList = globalObject.GetNodeInfoListFromDB()

            If key IsNot Nothing Then
                ' GetValue returns Nothing for a missing value, and VB compares Nothing as equal
                ' to an empty string, so a missing or empty entry keeps the default; a non-numeric
                ' entry makes CInt throw, which skips everything after it in Page_Load.
                If key.GetValue("NodeSampleIntervalCount") <> "" Then
                    NodeSampleIntervalCount = CInt(key.GetValue("NodeSampleIntervalCount"))
                End If
                If key.GetValue("Low_Batt_Voltage_Trip_Limit") <> "" Then
                    BatteryVoltageTripLimit = CInt(key.GetValue("Low_Batt_Voltage_Trip_Limit"))
                End If

                key.Close()
            End If

            ' The grid timestamp format is set only on first load. The duplicate map, which the
            ' grid reads whenever it draws (the export included), and the alarm indicator are
            ' refreshed on every request.
            If Not Page.IsPostBack Then
                ' Month first with a 24-hour clock, for example 03/07/2024 14:05:09.
                CType(Me.GridGroupingControl_WFM.TableDescriptor.Columns.GetColumnDescriptor("Timestamp").Appearance.AnyCell, GridStyleInfo).Format = "MM/dd/yyyy HH:mm:ss"
            End If
            GetDuplicateData()
            UpdateAlarmStatus()

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try

    End Sub
    ''' <summary>
    ''' Turns Button1 red when any WFM node is in alarm and lime otherwise. The first query raises
    ''' the alarm on any WTRExcursionDetect row whose second column is TRUE; only when none is does
    ''' it check WTRLastReadings. The first alarming row stops either loop. On any error the
    ''' exception is logged and the button is left as it was.
    ''' </summary>
    Private Sub UpdateAlarmStatus()
        Dim strConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim strSQL As String = "SELECT TOP 1 Sitename from SiteSettings"
        Try

            ' Reloaded so the binary type lookups below see the node metadata as it is now.
            NodeList = globalObject.GetNodeInfoListFromDB()

            strSQL = "SELECT * FROM WTRExcursionDetect where NodeID in (Select NodeID from Nodesettings where DeviceDetail='WFM') "
            Dim AlarmStatus As Boolean = False
            Dim BinValue As Boolean
            Dim BinType As String
            Dim NodeID As Integer
            Using conn As New SqlConnection(strConnString)
                conn.Open()
                Dim command As New SqlCommand(strSQL, conn)

                Dim sqlReader As SqlDataReader = command.ExecuteReader()
                NodeID = 0
                BinValue = False
                BinType = ""
                Do While sqlReader.Read()
                    NodeID = sqlReader.Item(0)
                    ' Columns are read by position: 0 as the node ID and 1 as the flag, which must
                    ' equal the text TRUE.
                    If (sqlReader.Item(1) = "TRUE") Then
                        BinValue = True
                        ' AlarmStatus is reset on each non-TRUE row, but the loop exits on the
                        ' first TRUE row, so it ends True only if some row was TRUE.
                        AlarmStatus = True
                        Exit Do
                    Else
                        BinValue = False
                        AlarmStatus = False
                    End If
                Loop
                sqlReader.Close()
                If (AlarmStatus = False) Then
                    strSQL = "select NodeID,[Above_UCL4] FROM  dbo.WTRLastReadings where NodeID in (Select NodeID from Nodesettings where DeviceDetail='WFM')"
                    Dim command1 As New SqlCommand(strSQL, conn)
                    Dim sqlReader1 As SqlDataReader = command1.ExecuteReader()
                    Do While sqlReader1.Read()
                        NodeID = sqlReader1.Item(0)
                        If (sqlReader1.Item(1) = "TRUE") Then
                            BinValue = True
                            AlarmStatus = True
                            Exit Do
                        Else
                            BinValue = False
                            AlarmStatus = False
                        End If
                        ' Reached only for rows whose Above_UCL4 is not TRUE, so a node three IDs
                        ' on typed BINARY-C/O raises the alarm; for example NodeID 20 with node 23
                        ' typed BINARY-C/O turns the button red. An unknown ID gives "0", which
                        ' matches neither type.
                        BinType = GetNodeDetail(NodeID + 3)
                        If BinType = "BINARY-O/C" Then
                            If (BinValue = True) Then
                                AlarmStatus = True
                                Exit Do
                            End If
                        ElseIf BinType = "BINARY-C/O" Then
                            If (BinValue = False) Then
                                AlarmStatus = True
                                Exit Do
                            End If
                        End If
                    Loop
                End If
                conn.Close()
            End Using
            If (AlarmStatus = True) Then
                Button1.BackColor = System.Drawing.Color.Red
                Button1.Text = "Alarm Status"
            Else
                Button1.BackColor = System.Drawing.Color.Lime
                Button1.Text = "Alarm Status"
            End If

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "TALVITRAWebApp", "Masterpage.master.vb")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the NodeDetail of the first NodeList entry with this ID; with no match, or when the
    ''' search throws, the Integer 0 is returned and converted to the string "0".
    ''' </summary>
    Private Function GetNodeDetail(ByVal NodeID As Integer) As String
        Dim i As Integer
        Dim Detail As String
        Try
            i = 0
            Detail = ""

            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    Detail = NodeList(i).NodeDetail
                    Return Detail
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Fills the node's precision, which callers use as decimal places, and its detail. The
    ''' returned range, MaxValue minus MinValue, is not used by the grid. When no node matches, 0 is
    ''' returned and both ByRef arguments keep the caller's values.
    ''' </summary>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        Dim i As Integer
        Dim Delta As Integer
        Try
            i = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    Precision = NodeList(i).Precision
                    NodeDetail = NodeList(i).NodeDetail
                    Delta = (NodeList(i).MaxValue - NodeList(i).MinValue)
                    Return Delta
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Copies the NodeList entry with this ID into the CurrentNodeInfo field and always returns 0.
    ''' Every field is cleared first, so an unmatched ID leaves an empty record rather than the
    ''' previous node's values; the loop does not stop at a match, so with repeated IDs the last
    ''' entry wins.
    ''' </summary>
    Private Function GetCurrentNodeInfo(ByVal NodeID As Integer) As Integer
        Dim i As Integer
        Try

            CurrentNodeInfo.Precision = 0
            CurrentNodeInfo.MaxValue = 0
            CurrentNodeInfo.MinValue = 0
            CurrentNodeInfo.LCL = 0
            CurrentNodeInfo.UCL = 0
            CurrentNodeInfo.NodeDetail = ""
            CurrentNodeInfo.NodeConfigDetail = ""
            CurrentNodeInfo.Units = ""
            CurrentNodeInfo.NodeID = 0

            i = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    CurrentNodeInfo.Precision = NodeList(i).Precision
                    CurrentNodeInfo.NodeDetail = NodeList(i).NodeDetail
                    CurrentNodeInfo.MaxValue = NodeList(i).MaxValue
                    CurrentNodeInfo.MinValue = NodeList(i).MinValue
                    CurrentNodeInfo.LCL = NodeList(i).LCL
                    CurrentNodeInfo.UCL = NodeList(i).UCL
                    CurrentNodeInfo.NodeDetail = NodeList(i).NodeDetail
                    CurrentNodeInfo.NodeConfigDetail = NodeList(i).NodeConfigDetail
                    CurrentNodeInfo.Units = NodeList(i).Units
                    CurrentNodeInfo.NodeID = NodeID
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' True when an entry with this ID has configuration text containing EnableVerify=True;
    ''' Contains is case-sensitive, so enableverify=true does not count. Any error yields False.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean
        Dim i As Integer
        Try
            i = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    If NodeList(i).NodeConfigDetail <> "" And NodeList(i).NodeConfigDetail.Contains("EnableVerify=True") Then
                        Return True
                    End If

                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True only when ServerNodeDetails holds this ID with the value 1, meaning one distinct
    ''' non-zero Reading5 value in the window. Each pass of the loop makes the same check, so an
    ''' empty map returns False. Example: readings 3.2, 3.2, 3.2 form one group, the map holds 1,
    ''' result True; 3.2 and 3.4 give 2 and False; a node with no rows is absent and gives False.
    ''' </summary>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean
        Dim i As Integer
        i = 0
        For i = 0 To ServerNodeDetails.Count - 1
            If Not ServerNodeDetails.ContainsKey(NodeID) Then
                Return False
            Else
                If ServerNodeDetails.Item(NodeID) < 2 Then

                    Return True
                End If

            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fills ServerNodeDetails with one entry per node that has non-zero Reading5 values in the
    ''' window: 1 for a single distinct value, 2 for more. It builds one query of per-node branches
    ''' joined by UNION ALL, each grouping by node and Reading5 and keeping at most two groups. The
    ''' Boolean result is never assigned, so it is False; the map is the output.
    ''' </summary>
    Private Function GetDuplicateData() As Boolean

        ' Dates, not text, go to SQL Server, so neither side's date format can misread them.
        Dim EndDay As Date
        ' The window is the 48 hours up to now; a request at noon reads from noon two days
        ' earlier.
        Dim StartDay As Date = Now.AddDays(-2)
        EndDay = Now
        Dim conn As SqlConnection = Nothing

        Try
            ' This local list of IDs hides the NodeList field inside this function. If the list is
            ' empty, the SQL text is empty and execution throws. The error is logged, the connection
            ' closed and the map stays empty.
            Dim NodeList As List(Of Integer) = globalObject.GetNodeIDListFromDB()
            Dim strConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
            Dim SqlStr As New StringBuilder()
            Dim NodeID As Integer = 0

            conn = New SqlConnection(strConnString)
            ' The loop variable is a list index, not a node ID: it names the parameters @NodeID0,
            ' @NodeID1 and so on, bound to the real IDs below. For IDs 10 and 14 the text has two
            ' branches, with @NodeID0 = 10 and @NodeID1 = 14.
            For NodeID = 0 To NodeList.Count - 1
                SqlStr.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading5  from dbo.WTRReadings where " & _
                              " timestamp between @StartDay and @EndDay" & _
                              " and nodeID=@NodeID" & NodeID & " and Reading5<>'0.0' group by Nodeid,Reading5 ")
                ' UNION ALL goes between branches only, never after the last one.
                If NodeID < NodeList.Count - 1 Then
                    SqlStr.Append(" union all ")
                End If
            Next
            conn.Open()
            Dim command As SqlCommand = New SqlCommand(SqlStr.ToString(), conn)
            command.Parameters.AddWithValue("@StartDay", StartDay)
            command.Parameters.AddWithValue("@EndDay", EndDay)
            For NodeID = 0 To NodeList.Count - 1
                command.Parameters.AddWithValue("@NodeID" & NodeID, NodeList(NodeID))
            Next
            Dim sqlReader As SqlDataReader = command.ExecuteReader()

            Do While sqlReader.Read()

                ' Column 1 is nodeid. A node's first row stores 1 and a second row makes it 2;
                ' TOP(2) means no node has a third row.
                If ServerNodeDetails.ContainsKey(sqlReader.Item(1)) Then
                    ServerNodeDetails.Item(sqlReader.Item(1)) = 2
                Else
                    ServerNodeDetails.Add(sqlReader.Item(1), 1)
                End If
            Loop

            conn.Close()

        Catch ex As Exception
            ' conn is still Nothing when the exception comes before it is created, for example
            ' when the connection string entry is missing.
            If conn IsNot Nothing Then
                conn.Close()
            End If
            globalObject.Log("GetDuplicateData() Error;" & ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
    End Function


    ''' <summary>
    ''' Only logs; the page's work is done in Page_Load and the grid events.
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "Default.aspx.vb")
    End Sub

    ''' <summary>
    ''' Writes the grid to a workbook named WFMReadings.xls and sends it as the response, with cell
    ''' text and colours coming from QueryCellStyleInfo as on screen.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try



            'Export & Download Report
            Me.GridGroupingControl_WFM.TableDescriptor.VisibleColumns.Reset()

            Dim excelExport As GridExcelExport = New GridExcelExport(Me.GridGroupingControl_WFM, "WFMReadings.xls")

            ' Only the top-level table is written; nested tables are left out.
            excelExport.ExportNestedTable = False
            excelExport.Export()

            ' Export ends the request by aborting the thread, so this line and the one after the
            ' Try are normally not reached; a ThreadAbortException is raised again at the end of
            ' its Catch block.
            globalObject.Log("exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        ' Reached when Export returns normally or after a general exception has been logged.
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' The empty override turns off the ASP.NET check that server controls render inside a form
    ''' with runat=server, which would otherwise throw when the grid is rendered outside the page's
    ''' form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    ''' <summary>
    ''' Runs for each cell the grid draws. Header cells are centred. For record cells it picks one
    ''' status for the whole record, colours the cell, and rewrites the Reading1, Reading2, Reading5
    ''' and Reading4 text using the record's node and the three node IDs after it.
    ''' </summary>
    Protected Sub GridGroupingControl_WFM_QueryCellStyleInfo(ByVal sender As Object, ByVal e As GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WFM.QueryCellStyleInfo
        Dim CellContent As String = ""
        Dim Precision1 As Integer
        Dim Precision2 As Integer
        Dim Stat1 As String
        Dim Stat2 As String
        Dim Stat5 As String

        Dim NodeDetail1 As String = ""
        Dim NodeDetail2 As String = ""
        Dim NodeDetail3 As String = ""
        Dim NodeDetail4 As String = ""

        If e.TableCellIdentity.TableCellType = GridTableCellType.ColumnHeaderCell Then
            CType(e.Style, GridStyleInfo).HorizontalAlignment = GridHorizontalAlignment.Center
            e.Handled = True
        End If

        If e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell Then
            Dim currentRecord As Record
            Dim args As GridTableCellStyleInfoEventArgs = e
            currentRecord = args.TableCellIdentity.DisplayElement.ParentRecord
            Dim Node1ID As String = currentRecord.GetValue("NodeID").ToString()
            Dim VerifyPeriodExceeded As Boolean = False
            ' -1 marks a blank battery status and keeps it out of the Low Battery test.
            Dim BC As Integer = -1
            If (currentRecord.GetValue("BatteryStatus").ToString() <> "") Then
                BC = currentRecord.GetValue("BatteryStatus")
            End If
            Dim Interval As Integer = 0
            ' POT is in seconds: with an interval of 300 and the default count of 4, a last
            ' reading older than 1200 seconds marks the record inactive. If Interval stays 0, POT
            ' is 0 and the test is skipped.
            Call globalObject.GetNodeSampleRate(Node1ID, Interval)
            POT = Interval * NodeSampleIntervalCount
            If (POT <> 0) Then
                Dim PeriodOfTimeSinceLastReading As DateTime
                Dim LastReading As DateTime
                PeriodOfTimeSinceLastReading = Now.AddSeconds(-POT)
                ' A blank Timestamp leaves LastReading at DateTime.MinValue, which would count as
                ' exceeded, but the No Data branch below is checked first.
                If (currentRecord.GetValue("Timestamp").ToString() <> "") Then
                    LastReading = currentRecord.GetValue("Timestamp").ToString()
                End If
                If (LastReading <= PeriodOfTimeSinceLastReading) Then
                    VerifyPeriodExceeded = True
                End If
            End If
            ' Node1ID is a string, so + 2 adds numerically: "12" + 2 gives 14, the node whose
            ' precision Reading5 uses.
            EnableVerify = IsVerifyEnabled(Node1ID + 2)
            Stat1 = "OK"
            Stat2 = "OK"
            Stat5 = "OK"

            ' Branches run in priority order and only the first match applies: a stale record with
            ' its lower limit flagged shows Inactive, not Lower Ctl Limit. Verify and the limit
            ' states change only Stat5, so Reading1 and Reading2 still end in OK.
            If currentRecord.GetValue("Timestamp").ToString() = "" Then
                CType(e.Style, GridStyleInfo).BackColor = Color.LightGray
                Stat1 = "No Data"
                Stat2 = "No Data"
                Stat5 = "No Data"
            ElseIf (VerifyPeriodExceeded) Then
                CType(e.Style, GridStyleInfo).BackColor = Color.LightBlue
                Stat1 = "Inactive"
                Stat2 = "Inactive"
                Stat5 = "Inactive"
            ElseIf EnableVerify And IsDuplicate(CType(currentRecord.GetValue("NodeID"), Integer)) Then
                CType(e.Style, GridStyleInfo).BackColor = Color.LightYellow
                Stat5 = "Verify"
            ElseIf currentRecord.GetValue("Below_LCL5").ToString() = "TRUE" Then
                CType(e.Style, GridStyleInfo).BackColor = Color.PeachPuff
                Stat5 = "Lower Ctl Limit"
            ElseIf currentRecord.GetValue("Above_UCL5").ToString() = "TRUE" Then
                CType(e.Style, GridStyleInfo).BackColor = Color.PeachPuff
                Stat5 = "Upper Ctl Limit"
            ElseIf (BC <> -1 And BC <= BatteryVoltageTripLimit) Then
                Stat1 = "Low Battery"
                Stat2 = "Low Battery"
                Stat5 = "Low Battery"
                CType(e.Style, GridStyleInfo).BackColor = Color.Yellow
            Else
                CType(e.Style, GridStyleInfo).BackColor = Color.White
            End If


            ' Inactive text written here stays only when that reading is null; otherwise the
            ' formatting below replaces it with the value followed by -Inactive.
            If (Stat1 = "Inactive") Then
                CellContent = Stat1
                If e.TableCellIdentity.Column.Name = "Reading1" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

            If (Stat2 = "Inactive") Then
                CellContent = Stat2
                If e.TableCellIdentity.Column.Name = "Reading2" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If
            If (Stat5 = "Inactive") Then
                CellContent = Stat5
                If e.TableCellIdentity.Column.Name = "Reading5" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

            ' With no Reading1 the record keeps its colour and any Inactive text, and no value
            ' formatting or binary text is applied to any column.
            If currentRecord.GetValue("Reading1") Is System.DBNull.Value Then
                e.Handled = True
                Exit Sub
            End If

            Precision1 = 0
            Precision2 = 0
            Dim Precision5 As Integer = 0
            Dim Precision6 As Integer = 0
            NodeDetail1 = ""
            NodeDetail2 = ""
            NodeDetail3 = ""
            NodeDetail4 = ""
            ' The record's NodeID is the first of four consecutive IDs: Reading1, Reading2 and
            ' Reading5 take precision from the base, +1 and +2, and Reading4 takes its binary type
            ' from +3. For NodeID 12 these are 12, 13, 14 and 15. An unmatched ID leaves precision
            ' 0 and an empty detail.
            GetNodeIDDelta(Node1ID, Precision1, NodeDetail1)
            GetNodeIDDelta(Node1ID + 1, Precision2, NodeDetail2)
            GetNodeIDDelta(Node1ID + 2, Precision5, NodeDetail3)
            GetNodeIDDelta(Node1ID + 3, Precision6, NodeDetail4)

            ' Any Reading4 above 0 shows the first word of the pair and 0 or less the second, so 1
            ' shows OPEN for BINARY-O/C and CLOSE for BINARY-C/O. Other detail types leave
            ' Reading4 as stored.
            If NodeDetail4 = "BINARY-T/F" Then
                If currentRecord.GetValue("Reading4") > 0 Then
                    CellContent = "TRUE"

                Else
                    CellContent = "FALSE"
                End If
                ' CellContent is built for every column of the record, but only the cell whose
                ' column name matches takes it, so each cell gets only its own text.
                If e.TableCellIdentity.Column.Name = "Reading4" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf NodeDetail4 = "BINARY-O/O" Then
                If currentRecord.GetValue("Reading4") > 0 Then
                    CellContent = "ON"
                Else
                    CellContent = "OFF"
                End If

                If e.TableCellIdentity.Column.Name = "Reading4" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf NodeDetail4 = "BINARY-A/I" Then
                If currentRecord.GetValue("Reading4") > 0 Then
                    CellContent = "ACTIVE"
                Else
                    CellContent = "INACTIVE"
                End If
                If e.TableCellIdentity.Column.Name = "Reading4" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf NodeDetail4 = "BINARY-O/C" Then
                If currentRecord.GetValue("Reading4") > 0 Then
                    CellContent = "OPEN"
                Else
                    CellContent = "CLOSE"
                End If
                If e.TableCellIdentity.Column.Name = "Reading4" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf NodeDetail4 = "BINARY-C/O" Then
                If currentRecord.GetValue("Reading4") > 0 Then
                    CellContent = "CLOSE"
                Else
                    CellContent = "OPEN"
                End If
                If e.TableCellIdentity.Column.Name = "Reading4" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

            ' A precision of -1 shows the stored text unformatted.
            ' For example, 4.567 with precision 1 becomes "4.6    -OK".
            If Precision1 <> -1 And currentRecord.GetValue("Reading1") IsNot System.DBNull.Value Then
                ' An unmatched node leaves Precision1 at 0, so the value is rounded to a whole
                ' number, 4.567 becoming 5.
                CellContent = FormatNumber(currentRecord.GetValue("Reading1"), Precision1, , , ) + "    -" + Stat1
                If e.TableCellIdentity.Column.Name = "Reading1" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf Precision1 = -1 And currentRecord.GetValue("Reading1") IsNot System.DBNull.Value Then
                CellContent = CType(currentRecord.GetValue("Reading1"), String) + "    -" + Stat1
                If e.TableCellIdentity.Column.Name = "Reading1" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

            ' Reading2 and Reading5 follow the same rule with the precision of the base ID plus
            ' one and plus two; Reading5's suffix can also carry Verify or a limit status.
            If Precision2 <> -1 And currentRecord.GetValue("Reading2") IsNot System.DBNull.Value Then
                CellContent = FormatNumber(currentRecord.GetValue("Reading2"), Precision2, , , ) + "    -" + Stat2
                If e.TableCellIdentity.Column.Name = "Reading2" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf Precision2 = -1 And currentRecord.GetValue("Reading2") IsNot System.DBNull.Value Then
                CellContent = CType(currentRecord.GetValue("Reading2"), String) + "    -" + Stat2
                If e.TableCellIdentity.Column.Name = "Reading2" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

            If Precision5 <> -1 And currentRecord.GetValue("Reading5") IsNot System.DBNull.Value Then
                CellContent = FormatNumber(currentRecord.GetValue("Reading5"), Precision5, , , ) + "    -" + Stat5
                If e.TableCellIdentity.Column.Name = "Reading5" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            ElseIf Precision5 = -1 And currentRecord.GetValue("Reading5") IsNot System.DBNull.Value Then
                CellContent = CType(currentRecord.GetValue("Reading5"), String) + "    -" + Stat5
                If e.TableCellIdentity.Column.Name = "Reading5" Then
                    CType(e.Style, GridStyleInfo).CellValue = CellContent
                End If
            End If

        End If    ' record field cells

        ' Marks every cell as handled, whether header, record or any other type, so the grid uses
        ' the style set here.
        e.Handled = True
    End Sub
End Class
