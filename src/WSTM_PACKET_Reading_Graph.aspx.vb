' Serves a web page that plots node readings as line series on a server-rendered chart over a
' chosen date and time window. On every request, Page_Load restyles the chart, clears its series
' and, while UpdateGraph is True, calls AddNode. AddNode orders the requested node ids with
' NodeOrderlist, fetches all their rows in one table from globalObject, splits that table per
' node, turns each part into an X/Y table with GetData and binds it as a series. Control events
' mostly change inputs or the UpdateGraph flag, and some call Page_Load again so the chart is
' rebuilt after the change. A query string with CR=1 sets the window and node list from its own
' values through CreateImage, and chart events format tooltips and X axis labels from each series'
' bound data model.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Globalization
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Configuration
Imports System.Web.UI.WebControls.Calendar
Imports Syncfusion.Windows.Forms.Chart
Imports ChartImportData
Imports Syncfusion.Web.UI.WebControls.Chart

Public Class Graph_Diagnostic_WSTM
    Inherits System.Web.UI.Page

    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Add_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents StartNodeID_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SelectedNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents StartDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl
    Protected WithEvents StartTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents EndDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl
    Protected WithEvents EndTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents AutoScale_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Min_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Tooltip_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Max_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Legend_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents YAXISZOOM_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents AddNode_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Remove_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ResetZoom_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Log_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu
    Protected WithEvents Update_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Chart1 As Global.Syncfusion.Web.UI.WebControls.Chart.ChartWebControl
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    ''' <summary>
    ''' One helper object per page instance; its Log, Error_Message, culture, node list and reading
    ''' query members are used throughout the page.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Starts True on every request because a new page object serves each one; only
    ''' Menu1_MenuItemClick sets it False, and Page_Load skips drawing while it is False.
    ''' </summary>
    Dim UpdateGraph As Boolean = True
    Private Const ModuleName As String = "Graph_Diagnostic_WSTM"
    ''' <summary>
    ''' Read once when the page object is built; NodeOrderlist and GetTotalRowCount open their own
    ''' connections with it.
    ''' </summary>
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    ''' <summary>
    ''' Besides the normal Load event, AutoScale_CheckBox_CheckedChanged, ResetZoom_Button_Click and
    ''' Menu1_MenuItemClick call this again after it has already run, so one postback can build the
    ''' chart twice; ClearAllGraph and AddNode's Series.Clear make the last pass the one rendered.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        ErrorDisplay_Label.Text = ""

        If (Not Page.IsPostBack) Then

            ' The first visit defaults the window to two hours back through one hour ahead. The
            ' hour and the date each come from the shifted time, so at 23:30 the start is "21:00"
            ' that day and the end is "0:00" on the next day.
            StartTime_DropDownList.SelectedValue = (Now.AddHours(-2).Hour).ToString & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = (Now.AddHours(1).Hour).ToString & ":00"
            EndDT_TextBox.Value = Now.AddHours(1).Date
            FillNodeList()

            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Svg

        End If

        'Syncfusion chart control
        InitializeControlSettings()

        ' Runs even when drawing is skipped, so a pass with UpdateGraph False or an empty node box
        ' ends with no series.
        ClearAllGraph()

        Dim strToDatetime As String
        Dim strFromDatetime As String
        Dim Category As String
        Dim FilePath As String
        Dim SiteID As String
        Dim NodeID As String
        Dim StartDate As String
        Dim EndDate As String

        ' strToDatetime holds the window start and strFromDatetime its end; each joins the
        ' calendar text with the chosen hour, such as a date followed by "14:00".
        strToDatetime = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue

        strFromDatetime = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue
        If UpdateGraph Then
            AddNode(strToDatetime, strFromDatetime)   'plot the graph
        End If

        'Check for if Chart has any series and set Legend visibility
        If Chart1.Series.Count = 0 Then
            ' With nothing plotted, the legend text is blanked and the legend hidden even when
            ' Legend_CheckBox is checked, overriding what UpdateChartUserSettings set.
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        SiteID = Request.QueryString("SID")
        NodeID = Request.QueryString("NID")
        FilePath = Request.QueryString("FP")
        StartDate = Request.QueryString("SD")
        EndDate = Request.QueryString("ED")

        ' Request.QueryString gives Nothing for a missing key and VB compares Nothing as equal to
        ' "", so absent and empty values both take these defaults.
        If (NodeID = "") Then
            NodeID = "1-255"
        End If
        If (SiteID = "") Then
            SiteID = "0"
        End If
        If (StartDate = "") Then
            ' Assigning a Date to a String converts it with the current culture, the same culture
            ' the later CDate calls parse with.
            StartDate = Now.AddDays(-1).Date
        End If
        If (EndDate = "") Then
            EndDate = Now.Date
        End If
        Category = Request.QueryString("CR")
        ' Only CR=1 triggers the query-string path; any other value, or none, leaves the chart
        ' built from the form controls above.
        If (Category = "1") Then
            CreateImage(SiteID, NodeID, FilePath, StartDate, EndDate)
        End If
    End Sub

    ''' <summary>
    ''' Reapplied on every request before anything is drawn, then finishes with the checkbox-driven
    ''' settings in UpdateChartUserSettings.
    ''' </summary>
    Private Sub InitializeControlSettings()
        ' ''code to be moved to designer
        'Chart properties
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)

        Chart1.LegendPosition = ChartDock.Right
        Dim palette() As Color = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, _
            Color.Black, Color.Brown, Color.BurlyWood, Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, _
            Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}
        ' Setting Palette to Custom on the next line makes the chart take its series colours from
        ' this array.
        Chart1.CustomPalette = palette
        Chart1.Palette = ChartColorPalette.Custom

        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.None     'Equivalent to ChartBorderAppearance.Type = none
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold)
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        ' X zooming is always on; Y zooming follows YAXISZOOM_CheckBox in UpdateChartUserSettings,
        ' and ResetZoom_Button_Click returns both zoom factors to 1.
        Chart1.EnableXZooming = True

        Chart1.PrimaryXAxis.HidePartialLabels = True
        ErrorDisplay_Label.Text = ""
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Reads the checkboxes and calendars; ASP.NET loads posted control values before Load, so
    ''' these reflect the user's latest choices.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            'Apply selected settings from the user on reload or post back
            If YAXISZOOM_CheckBox.Checked = True Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If
            If Legend_CheckBox.Checked = True Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Series
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            'Check for if Chart has any series and set Legend visibility
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            'Set the range of the chart's x axis from the selected start and end dates
            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime
            ' Only the calendar text is used here, not the hour lists, so the axis spans whole
            ' days. CDate parses with the current culture, and blank or unparsable text throws
            ' into the catch, which skips the tooltip, log scale and title settings that follow.
            Dim StartDate As Date = CDate(StartDT_TextBox.Text)
            Dim EndDate As Date = CDate(EndDT_TextBox.Text)
            Dim min As Double = StartDate.ToOADate()
            Dim max As Double = EndDate.ToOADate
            ' The axis gets ten intervals: a one-day span is 1.0 in OLE date units, giving 0.1,
            ' about 2.4 hours per step.
            Dim interval As Double = (max - min) / 10

            Chart1.PrimaryXAxis.Range = New MinMaxInfo(min, max, interval)

            If Tooltip_CheckBox.Checked = True Then
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If
            ' Only switches the Y axis to logarithmic; GetData then drops zero readings, because a
            ' log axis cannot show zero.
            If Log_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
            End If
            Chart1.Text = "WSTM Node Packet Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "WSTM NodeID"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the form's window and node list with the query-string values and plots them;
    ''' StartDate and EndDate are passed as whole strings, so no hour selection applies here.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ClearAllGraph()

        StartDT_TextBox.Text = StartDate
        EndDT_TextBox.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID
        AddNode(StartDate, EndDate)
        ' With SID 0 and the default NID, the name ends in "\NodeReading_0_1-255.png".
        Dim ImageFileName As String = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"

    End Sub

    ''' <summary>
    ''' Start and end arrive as text in the user's format; they are reparsed here for the database
    ''' and passed unchanged to GetData for the axis range.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)

        ' Returns before BeginUpdate, so no EndUpdate is needed; series removed by ClearAllGraph
        ' stay removed.
        If SelectedNodeID_TextBox.Text = "" Then
            Return
        End If

        Chart1.Series.BeginUpdate()
        Chart1.Series.Clear()

        Try
            Dim cultureName As String

            Dim endDT As DateTime
            Dim startDT As DateTime

            Dim USstartDate As String
            Dim USEndDate As String

            ' A language such as "fr-FR" drives parsing with that culture, while one without a
            ' region part falls back to the thread's current culture. The result is rewritten in
            ' en-US form, so day 3 of month 5 entered day-first becomes month-first text for the
            ' SQL parameters.
            cultureName = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") = True Then
                startDT = DateTime.Parse(StartDate, New CultureInfo(cultureName))
            Else
                startDT = DateTime.Parse(StartDate)
            End If
            USstartDate = startDT.ToString(New CultureInfo("en-US"))

            If cultureName.Contains("-") = True Then
                endDT = DateTime.Parse(EndDate, New CultureInfo(cultureName))
            Else
                endDT = DateTime.Parse(EndDate)
            End If
            USEndDate = endDT.ToString(New CultureInfo("en-US"))

            Dim strSeriesName As String = ""
            'variable to track row count for each returned node data
            Dim RowCount As Integer = 0
            Dim nodeId As Integer = 0
            Dim RemainingSeriesName As String = ""
            ' GetNodeList turns the box text into ids. With two or more ids, NodeOrderlist on the
            ' next line drops those without readings in the window and returns the rest in
            ' descending id order.
            Dim Node_List As Generic.List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            'Find out the plotting order of the nodes
            Dim NodeOrderIdList As Generic.List(Of Integer) = NodeOrderlist(Node_List, USstartDate, USEndDate)

            ' Joins the ordered ids with commas and no trailing comma: 7 then 3 gives "7,3".
            Dim strNodeIDStart As New StringBuilder
            'Loop for building the list of node ids
            For i = 0 To NodeOrderIdList.Count - 1

                'Modify the select statement below or easier approach is to concatenate strings
                If i <> 0 Then
                    strNodeIDStart.Append(",")
                    strNodeIDStart.Append(NodeOrderIdList(i))
                Else
                    strNodeIDStart.Append(NodeOrderIdList(i))
                End If

            Next
            ' A single query brings rows for all nodes; the loop below splits them per node
            ' instead of querying each one.
            Dim DT_FirstDataTable As DataTable = globalObject.GetDataForGraph_WSTM(strNodeIDStart.ToString, USstartDate, USEndDate, "")

            'Loop for adding series of each node
            For j = 0 To NodeOrderIdList.Count - 1
                nodeId = NodeOrderIdList(j)
                RemainingSeriesName = ""

                'Below is code that bounds the for loop to go thru only those nodes should be plotted
                'how it may work
                'user types in node id and we have a string of node id or a list of nodeids to be plotted
                'we would pass that list of nodeids into this for loop and j will do calculation only on those nodes

                RowCount = 0

                'Either use Select statement to create a new datatable or use the filter below on the datatable

                Dim view = DT_FirstDataTable.DefaultView
                ' DeviceID is matched as a number. ToTable copies only the matching rows, so the
                ' shared table keeps every row for later nodes, while its view filter is replaced
                ' on each pass.
                view.RowFilter = "DeviceID=" & nodeId.ToString()
                Dim DT_view As DataTable = view.ToTable()
                RowCount = DT_view.Rows.Count
                ' A node with no rows in the window gets no series at all, not an empty one.
                If RowCount = 0 Then
                    'if rowcount is 0 then no data is selected for the id and hence continue
                    Continue For
                Else
                    ' GetData fills RemainingSeriesName ByRef from column 4 of the last row it
                    ' keeps; if it keeps none, the name stays "" and the series becomes, for
                    ' example, "12-".
                    Dim DT As DataTable = GetData(nodeId, StartDate, EndDate, RemainingSeriesName, DT_view)
                    ' Series names take the form id-name, so 12 and "Pump" give "12-Pump";
                    ' series_PrepareStyle later splits on "-" to show only the id.
                    strSeriesName = nodeId & "-" & RemainingSeriesName

                    ' Series were cleared above, so a match means this id already appeared earlier
                    ' in NodeOrderIdList, and the repeat is skipped.
                    Dim index As Integer = ContainsSeries(strSeriesName)

                    If index > -1 Then
                        Continue For
                    End If
                    Dim series As ChartSeries

                    series = New ChartSeries(strSeriesName, ChartSeriesType.Line)
                    ' Binds the X and Y columns of the table from GetData as the series' data.
                    Dim model As New ChartOversizedDataBindModel(Chart1, DT, "X", "Y")

                    InitChartBasedOnModel(model)
                    series.SeriesModel = model
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle

                    Chart1.Series.Add(series)
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    ' Small circular markers take the series' colour for both fill and border, and
                    ' point text stays hidden.
                    series.Style.Symbol.Size = New Size(3, 3)
                    series.Style.Symbol.Shape = ChartSymbolShape.Circle
                    series.Style.Symbol.ResetColor()
                    series.Style.Symbol.Color = series.BackColor
                    series.Style.DisplayText = False
                    series.Style.Symbol.Border.Color = series.BackColor

                    If Tooltip_CheckBox.Checked = True Then
                        ' series_PrepareStyle later sets this format to "{2}" and builds each
                        ' point's tooltip text itself.
                        series.PointsToolTipFormat = "{1}{2}"
                    End If

                End If

            Next
            Chart1.Series.EndUpdate()
        Catch ex As Exception
            ' Ends the update on failure too, so the chart is not left mid-update; series added
            ' before the failure stay.
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Called once per series with the same settings, so every series sets the same Y range.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)

        'code to draw the y axis with auto range and range from min to max
        Try
            ' Auto lets the chart size the Y axis to the data; Set uses the Min and Max boxes.
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set

                ' The fixed range runs from Min to Max in ten steps. Min 100 and Max 110
                ' step by 1. Blank or non-numeric text makes CDbl throw; the catch logs it and
                ' shows the error label.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Copies the node's rows into a two-column table of X timestamps and Y readings, then resets
    ''' the X axis range. Columns are read by position (0 is the timestamp, 4 the series name text,
    ''' 5 the reading), so the column order from GetDataForGraph_WSTM matters.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal Node_DataTable As DataTable) As DataTable
        Try

            'return datatable 
            Dim sdate As DateTime = CDate(StartDate)
            Dim FromDate As DateTime = CDate(EndDate)
            Dim NODEID_DataTable As DataTable = New DataTable
            Dim column As DataColumn = New DataColumn("X", GetType(System.DateTime))
            NODEID_DataTable.Columns.Add(column)

            NODEID_DataTable.Columns.Add(New DataColumn("Y"))

            Dim rowValue As Double

            rowValue = 0
            For i = 0 To Node_DataTable.Rows.Count - 1
                ' With a log axis, zero readings are skipped because the logarithm of zero has no
                ' value; all other readings pass through.
                If (Log_CheckBox.Checked = True AndAlso (Node_DataTable.Rows(i).Item(5) = 0)) Then
                    Continue For
                End If


                ' Overwritten on every kept row, so the last kept row's value names the series.
                SeriesName = Node_DataTable.Rows(i).Item(4)

                Dim Datevalue As Date = Node_DataTable.Rows(i).Item(0)
                rowValue = Node_DataTable.Rows(i).Item(5)
                Dim NewDataRow As DataRow = NODEID_DataTable.NewRow
                NewDataRow.Item(0) = Datevalue
                NewDataRow.Item(1) = rowValue
                NODEID_DataTable.Rows.Add(NewDataRow)
            Next

            ' The X range is reset per node to the window that was read, hours included, which
            ' replaces the whole-day span of UpdateChartUserSettings.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            ' StartDate and EndDate here include the hour, so the span is the exact window; CDate
            ' uses the current culture, unlike the en-US strings sent to the database.
            Dim StartDate1 As Date = CDate(StartDate)
            Dim EndDate1 As Date = CDate(EndDate)
            Dim min As Double = StartDate1.ToOADate()
            Dim max As Double = EndDate1.ToOADate
            Dim interval As Double = (max - min) / 10

            Chart1.PrimaryXAxis.Range = New MinMaxInfo(min, max, interval)

            Return NODEID_DataTable
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        ' Reached only after an exception, which leaves the error label set and gives AddNode
        ' Nothing as the table for the series.
        Return Nothing
    End Function

    'Event handler which formats the point tooltip for a series
    Private Sub series_PrepareStyle(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            ' The tooltip shows the id part of the series name, the point's time in the current
            ' culture and the reading with no decimals: series "12-Pump" at 23.6 shows 12, the
            ' time and 24, separated by line breaks.
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartOversizedDataBindModel = CType(series.SeriesModel, ChartOversizedDataBindModel)
            If True Then
                Dim xdate As Date
                Dim ydata() As Double

                Dim yv1 As Double
                ' handle tooltop
                series.PointsToolTipFormat = "{2}"

                If args IsNot Nothing Then
                    xdate = CDate(model.GetXData(args.Index))
                    ydata = model.GetY(args.Index)
                    yv1 = ydata(0)
                    args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(xdate) & ";<br/>" & yv1.ToString("F0")
                End If

                ' Handled tells the chart to use the style as set here.
                args.Handled = True
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Plain DateTime.ToString, so labels and tooltips follow the culture that InitializeCulture
    ''' passes to SetCulture.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As Date) As String
        Return dtX.ToString()
    End Function


    ''' <summary>
    ''' Returns the input list unchanged when it holds zero or one id or the query returns no rows;
    ''' otherwise it returns only ids that have a reading in the window, sorted by DeviceID
    ''' descending.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As Generic.List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As Generic.List(Of Integer)

        Dim i As Integer = 0
        Dim list As New StringBuilder

        ' Ids 3, 7 and 5 become "3,7,5" for the IN clause.
        For i = 0 To NodeIDListCol.Count - 1
            list.Append(NodeIDListCol(i))
            If i < NodeIDListCol.Count - 1 Then
                list.Append(",")
            End If
        Next


        Dim stSql As String = ""
        'New logic for the graph plotting order of nodes based upon the graph start time
        Dim newListOfNodesToPlot As New Generic.List(Of Integer)
        If NodeIDListCol.Count <= 1 Then

            newListOfNodesToPlot = NodeIDListCol

            Return newListOfNodesToPlot
        End If
        ' The inner query finds each device's latest timestamp between the parameters. Joining
        ' back on DeviceID and that timestamp keeps one row per device, or more if two readings
        ' share that time, in which case the id repeats in the result. Only column 0, DeviceID, is
        ' read.
        stSql = "select" & vbTab & "re.DeviceID, re.timestamp, re.InletTemp" & _
            " from    dbo.WSTMReadings_EngValue re Join (" & _
            " SELECT" & vbTab & "DeviceID, MAX([timestamp]) AS [timestamp]" & _
            " FROM dbo.WSTMReadings_EngValue" & _
            " where timestamp between @StartDatetime and @EndDatetime" & _
            " Group BY DeviceID ) reMax ON re.DeviceID = reMax.DeviceID" & _
            " AND re.timestamp = reMax.timestamp" & _
            " where" & vbTab & "re.DeviceID in (" & list.ToString & ") " & _
            " order by re.DeviceID DESC "


        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()

                Dim Command As SqlCommand = New SqlCommand(stSql, connection)
                ' The window bounds go in as parameters holding the en-US text that AddNode built,
                ' while the id list is spliced into the SQL text.
                Command.Parameters.AddWithValue("@StartDatetime", stDatetime)
                Command.Parameters.AddWithValue("@EndDatetime", edDatetime)
                Dim reader As SqlDataReader = Command.ExecuteReader()

                If reader.HasRows = False Then
                    ' Returning inside Using still disposes the connection.
                    Return NodeIDListCol
                End If
                While reader.Read()
                    ' With readings only for 3 and 7 out of "3,7,5", the list becomes 7, 3.
                    newListOfNodesToPlot.Add(reader(0))
                End While

                connection.Close()
            End Using

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        ' After an exception, this holds whatever was read before it, possibly nothing, and
        ' AddNode then plots no series.
        Return newListOfNodesToPlot


    End Function


    ''' <summary>
    ''' Counts readings for one device between the two bounds; gives 0 when the query returns no
    ''' rows or fails before a value is read.
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim RowCount As Integer = 0
        Dim stSql As String = ""
        stSql = "select count(*) as count" & _
                " from WSTMReadings_EngValue" & _
                " where DeviceID in(" & NodeID & ") and timestamp between @StartDatetime and @EndDatetime"

        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim Command As SqlCommand = New SqlCommand(stSql, connection)
                Command.Parameters.AddWithValue("@StartDatetime", STDatetime)
                Command.Parameters.AddWithValue("@EndDatetime", EndDatetime)
                Dim reader As SqlDataReader = Command.ExecuteReader()

                If reader.HasRows = False Then
                    Return 0
                End If

                RowCount = 0
                While reader.Read()
                    ' count(*) returns a single row, so the loop sets the result once.
                    RowCount = reader(0)
                End While

                connection.Close()
            End Using
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return RowCount


    End Function

    ''' <summary>
    ''' Fills the node list on the first visit only. Items are "id-name", such as "12-Pump", after a
    ''' "Select" placeholder at index 0, and other handlers split on "-" to get the id back.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        Dim nodeConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim command As SqlCommand
        Dim reader As SqlDataReader

        Dim stSql As String = ""
        Dim ListItem As String = ""

        stSql = "select di.deviceid, di.name from deviceinfo di "

        Try
            Using connection As New SqlConnection(nodeConnectionString)
                connection.Open()
                command = New SqlCommand(stSql, connection)
                reader = command.ExecuteReader()

                If reader.HasRows = False Then
                    ' With no devices, only the "Select" item remains.
                    Return
                End If

                While reader.Read()
                    ListItem = reader(0) & "-" & reader(1)
                    StartNodeID_DropDownList.Items.Add(ListItem)
                End While

                connection.Close()
            End Using

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try


    End Sub
    ''' <summary>
    ''' Linear search by exact name; returns the first matching index or -1.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer

        For i = 0 To Chart1.Series.Count - 1
            If Chart1.Series(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function

    'Remove node from chart
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        ' Runs after Page_Load has drawn this postback's chart, so clearing here leaves the
        ' response without series; the node box keeps its ids, so the next postback draws them
        ' again.
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
        'Reset graph
        ResetGraph()
        Chart1.Series.Clear()


        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub
    'This is an approach to redraw the chart 
    'In genral if you want to keep the name of both the chart and series control, redraw chart image by modifying the stuff related to 
    'series by clearing and rebinding and changing the range
    'if you want to use new name, one approach may be to copy the chart property to a string e.g. string str = chart1.property, 
    'then delete the chart1 control with its series
    'then from xml take the create image code for chart control
    'append the chart property string by using, chart1.property = str + chart1.property
    'change the series control name from the TimeSeriesCollection
    'rebind that series control and set its property from TimeSeriesCollection
    'change the chart properties
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        ' The field is already True at this point; the postback itself makes Page_Load redraw from
        ' the current inputs.
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The loop's upper bound is fixed when the loop starts, so removing index 0 Count times
    ''' empties the collection.
    ''' </summary>
    Private Sub ClearAllGraph()
        For j = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub


    ''' <summary>
    ''' The Min and Max boxes are enabled only for a fixed scale, which is exactly when
    ''' InitChartBasedOnModel reads them; Page_Load is then called again to rebuild the chart.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScale_CheckBox.CheckedChanged

        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)


        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        UpdateGraph = True

        Page_Load(sender, e)
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Runs after Page_Load and does not call it again, so the new node list is drawn on the next
    ''' postback.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        'convert all the nodes in the dropdown list in a string
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""
            Dim i As Integer
            Dim ItemList As String = ""
            'Make sure we start with item zero otherwise we have a comma at the beginng of the list
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If
            ' Starts at index 1 to skip "Select", so items "Select", "3-A", "7-B" give "3,7"; with
            ' fewer than two items, the box stays empty.
            ItemList = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            For i = 2 To StartNodeID_DropDownList.Items.Count - 1
                ItemList = ItemList & "," & StartNodeID_DropDownList.Items(i).Text.Split("-"c)(0)
            Next


            'Assign the selected nodes to the SelecetedNodeID_Textbox
            SelectedNodeID_TextBox.Text = ItemList
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        ' Applies the same resets as ResetGraph, then runs Page_Load again to rebuild the chart.
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        Page_Load(sender, e)
    End Sub

    Private Sub ResetGraph()
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
    End Sub

    ''' <summary>
    ''' Appends the selected item's id part, the text before its first "-", after a comma, or sets
    ''' it alone when the box is empty.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        'Check for blank or space in SelectedNodeID_TextBox
        'Add the node Id to the SelectedNodeID_TextBox
        'The following logic is for single select drop down list.
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = (SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0))
        Else
            SelectedNodeID_TextBox.Text = (StartNodeID_DropDownList.Text.Split("-"c)(0))
        End If
    End Sub

    ''' <summary>
    ''' Only logs; the redraw comes from Page_Load, which runs on this postback before the click
    ''' handler.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        'Sets up the graph achises and calls add node to fill the series 
        'just calls the add node under page load
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub


    ''' <summary>
    ''' Only logs; UpdateChartUserSettings and AddNode read Tooltip_CheckBox on each load, so the
    ''' change takes effect through this postback's Page_Load.
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Only logs; UpdateChartUserSettings applies YAXISZOOM_CheckBox on each load.
    ''' </summary>
    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub


    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)

    End Sub


    ''' <summary>
    ''' Quick-range menu: an item's text is a day count, and the start date becomes the end date
    ''' minus that many days, so item "7" sets the start a week before the end. Non-numeric item
    ''' text makes CInt throw into the catch.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(sender As Object, e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True

            Dim day As Int32 = 0
            'If selected item is not blank, then add it to the currentfeature
            If e.Item.Text <> "" Then
                day = CInt(e.Item.Text)
            End If
            Dim cultureName As String
            Dim endDT As DateTime
            Dim startDT As DateTime

            Dim EndDate As String
            Dim StartDate As String
            cultureName = globalObject.FirstUserLanguage(Request)

            StartDate = StartDT_TextBox.Text
            EndDate = EndDT_TextBox.Text
            If cultureName.Contains("-") = True Then
                startDT = DateTime.Parse(StartDate, New CultureInfo(cultureName))
            Else
                startDT = DateTime.Parse(StartDate)
            End If

            If cultureName.Contains("-") = True Then
                endDT = DateTime.Parse(EndDate, New CultureInfo(cultureName))
            Else
                endDT = DateTime.Parse(EndDate)
            End If


            ' The Date is converted to text with the current culture; the start hour list is left
            ' as it was.
            StartDT_TextBox.Text = endDT.AddDays(-day)
            StartDT_TextBox.Value = endDT.AddDays(-day)
            ' The comparison uses the start parsed before this change, so it tests the old window;
            ' when that start was after the end, the Page_Load pass below clears the chart without
            ' drawing.
            If (startDT.CompareTo(endDT)) = 1 Then
                UpdateGraph = False
            End If
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub
    ''' <summary>
    ''' Formats only X axis labels, using the series with the most points, or the first of those on
    ''' a tie.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(sender As Object, e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation <> ChartOrientation.Horizontal) Then
            'Y axis
            Return
        End If

        'Count check
        If (Chart1.Series.Count = 0) Then
            Return
        End If

        Dim seriesCount As Integer = Chart1.Series.Count
        Dim maxPointsCount As Integer = 0
        Dim index As Integer = 0

        For i As Integer = 0 To seriesCount - 1
            If (Chart1.Series(i).Points.Count > maxPointsCount) Then
                maxPointsCount = Chart1.Series(i).Points.Count
                index = i
            End If
        Next

        Dim model As ChartOversizedDataBindModel = TryCast(Chart1.Series(index).SeriesModel, ChartOversizedDataBindModel)
        If (model Is Nothing) Then
            Return
        End If

        ' The label value is read two ways. Truncated, a value below the model's point count is
        ' taken as a point index and labelled with that point's time, so 42.7 with 500 points uses
        ' point 42; a larger value is taken as an OLE date, so 45000.5 becomes noon of that day.
        Dim count As Integer = CInt(Fix(e.Value))

        'For zoomed labels - OADate format is used
        Dim labelDate As Date = Date.FromOADate(e.Value)

        If (count < model.Count) Then
            Dim text As String
            'Averaged data model value
            Dim xValue As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
            text = GetFormattedLabelText(xValue)
            e.Label = text
        Else
            e.Label = GetFormattedLabelText(labelDate)
        End If
        'Handled for using updated label property
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Adds the chosen node's id to the comma list unless "Select" is chosen or the id is already
    ''' there.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If
        'Add the node Id to the SelectedNodeID_TextBox
        If SelectedNodeID_TextBox.Text <> "" Then
            ' The match is exact per comma piece: "3,7" already holds 7, but "3, 7" typed with a
            ' space does not match, so 7 would be added again.
            If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-"c)(0)) Then
                Exit Sub         'nodeId Already exists in the selection window
            End If
            SelectedNodeID_TextBox.Text = (SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0))
        Else
            SelectedNodeID_TextBox.Text = (StartNodeID_DropDownList.Text.Split("-"c)(0))
        End If

    End Sub


    ''' <summary>
    ''' Editing the start date by hand clears the selection of Menu1's top-level items, since the
    ''' window no longer follows a menu choice.
    ''' </summary>
    Protected Sub StartDT_TextBox_TextChanged(sender As Object, e As EventArgs) Handles StartDT_TextBox.TextChanged
        'Deselect all of the menu items
        For Each item As MenuItem In Menu1.Items
            item.Selected = False
        Next
    End Sub


    ' Special code to set the culture for this page.
    ' overriding InitializeCulture() which is called by Page.ProcessRequest()
    Protected Overrides Sub InitializeCulture()
        ' Runs early in request processing, before control values are loaded, so the culture is in
        ' place for CDate and date text in later events; the browser's first language, if any, is
        ' passed as both arguments to SetCulture.
        MyBase.InitializeCulture()
        Dim userLanguage As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            userLanguage = Request.UserLanguages(0)
        End If
        If (userLanguage <> "") Then
            globalObject.SetCulture(userLanguage, userLanguage)
        End If

    End Sub

End Class
