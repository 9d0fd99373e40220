' Runs a stored procedure for sensor readings and binds the rows to a Syncfusion grouping grid. It
' colors and relabels each cell from the row's status fields, sets an alarm button from an
' excursion query, and exports the grid to an .xls file. On every request, Page_Init first lets
' registry values override the threshold fields and then calls GetData, so the grid is bound
' before Page_Load runs. Page_Load applies the column layout only on the first request, but it
' refreshes the alarm button each time. QueryCellStyleInfo fires once per cell while the grid
' renders, and the export resets the visible columns before it writes and restores them
' afterwards.
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Configuration
Imports Microsoft.Win32
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid


Public Class Default_ST
    Inherits System.Web.UI.Page

    '''<summary>
    '''Export_Button control.
    '''</summary>
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Button1 control.
    '''</summary>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''WaitingPopup1 control.
    '''</summary>
    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup

    '''<summary>
    '''GridGroupingControl_WSTM control.
    '''</summary>
    Protected WithEvents GridGroupingControl_WSTM As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridGroupingControl

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''wgrdata control.
    '''</summary>
    Protected WithEvents wgrdata As Global.System.Web.UI.WebControls.SqlDataSource

    ''' <summary>
    ''' Shared helper used for all logging here, both to the application log through Log and to the
    ''' event log through WriteToEventLog.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim EnableVerify As Boolean = False
    Const ModuleName As String = "Default_ST.aspx.vb"

    Dim MAX_TEMPERATURE As Decimal = 1371.44D
    Dim MIN_TEMPERATURE As Decimal = -199.93D

    Dim NodeSampleIntervalCount As Integer = 4
    Dim BatteryVoltageTripLimit As Integer = 50
    Dim RSSIFairThreshold As Integer = 18
    Dim RSSIPoorThreshold As Integer = 9

    ''' <summary>
    ''' Passes the six threshold fields to the stored procedure, loads the full result into a
    ''' DataTable and binds it to the grid. On any failure the error is logged and the grid is left
    ''' without new data, so the page still renders.
    ''' </summary>
    Private Sub GetData()
        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim SQLText As String = String.Empty

        Dim conn As SqlConnection = Nothing
        Try
            conn = New SqlConnection(ConnectionString)
            SQLText = "sp_WSTM_Readings"
            conn.Open()
            Dim command As New SqlCommand(SQLText, conn)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.AddWithValue("@batteryThreshold", BatteryVoltageTripLimit)
            command.Parameters.AddWithValue("@RSSIFairThreshold", RSSIFairThreshold)
            command.Parameters.AddWithValue("@RSSIPoorThreshold", RSSIPoorThreshold)
            command.Parameters.AddWithValue("@OfflineInterval", NodeSampleIntervalCount)
            command.Parameters.AddWithValue("@MAXTempLimit", MAX_TEMPERATURE)
            command.Parameters.AddWithValue("@MINTempLimit", MIN_TEMPERATURE)

            ' DataTable.Load reads every row before the reader is closed. The table therefore
            ' holds the data on its own once it is bound to the grid.
            Dim reader As SqlDataReader = command.ExecuteReader()
            Dim dt As New DataTable()
            dt.Load(reader)
            reader.Close()

            GridGroupingControl_WSTM.DataSource = dt
            GridGroupingControl_WSTM.DataBind()

            conn.Close()
        Catch ex As Exception
            ' conn is still Nothing if the SqlConnection constructor threw, so the close is
            ' guarded.
            If conn IsNot Nothing Then
                conn.Close()
            End If
            globalObject.Log("GetData() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub
    ''' <summary>
    ''' Init runs before Load, so the registry overrides are applied and the grid is bound before
    ''' Page_Load and ShowHideColumns work with its column descriptors.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        'Get Process settings from registry
        ' Using releases the key even when a value does not convert; a missing key (Nothing) keeps
        ' every default declared on the fields.
        Using RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            If RegistryKey IsNot Nothing Then
                ' Each value is read only when it is present and non-empty, and VB's implicit
                ' conversion turns the registry value into the field's Integer type.
                If RegistryKey.GetValue("NodeSampleIntervalCount") <> "" Then
                    NodeSampleIntervalCount = RegistryKey.GetValue("NodeSampleIntervalCount")
                End If
                If RegistryKey.GetValue("Low_Batt_Voltage_Trip_Limit") <> "" Then
                    BatteryVoltageTripLimit = RegistryKey.GetValue("Low_Batt_Voltage_Trip_Limit")
                End If

                If RegistryKey.GetValue("RSSI_Fair_Threshold") <> "" Then
                    RSSIFairThreshold = RegistryKey.GetValue("RSSI_Fair_Threshold")
                End If

                If RegistryKey.GetValue("RSSI_Poor_Threshold") <> "" Then
                    RSSIPoorThreshold = RegistryKey.GetValue("RSSI_Poor_Threshold")
                End If

                If RegistryKey.GetValue("WSTM_MAX_Temperature_Limit") <> "" Then
                    ' CDec parses the registry value into a Decimal, so a stored value such as
                    ' 1000.5 becomes the upper limit 1000.5D that is sent to the procedure.
                    MAX_TEMPERATURE = CDec(RegistryKey.GetValue("WSTM_MAX_Temperature_Limit"))

                End If

                If RegistryKey.GetValue("WSTM_MIN_Temperature_Limit") <> "" Then
                    MIN_TEMPERATURE = CDec(RegistryKey.GetValue("WSTM_MIN_Temperature_Limit"))

                End If
                RegistryKey.Close()
            End If
        End Using

        'Load Data...
        GetData()
    End Sub

    ''' <summary>
    ''' The layout work runs only on the first request, while the alarm button is re-queried on
    ''' every request, including postbacks such as the export click. Exceptions are logged, not
    ''' rethrown.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        Try
            If Not IsPostBack Then

                'Load the data when the page loaded only
                LoadDefault()

            End If

            UpdateAlarmStatus()

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the TimeStamp column to a month/day/year 24-hour display format and turns off text
    ''' wrapping in all cells. It then hands column visibility to ShowHideColumns.
    ''' </summary>
    Private Sub LoadDefault()

        DirectCast(GridGroupingControl_WSTM.TableDescriptor.Columns.GetColumnDescriptor("TimeStamp").Appearance.AnyCell, GridStyleInfo).Format = "MM/dd/yyyy HH:mm:ss"

        DirectCast(GridGroupingControl_WSTM.Appearance.AnyCell, GridStyleInfo).WrapText = False
        GridGroupingControl_WSTM.PageSize = -1
        GridGroupingControl_WSTM.CurrentPage = 0
        GridGroupingControl_WSTM.TableDescriptor.AllowColumnResize = True


        ShowHideColumns()

    End Sub
    ''' <summary>
    ''' Column visibility comes from the WSTM_Columns cookie when it exists. Each key whose value is
    ''' "Hide" is removed from the visible columns, for example RSSI=Hide drops the RSSI column, and
    ''' any other value leaves that column as it is.
    ''' </summary>
    Private Sub ShowHideColumns()

        If Not Request.Cookies("WSTM_Columns") Is Nothing Then

            Dim collection As NameValueCollection = Request.Cookies("WSTM_Columns").Values

            For Each key As Object In collection.Keys
                Dim values As String() = collection.GetValues(key)
                For Each Value As String In values
                    If Value = "Hide" Then
                        GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove(key)
                    End If
                Next
            Next
        Else
            ' With no cookie, nine columns are shown and eight are removed by name, so the default
            ' view leaves out location, type, RSSI and similar detail columns.
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("TimeStamp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("DeviceID")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Name")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Manufacturer")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Size")

            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("InletTemp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("OutletTemp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Battery")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Condition")


            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("Location")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("Type")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("Application")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("Pressure")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("Model")

            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("DeltaTemp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("RSSI")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Remove("ColdJunctionTemp")

        End If
        ' Acts as a fallback: if the cookie hid every column, the same nine default columns are
        ' added back so the grid is never empty.
        If GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Count = 0 Then
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("TimeStamp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("DeviceID")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Name")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Manufacturer")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Size")

            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("InletTemp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("OutletTemp")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Battery")
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Add("Condition")

        End If

    End Sub

    ''' <summary>
    ''' Sets the button to Color.Red when any row in WSTMExcursionDetect has Excursion = 'TRUE', and
    ''' to Color.Lime otherwise. The text is the same in both cases. On an error the button keeps
    ''' whatever appearance it already had.
    ''' </summary>
    Private Sub UpdateAlarmStatus()
        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim SQLText As String = "SELECT * FROM WSTMExcursionDetect where Excursion = 'TRUE'"
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim command As New SqlCommand(SQLText, conn)

                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    Button1.BackColor = Color.Red
                    Button1.[Text] = "Alarm Status"
                Else
                    Button1.BackColor = Color.Lime
                    Button1.[Text] = "Alarm Status"
                End If

                conn.Close()
            End Using

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the cell background from the row's condition text, with one fixed color for Blowing
    ''' and Flooded and separate ones for the other listed values. Unlisted values get white, and a
    ''' Nothing condition leaves the style unchanged. It is called only for rows that are neither
    ''' offline nor out of range.
    ''' </summary>
    Private Sub ColorCondition(ByVal e As GridTableCellStyleInfoEventArgs, ByVal conditionString As String)

        If conditionString IsNot Nothing Then
            Select Case conditionString
                Case "Blowing", "Flooded"
                    DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&HFF, &H99, &H66)
                Case "Leaking"
                    DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&HFF, &HCC, &H33)
                Case "Out of Service"
                    DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&H66, &HCC, &HFF)
                Case "No Data"
                    DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&HCC, &HCC, &HCC)
                    ' For "No Data" rows, only the Condition cell has its value set to the
                    ' condition text. The other cells only get the background.
                    If e.TableCellIdentity.Column.Name = "Condition" Then
                        DirectCast(e.Style, GridStyleInfo).CellValue = conditionString
                    End If
                Case Else
                    DirectCast(e.Style, GridStyleInfo).BackColor = Color.White
            End Select
        End If

    End Sub

    ''' <summary>
    ''' The grid raises this for each cell as it renders. Header cells are left-aligned and marked
    ''' handled, and data cells are formatted below.
    ''' </summary>
    Protected Sub GridGroupingControl_WSTM_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WSTM.QueryCellStyleInfo

        If e.TableCellIdentity.TableCellType = GridTableCellType.ColumnHeaderCell Then
            DirectCast(e.Style, GridStyleInfo).HorizontalAlignment = GridHorizontalAlignment.Left
            e.Handled = True
        End If


        ' Both normal and alternate data rows get the same treatment. Condition, OfflineStatus,
        ' RangeStatus and Precision are read from the row's record, so the procedure's result must
        ' contain those fields.
        If e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell Then
            Dim conditionString As String
            Dim record As Syncfusion.Grouping.Record = e.TableCellIdentity.DisplayElement.ParentRecord

            ' A DBNull field turns into an empty string through ToString, so a missing status
            ' simply fails the "Offline" and "Out" tests below.
            conditionString = record.GetValue("Condition").ToString()

            Dim OfflineStatus As String = record.GetValue("OfflineStatus").ToString()
            If OfflineStatus Is Nothing Then
                OfflineStatus = ""
            End If

            Dim RangeStatus As String = record.GetValue("RangeStatus").ToString()
            If RangeStatus Is Nothing Then
                RangeStatus = ""
            End If

            ' The precision is the number of decimals for temperature cells. A null value or -1
            ' falls back to one decimal.
            Dim precision As Integer = 1
            If record.GetValue("Precision") Is DBNull.Value Then
                precision = 1
            Else
                precision = CInt(record.GetValue("Precision"))
                If precision = -1 Then
                    precision = 1
                End If

            End If

            'Formatting numeric values according to percision
            If (e.TableCellIdentity.Column.Name = "InletTemp" Or e.TableCellIdentity.Column.Name = "OutletTemp" Or e.TableCellIdentity.Column.Name = "DeltaTemp" Or e.TableCellIdentity.Column.Name = "ColdJunctionTemp") Then
                ' Empty temperature cells are left alone because FormatNumber cannot convert an
                ' empty string. With precision 2, a value of 23.456 is shown as 23.46.
                If DirectCast(e.Style, GridStyleInfo).CellValue.ToString() = "" Then
                Else
                    DirectCast(e.Style, GridStyleInfo).CellValue = FormatNumber(DirectCast(e.Style, GridStyleInfo).CellValue, precision)
                End If
            End If

            ' The checks run in priority order: offline first, then out of range, then condition
            ' coloring. An offline row's Condition cell showing Leaking becomes "Offline
            ' (Leaking)".
            If OfflineStatus = "Offline" Then
                DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&HFF, &HFF, &H99)

                'only change the condition column value
                If e.TableCellIdentity.Column.Name = "Condition" Then
                    DirectCast(e.Style, GridStyleInfo).CellValue = OfflineStatus + " (" + DirectCast(e.Style, GridStyleInfo).CellValue.ToString() + ")"
                End If

            ElseIf RangeStatus = "Out" Then
                DirectCast(e.Style, GridStyleInfo).BackColor = Color.FromArgb(&HFF, &HFF, &H99)

                'only change the temperature column value
                If e.TableCellIdentity.Column.Name = "InletTemp" Or e.TableCellIdentity.Column.Name = "OutletTemp" Or e.TableCellIdentity.Column.Name = "DeltaTemp" Or e.TableCellIdentity.Column.Name = "ColdJunctionTemp" Then
                    DirectCast(e.Style, GridStyleInfo).CellValue = "-"
                End If
                'only change the condition column value
                If e.TableCellIdentity.Column.Name = "Condition" Then
                    DirectCast(e.Style, GridStyleInfo).CellValue = "Out of Range (" + DirectCast(e.Style, GridStyleInfo).CellValue.ToString() + ")"
                End If
            Else
                ColorCondition(e, conditionString)
            End If
            ' Marking the event handled keeps the style changes made here for this data cell.
            e.Handled = True
        End If


    End Sub

    ''' <summary>
    ''' Only records that the load cycle finished, which is useful when tracing a request in the
    ''' log.
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)
    End Sub

    'Export button click
    'WSTM-217, TALVITRA-191: Data alignment issue in .xls
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click

        ' The visible columns are reset so the export is not limited by the user's hidden columns,
        ' then ShowHideColumns reapplies the cookie layout for the page. If Export ends the
        ' response by aborting the thread, the lines after it in the Try block do not run.
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try
            GridGroupingControl_WSTM.TableDescriptor.VisibleColumns.Reset()

            'Only GRID summary /Data in the .xls will be exported
            Dim exporter As New GridExcelExport(GridGroupingControl_WSTM, "WSTMReadings.xls")
            ' With nested-table export off, only the top-level grid rows are written to the file.
            exporter.ExportNestedTable = False
            exporter.Export()

            'going back to web page after export data
            ShowHideColumns()

            globalObject.Log("exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            ' Any other failure is written both to the Windows event log and to the application
            ' log. The export is not retried.
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

End Class
