Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing
Imports System.ComponentModel
Imports System.Text
Imports System.Configuration
Imports System.Web
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Syncfusion.Web.UI.WebControls.Chart
Imports Syncfusion.Windows.Forms.Chart
Imports Syncfusion.Web.UI
Imports Syncfusion.Drawing

Partial Class Graph_UPSCurrent
    Inherits System.Web.UI.Page
    Dim globalObject As CGlobal = New CGlobal
    ''' <summary>
    ''' Starts as True on every request, so the first Page_Load always calls AddNode. Changing it in
    ''' a handler matters only when that handler calls Page_Load again. Menu1_MenuItemClick sets it
    ''' to False so that second pass skips plotting.
    ''' </summary>
    Private UpdateGraph As Boolean = True
    ''' <summary>
    ''' Read by name when the page object is built. If the entry is missing, the indexer returns
    ''' Nothing and reading ConnectionString on it throws before any event runs.
    ''' </summary>
    Private ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Passed as the third argument to every globalObject.Log call, so log entries can be traced
    ''' back to this page.
    ''' </summary>
    Private Const ModuleName As String = "Graph_UPSCurrent.aspx.vb"
    ''' <summary>The folder that report pictures (CR=1) are written into; the FP a request names must lie within it.</summary>
    Private Const REPORT_FOLDER As String = "C:\wgrlog"
    Dim zoomed_in As Boolean
    ''' <summary>
    ''' Taken from the query string in Page_Load and handed to every globalObject query call. It
    ''' stays empty when the request does not carry it.
    ''' </summary>
    Private DataType As String = ""

    ''' <summary>
    ''' Runs in this order on every request: read DataType; on the first request only, set default
    ''' times, fill the node list and set chart output; restyle the chart; empty the series; rebuild
    ''' them from the selected nodes and the date and hour controls; then, when CR is 1, save a
    ''' report image. Several event handlers call it again after changing controls. It is safe to
    ''' repeat because ClearAllGraph empties the series first.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        zoomed_in = False
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        globalObject.SetPageCache(Me)
        ErrorDisplay_Label.Text = ""
        ' Read before FillNodeList below, because that query already needs DataType.
        If Request.QueryString("DataType") IsNot Nothing Then
            DataType = Request.QueryString("DataType")
        End If


        If Not Me.Page.IsPostBack Then
            ' The start is two hours back, rounded down to the hour. At 14:35 the value is
            ' "12:00". Near midnight, at 00:30, the hour is 22 and the date is taken from the same
            ' shifted time, so it is the previous day. Date and hour therefore stay consistent.
            ' The dropdown must contain the "12:00"-style item, or assigning SelectedValue throws.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            ' The end is one hour ahead. At 23:20 this gives "0:00" with the following day's date.
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_TextBox.Value = Now.AddHours(1).Date

            'fill nodeDropdown
            FillNodeList()
            'set initial default Chart properties
            Chart1.AutoTempFileCleanUp = True
            ' Only set on the first request. Images are produced as PNG, and the chart's temporary
            ' image files are cleaned up automatically.
            Chart1.OutputFormat = ImageProviderOutputFormat.Png


        End If
        'This makes graph maintain the same size regardless of amount of series
        InitializeControlSettings()
        ' Empties the series collection so AddNode below starts from none and cannot stack a
        ' second copy of each line.
        ClearAllGraph()
        ' Joins the date text and the hour item with a space, for example the date text followed
        ' by " 12:00". AddNode parses this joined string with the user's culture.
        Dim startDate As String = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
        Dim endDate As String = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue
        'Automatically add first graph on fresh page load
        If UpdateGraph = True Then
            AddNode(startDate, endDate)
        End If
        'update chart again reflect node value deletion
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        Dim startStr As String
        Dim endStr As String
        Dim fp As String
        Dim strSiteID As String
        Dim strNodeID As String
        ' These parameters are only used in report mode, when CR is "1".
        strSiteID = Context.Request.QueryString("SID")
        strNodeID = Context.Request.QueryString("NID")
        fp = Context.Request.QueryString("FP")
        startStr = Context.Request.QueryString("SD")
        endStr = Context.Request.QueryString("ED")

        ' QueryString returns Nothing for a missing key. In VB, Nothing = "" is True, so these
        ' defaults apply both when a key is missing and when it is empty.
        If strNodeID = "" Then strNodeID = "1-255"
        If strSiteID = "" Then strSiteID = "0"
        ' The Date values are converted to text in the culture set by InitializeCulture. The
        ' default report range is yesterday midnight to today midnight.
        If startStr = "" Then startStr = Now.AddDays(-1).Date
        If endStr = "" Then endStr = Now.Date

        Dim CreateReport As String = Context.Request.QueryString("CR")
        ' Only the exact value "1" triggers the image. CreateImage rebuilds the chart for the
        ' report, so it replaces whatever Page_Load plotted above.
        If CreateReport = "1" Then
            CreateImage(strSiteID, strNodeID, fp, startStr, endStr)
        End If

    End Sub

    ''' <summary>
    ''' Sets the fixed appearance on every request. It ends with UpdateChartUserSettings so the
    ''' checkbox choices are applied last and take precedence.
    ''' </summary>
    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New BrushInfo(GradientStyle.BackwardDiagonal, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.BackwardDiagonal, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New BrushInfo(GradientStyle.BackwardDiagonal, Color.White, Color.White)
        Chart1.LegendPosition = Syncfusion.Windows.Forms.Chart.ChartDock.Bottom
        'from http://colorschemedesigner.com/#13132w0w0w0, after testing on graph
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood, Color.CadetBlue, Color.Chocolate, Color.Coral _
                                            , Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}

        ' Tells the chart to use the CustomPalette assigned above rather than a built-in palette.
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = Syncfusion.Windows.Forms.Chart.ChartBorderSkinStyle.None

        'view more options on http://help.syncfusion.com/ug_win_forms/Chart/Chart_Axis.html
        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray

        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New System.Drawing.Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New System.Drawing.Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None

        ' Date-time labels are long, so they are turned to stand vertically. With
        ' LabelIntersectAction None they are drawn as they are rather than being thinned out.
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold)


        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        ' X zooming is always on; Y zooming follows YAXISZOOM_CheckBox in UpdateChartUserSettings.
        Chart1.EnableXZooming = True

        'view tracking on http://help.syncfusion.com/ug_web_forms/Chart_Web/Charting_Basics.html
        Chart1.PrimaryXAxis.HidePartialLabels = True

        ErrorDisplay_Label.Text = ""

        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Updates chart based on user settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateChartUserSettings()
        ' Any failure, such as an unparseable date text, jumps to the Catch. Steps after the
        ' failing one, including tooltips and titles, are then skipped for this request.
        Try
            'by right, gridlines should show zoomlines, but it does not, the reverse works in syncfusion. See [http://streamhelp.com/understanding-chart-zooming/]
            If YAXISZOOM_CheckBox.Checked = True Then
                Chart1.EnableYZooming = True

            Else
                Chart1.EnableYZooming = False
            End If

            If Legend_CheckBox.Checked = True Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Symbol
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""

            End If
            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime
            ' The text boxes hold only a date, so both values are midnights. The axis spans whole
            ' days here; GetData later replaces this range with one that includes the hours.
            Dim evalStartDT As DateTime = CDate(StartDT_TextBox.Text)
            Dim evalEndDT As DateTime = CDate(EndDT_TextBox.Text)

            Dim startRange As Double = evalStartDT.ToOADate
            Dim endRange As Double = evalEndDT.ToOADate
            ' OADate values count days, so the interval is one fifteenth of the span. A one-day
            ' span gives 1/15 day, which is 96 minutes between major ticks.
            Dim range As Double = (endRange - startRange) / 15

            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(startRange, endRange, range)
            'Need this bit to show tooltip on graph
            If Tooltip_CheckBox.Checked = True Then
                ' CalcRegions must be on for the chart to work out point regions, which the
                ' tooltips built in series_PrepareStyle need.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If
            ' Only switches the axis on. GetData drops zero readings while this box is checked,
            ' because zero has no logarithm.
            If Log_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
            End If

            Chart1.Text = "UPS Bank Current Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "Bank Current(A)"

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the chart for one site and node selection and saves it as a PNG under FilePath. The
    ''' file is written only if the resolved folder lies inside REPORT_FOLDER. Writing the values
    ''' into the text boxes first matters, because AddNode reads SelectedNodeID_TextBox, and the
    ''' range code reads the date boxes.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        Try
            ClearAllGraph()
            StartDT_TextBox.Text = StartDate
            EndDT_TextBox.Text = EndDate
            SelectedNodeID_TextBox.Text = NodeID
            AddNode(StartDate, EndDate)

            ' With FP "C:\wgrlog\daily", SID "0" and NID "1-255", this gives
            ' C:\wgrlog\daily\NodeReading_0_1-255.png. An FP of Nothing leaves a path that starts
            ' at the drive root, which the check below rejects.
            Dim filename As String = FilePath + "\NodeReading_" + SiteID + "_" + NodeID + ".png"
            ' Both folders are taken through GetDirectoryName, so they are written alike where the
            ' runtime maps Windows paths (Mono).
            Dim baseFolder As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(REPORT_FOLDER + "\")) + System.IO.Path.DirectorySeparatorChar
            Dim fullFileName As String = System.IO.Path.GetFullPath(filename)
            ' GetFullPath has already resolved any ".." segments, so "C:\wgrlog\..\x" becomes C:\x
            ' and fails this test. The throw is handled by the Catch below: it logs, shows the
            ' error label and writes no file. The test ignores case, as Windows paths do.
            If Not (System.IO.Path.GetDirectoryName(fullFileName) + System.IO.Path.DirectorySeparatorChar).StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Image file name does not lie within the report folder.")
            End If
            'Comment: if file already exist, it will overwrite the file, but make sure you have the permission to the file in the folder
            Chart1.SaveImage(fullFileName)

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Plots one line per selected node in the following steps. It validates the range and parses
    ''' both ends with the user's culture, then re-writes them as en-US text for the queries. It
    ''' orders the nodes by their latest reading, fetches every node's rows in one call and splits
    ''' them per node. GetData turns each node's rows into an X/Y table bound to a series. An empty
    ''' selection does nothing.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        globalObject.Log("Enter AddNode()", "TALVITRAWebApp", ModuleName)

        ' AddNodes onload according node which is unchecked

        If SelectedNodeID_TextBox.Text = "" Then
        Else
            Dim err_msg As String = ""
            If globalObject.ValidateDate(StartDate, EndDate, err_msg) = False Then
                ErrorDisplay_Label.Text = err_msg
                ' This exit comes before BeginUpdate, so no EndUpdate is owed here.
                Exit Sub
            End If

            ' Paired with EndUpdate after the loop and again in the Catch, so a failure does not
            ' leave the collection in update mode.
            Chart1.Series.BeginUpdate()

            ' now clear the chart series collection for fresh update later on
            Chart1.Series.Clear()
            Try
                Dim startDT As DateTime
                Dim endDT As DateTime

                Dim culture = globalObject.FirstUserLanguage(Request)
                Dim myCultureInfo As CultureInfo
                'format culture if required
                If culture.Contains("-") Then
                    myCultureInfo = New CultureInfo(culture)
                    startDT = DateTime.Parse(StartDate, myCultureInfo)
                Else
                    startDT = DateTime.Parse(StartDate)
                End If

                ' Re-formatting in en-US gives the query text a fixed month/day/year layout with
                ' AM/PM, whatever the user's language.
                Dim QF_startDT As String = startDT.ToString(New CultureInfo("en-US"))

                If culture.Contains("-") Then
                    myCultureInfo = New CultureInfo(culture)
                    endDT = DateTime.Parse(EndDate, myCultureInfo)
                Else
                    endDT = DateTime.Parse(EndDate)
                End If

                Dim QF_endDT As String = endDT.ToString(New CultureInfo("en-US"))

                Dim CurrentNodeID As Integer = 0

                Dim NodeListCol As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

                ' Node ids come back ordered by their latest reading, highest first. When the
                ' query finds no rows, the input list comes back unchanged.
                Dim NodeIDList As List(Of Integer) = WTRNodeOrderlist(NodeListCol, QF_startDT, QF_endDT, "Reading")

                Dim n As Integer = 0
                Dim m As Integer = 0


                ''Edit on 15/03/2011 to add multiple series
                Dim CheckNodeIDList As IList(Of Integer) = NodeIDList

                ''Create one datatable and pass this to get Tank values
                Dim splittedCheckNodestring As New StringBuilder
                ' Joins the ids with commas and no trailing comma: [7, 3, 12] becomes "7,3,12".
                Dim j As Integer = 0
                While j < CheckNodeIDList.Count
                    If j <> 0 Then
                        splittedCheckNodestring.Append(",")
                        splittedCheckNodestring.Append(CheckNodeIDList(j))
                    Else
                        splittedCheckNodestring.Append(CheckNodeIDList(j))
                    End If
                    j += 1
                End While

                ' Makes one query for all nodes. The per-node rows are then separated in memory
                ' below, instead of making one query per node.
                Dim NodeID_DataTable As DataTable = globalObject.GetDataForGraph_WBC(splittedCheckNodestring.ToString, QF_startDT, QF_endDT, DataType)

                While m < NodeIDList.Count
                    CurrentNodeID = NodeIDList(m)
                    Dim SeriesName As String = ""
                    Dim CompressedDataCount As Integer = 0
                    Dim Node_DataTable As DataTable

                    Dim dvResult As DataView
                    ' Get data from datatable for individual nodeid
                    dvResult = NodeID_DataTable.DefaultView
                    dvResult.RowFilter = "NodeID=" & CurrentNodeID
                    Node_DataTable = dvResult.ToTable()

                    n = Node_DataTable.Rows.Count
                    ' A node with no rows in the range gets no series and so no legend entry.
                    If n = 0 Then
                        m += 1
                        Continue While
                    End If
                    ' GetData fills SeriesName by reference from column 2 of the rows it uses. For
                    ' node 7 with a description text D, the name becomes "7-D". If every row is
                    ' skipped, the name is just "7-".
                    Dim graphdatatable As System.Data.DataTable = GetData(CurrentNodeID, StartDate, EndDate, SeriesName, CompressedDataCount, Node_DataTable)

                    SeriesName = CurrentNodeID & "-" & SeriesName

                    Dim chartseries1 As ChartSeries

                    ' The series were cleared above, so a clash can only come from the same id
                    ' appearing twice in NodeIDList. WTRNodeOrderlist can produce that when two
                    ' rows share a node's latest timestamp.
                    If ContainsSeries(SeriesName) > -1 Then
                        m += 1
                        Continue While
                    End If

                    chartseries1 = New ChartSeries(SeriesName, Syncfusion.Windows.Forms.Chart.ChartSeriesType.Line)

                    ' Binds the series to the "X" and "Y" columns that GetData built.
                    Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, graphdatatable, "X", "Y")
                    ' The Y-axis range it sets depends only on the AutoScale, Min and Max
                    ' controls, so it is the same for every series.
                    InitChartBasedOnModel(model)
                    chartseries1.SeriesModel = model

                    ' Gives each point its own HTML tooltip text, built in series_PrepareStyle.
                    AddHandler chartseries1.PrepareStyle, AddressOf series_PrepareStyle
                    Chart1.Series.Add(chartseries1)

                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    chartseries1.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    chartseries1.Style.Symbol.Shape = ChartSymbolShape.Circle
                    chartseries1.Style.Symbol.ResetColor()

                    ' ResetColor clears any symbol colour first, and the series' own palette
                    ' colour is then copied in, so the circle markers and their borders match the
                    ' line.
                    chartseries1.Style.Symbol.Color = chartseries1.BackColor

                    'Turn this off, a tooltipformat gets set by default
                    chartseries1.Style.DisplayText = False

                    chartseries1.Style.Symbol.Border.Color = chartseries1.BackColor

                    If Tooltip_CheckBox.Checked = True Then
                        'Turn on the usage of a regular tooltip
                        chartseries1.PointsToolTipFormat = "{1}{2}"
                    End If

                    m += 1
                End While

                Chart1.Series.EndUpdate()

                globalObject.Log("Exit AddNode()", "TALVITRAWebApp", ModuleName)
            Catch ex As Exception
                Chart1.Series.EndUpdate()
                globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' With AutoScale checked, the chart picks the Y range. Otherwise Min and Max are used with ten
    ''' intervals: Min 0 and Max 50 give a step of 5. Non-numeric text makes CDbl throw after
    ''' RangeType is already Set; the error is logged and shown.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            If AutoScale_CheckBox.Checked = True Then
                'View more on http://help.syncfusion.com/ug_win_forms/Chart/Chart_Axis_Range.html

                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto

            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If


        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Node_DataTable is read by position: column 0 is the timestamp, 1 the reading and 2 the name.
    ''' Under 3000 rows, each row is copied. From 3000 rows up, the rows are de-duplicated by
    ''' timestamp and reduced by GetCompressedData using the node's delta. It also sets the X-axis
    ''' range to the exact start and end, including the hour. Returns Nothing after a logged error.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByRef CompressedDataCount As Integer, ByVal Node_DataTable As System.Data.DataTable) As System.Data.DataTable
        Try

            Dim sdt As DateTime = CDate(StartDate)
            Dim edt As DateTime = CDate(EndDate)

            Dim dt As DataTable = New DataTable()

            Dim column As DataColumn = New DataColumn("X", GetType(System.DateTime))
            dt.Columns.Add(column)

            ' No type is given for Y, so it takes the DataColumn default of String and each
            ' reading is stored as its text.
            dt.Columns.Add(New DataColumn("Y"))


            Dim dicGraph As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)()

            Dim i As Integer
            Dim DataRow As DataRow
            Dim timestring As DateTime
            Dim reading As Double

            Dim rowcount As Integer
            rowcount = Node_DataTable.Rows.Count

            reading = 0
            ' 2999 rows are plotted as they are; 3000 or more go through compression.
            If rowcount < 3000 Then
                For i = 0 To Node_DataTable.Rows.Count - 1
                    ' Zero readings are skipped when the Y axis is logarithmic. In the compressed
                    ' branch the same test runs after compression.
                    If Log_CheckBox.Checked = True AndAlso Node_DataTable.Rows(i)(1) = 0 Then
                        Continue For
                    End If
                    SeriesName = Node_DataTable.Rows(i)(2)
                    timestring = CDate(Node_DataTable.Rows(i)(0))
                    reading = CDbl(Node_DataTable.Rows(i)(1))
                    DataRow = dt.NewRow()
                    DataRow(0) = timestring
                    DataRow(1) = reading
                    dt.Rows.Add(DataRow)
                Next
            Else
                Dim CompressedReadingHistory As Dictionary(Of DateTime, Double)
                Dim delta As Integer
                dicGraph.Clear()
                For i = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(i)(2)
                    ' Only the first reading seen for a timestamp is kept, since dictionary keys
                    ' must be unique.
                    If dicGraph.ContainsKey(CDate(Node_DataTable.Rows(i)(0))) = False Then
                        dicGraph.Add(CDate(Node_DataTable.Rows(i)(0)), CDbl(Node_DataTable.Rows(i)(1)))
                    End If
                Next

                delta = globalObject.GetNodeIDDelta(NodeID)
                CompressedReadingHistory = globalObject.GetCompressedData(dicGraph, delta)

                For Each tempKeyValuePair As KeyValuePair(Of DateTime, Double) In CompressedReadingHistory
                    If (Log_CheckBox.Checked = True AndAlso tempKeyValuePair.Value = 0) Then
                        Continue For
                    End If
                    timestring = tempKeyValuePair.Key
                    reading = tempKeyValuePair.Value
                    DataRow = dt.NewRow()
                    DataRow(0) = timestring
                    DataRow(1) = reading
                    dt.Rows.Add(DataRow)

                Next
                ' Set only in the compressed branch. In the other branch it stays at the caller's
                ' 0.
                CompressedDataCount = CompressedReadingHistory.Count
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & rowcount & ";" & CompressedReadingHistory.Count, "TALVITRAWebApp", ModuleName)
            End If

            ' Replaces the whole-day range from UpdateChartUserSettings. A span from 12:00 to
            ' 15:00 on one day is 0.125 days, giving ticks every 0.125/15 day, which is 12
            ' minutes.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            Dim evalStartDT As DateTime = CDate(StartDate)
            Dim evalEndDT As DateTime = CDate(EndDate)

            Dim startRange As Double = evalStartDT.ToOADate
            Dim endRange As Double = evalEndDT.ToOADate
            Dim range As Double = (endRange - startRange) / 15

            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(startRange, endRange, range)

            Return dt

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a point's tooltip as the series name, the timestamp and the reading to one decimal. A
    ''' reading of 12.345 shows as "Data= 12.3". "&lt;br/&gt;" breaks the lines in the browser.
    ''' </summary>
    Private Sub series_PrepareStyle(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = DirectCast(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            ''sets only the simplest format tooltip
            series.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                'Get The Timestamp for this point
                Dim x As DateTime = CType(model.GetXData(args.Index), DateTime)
                Dim yValues() As Double = model.GetY(args.Index)
                'Get The Y value for this point
                Dim yVal As Double = yValues(0)
                args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Data= " & yVal.ToString("F01")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''gets the formatted string on tooltip or xaxis
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        ' DateTime.ToString() follows the thread culture set in InitializeCulture, so tooltips and
        ' axis labels use the user's date layout.
        Return dtX.ToString()
    End Function

    ''' <summary>
    ''' Returns the node ids ordered by the value in the column named by Reading, taken at each
    ''' node's latest timestamp within the range, highest first. Nodes with no rows in the range are
    ''' left out. If the query returns nothing, the input list comes back. On an error, the list
    ''' built so far, usually empty, is returned.
    ''' </summary>
    Private Function WTRNodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String, ByVal Reading As String) As List(Of Integer)
        Dim sqlCmd As String = ""
        Dim ds As DataTable

        Dim i As Integer = 0
        Dim NodeIDString As New StringBuilder

        ' Joins the ids for the IN clause: [4, 9] becomes "4,9".
        While i < NodeIDListCol.Count
            NodeIDString.Append(NodeIDListCol.Item(i))
            If i < NodeIDListCol.Count - 1 Then
                NodeIDString.Append(",")
            End If
            i += 1
        End While


        Dim NodeIDorderlist As List(Of Integer) = New List(Of Integer)

        ' The inner query finds each node's latest timestamp in the range, and the join picks that
        ' row's reading. The outer WHERE keeps only the selected nodes, and ORDER BY sorts by the
        ' reading, descending.
        sqlCmd = "select" & vbTab & "re.nodeid, re.timestamp, re." & Reading & _
                 " from    dbo.WTRUPSCurrent_Readings_EngValue re Join ( " & _
                 "SELECT" & vbTab & "NodeID, MAX([timestamp]) AS [timestamp] " & _
                 "FROM dbo.WTRUPSCurrent_Readings_EngValue where timestamp between '" & stDatetime & "' and '" & edDatetime & "'" & _
                 "Group BY NodeID " & _
                 ") reMax ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp where" & vbTab & "re.NodeID in (" & NodeIDString.ToString() & ")  order by re." & Reading & " DESC "
        'set the command and parameters

        Try
            ds = globalObject.GetDBSelectResult(sqlCmd, DataType)
            Dim m As Integer = 0
            While m < ds.Rows.Count
                NodeIDorderlist.Add(CInt(ds.Rows(m)(0)))
                m += 1
            End While
            If ds.Rows.Count = 0 Then
                NodeIDorderlist = NodeIDListCol
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return NodeIDorderlist
    End Function


    ''' <summary>
    ''' Loads nodeID in dropdown menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FillNodeList()
        ' Item 0 is the "Select" placeholder. AllNodes_CheckBox_CheckedChanged starts at index 1
        ' and the node handlers ignore "Select", so the placeholder must stay first.
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        'set the command and parameters
        Dim strsql As String = ""
        Dim dr As DataTable
        Dim nodeid As String = ""
        Dim strItem As String = ""
        ' Lists only UPS devices whose units are "A".
        strsql = "SELECT [NodeID],[description] FROM [dbo].[Nodesettings] where DeviceType='UPS' and Units='A' "

        Try
            dr = globalObject.GetDBSelectResult(strsql, DataType)

            Dim n As Integer = 0

            While n < dr.Rows.Count
                ' Items read "id-description". Callers take the text before the first "-" as the
                ' id, so a description containing "-" does not disturb them.
                strItem = dr.Rows(n)(0) & "-" & dr.Rows(n)(1)
                StartNodeID_DropDownList.Items.Add(strItem)
                n = n + 1

            End While

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' checks if chartseries has same name to prevent dupes
    ''' </summary>
    ''' <param name="SeriesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        ' Scans the series in order and returns the first index with exactly this name, or -1 when
        ' there is none.
        Dim i As Integer = 0
        While i < Chart1.Series.Count
            If (Chart1.Series(i).Name = SeriesName) Then
                Return i
            End If
            i = i + 1
        End While

        Return -1
    End Function

    ''' <summary>
    ''' This runs after Page_Load has already plotted. It resets zoom and removes the series for
    ''' this response only. SelectedNodeID_TextBox keeps its ids, so the next postback plots them
    ''' again.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
        ResetGraph()
        Chart1.Series.Clear()
        'update chart again reflect node value deletion
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The plotting has already happened in Page_Load by the time this handler runs. Setting the
    ''' flag here has no further effect in this request.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)

        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The loop bound is fixed when the loop starts, and index 0 is removed each time. With three
    ''' series the loop runs 0 to 2, and three removals empty the collection.
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next

    End Sub

    ''' <summary>
    ''' Enables Min and Max only when auto scaling is off, then re-runs the load sequence so the
    ''' chart is rebuilt with the new Y range.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AutoScale_CheckBox.Checked = True Then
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
    ''' When checked, it selects every listed node. Items "Select", "4-A" and "9-B" give "4,9". When
    ''' unchecked, it clears the selection and the chart. Either way, Page_Load runs again; an empty
    ''' selection plots nothing.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AllNodes_CheckBox.Checked = True Then
            SelectedNodeID_TextBox.Text = ""
            Dim p = 1
            Dim strNodeID = ""

            ' Only the placeholder is listed, so there is nothing to add. This also skips the
            ' Page_Load re-run.
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If

            strNodeID = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)

            p = 2
            While p < StartNodeID_DropDownList.Items.Count
                strNodeID = strNodeID & "," & StartNodeID_DropDownList.Items(p).Text.Split("-")(0)
                p = p + 1
            End While

            'Add Nodes manually
            SelectedNodeID_TextBox.Text = strNodeID
        Else
            'we clear the graph for now as all nodes will eat up system resources if one wanted to plot all, they should zoom the graph first, or use all nodes with slide bar instead of blank
            SelectedNodeID_TextBox.Text = ""
            ClearAllGraph()

            'update chart again reflect node value deletion
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
                Chart1.Legend.Visible = False
            End If
        End If
        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
    End Sub

    ''' <summary>
    ''' A zoom factor of 1 shows each axis over its full range.
    ''' </summary>
    Private Sub ResetGraph()
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
    End Sub


    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If Not SelectedNodeID_TextBox.Text = "" Then
            ' Keeps only the id from the item text, so "12-Bank" adds "12".
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If

    End Sub

    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Each menu item's text is a number of days. The start date is set that many days before the
    ''' end date: item "7" with end date D gives D minus 7. Empty text gives 0, so start equals end.
    ''' Text that is not a number makes CInt throw, which the Catch handles.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick

        Try
            UpdateGraph = True
            Dim numOfDay As Integer = 0
            If e.Item.Text <> "" Then
                numOfDay = CInt(e.Item.Text)
            End If

            ' get the date
            Dim sdt As DateTime
            Dim edt As DateTime

            Dim culture = globalObject.FirstUserLanguage(Request)
            Dim myCultureInfo As CultureInfo

            'The datetime format is dd/MM/yyyy for UK
            Dim strStartDT As String = StartDT_TextBox.Text
            Dim strEndDT As String = EndDT_TextBox.Text

            'format culture if required
            If culture.Contains("-") Then
                myCultureInfo = New CultureInfo(culture)
                ' Parsed with the same culture rule as AddNode, so the text boxes are read the
                ' same way here.
                sdt = DateTime.Parse(strStartDT, myCultureInfo)
            Else
                sdt = DateTime.Parse(strStartDT)
            End If


            If culture.Contains("-") Then
                myCultureInfo = New CultureInfo(culture)
                edt = DateTime.Parse(strEndDT, myCultureInfo)
            Else
                edt = DateTime.Parse(strEndDT)
            End If

            ' The DateTime is converted to text in the thread culture. Both Text and Value are set
            ' so the control stays consistent.
            StartDT_TextBox.Text = edt.AddDays(-numOfDay)
            StartDT_TextBox.Value = edt.AddDays(-numOfDay)
            ' This uses the start date as it was before the reassignment above. If it was later
            ' than the end, plotting is skipped on the Page_Load re-run below.
            If sdt.CompareTo(edt) = 1 Then
                UpdateGraph = False
            End If
            Page_Load(sender, e)

        Catch ex As Exception

            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''change tickmarks based on seriespoints
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        Dim val As Integer
        Dim seriesindex As Integer = 0
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If
            Dim count As Integer = Chart1.Series.Count
            Dim maxseriespointcount = 0
            Dim i As Integer = 0
            While i < count

                If Chart1.Series.Item(i).Points.Count > maxseriespointcount Then
                    maxseriespointcount = Chart1.Series.Item(i).Points.Count
                    seriesindex = i
                End If
                i = i + 1
            End While
            Dim model As Object = Chart1.Series.Item(seriesindex).SeriesModel

            Dim model1 As ChartImportData.ChartOversizedDataBindModel = TryCast(model, ChartImportData.ChartOversizedDataBindModel)
            If model1 Is Nothing Then
                Exit Sub
            End If

            ' Fix truncates toward zero, so 12.9 becomes row 12.
            val = CInt(Fix(e.Value))
            Dim val1 As DateTime = DateTime.FromOADate(e.Value)

            If val < model1.Count Then
                Dim objTimeStamp As DateTime = CType(model1.GetXData(CInt(Fix(e.Value))), DateTime)
                e.Label = GetFormattedLabelText(objTimeStamp)
            Else
                e.Label = GetFormattedLabelText(val1)
            End If

            ' Tells the chart to use the label set here instead of its own.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Does the same zoom reset as ResetGraph, then re-runs the load sequence so the chart is
    ''' rebuilt at full range.
    ''' </summary>
    Protected Sub ResetZoom_Button0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetZoom_Button0.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Adds the picked node's id unless it is already selected, then rebuilds the chart. The test
    ''' compares whole ids, so "1" and "12" count as different.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If
        If Not SelectedNodeID_TextBox.Text = "" Then

            If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-")(0)) Then
                Exit Sub
            End If

            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
        Page_Load(sender, e)

    End Sub

    ''For keeping menu item selection in sync with changes to the date directly
    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_TextBox.TextChanged

        ' A typed date no longer matches any preset day count, so no menu item stays highlighted.
        For Each menuitem As MenuItem In Menu1.Items
            menuitem.Selected = False
        Next
        Exit Sub

    End Sub

    ''' <summary>
    ''' Runs before Load, so every CDate, Parse and ToString on this page uses the browser's first
    ''' listed language. An empty result leaves the default culture in place.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim culture = globalObject.FirstUserLanguage(HttpContext.Current.Request)
        If culture <> "" Then
            globalObject.SetCulture(culture, culture)
        End If
    End Sub

    ''' <summary>
    ''' Sends the selected nodes' rows for the chosen range as a downloadable file, then ends the
    ''' response. The ids are used as typed, not in the order used for the chart. Range checks and
    ''' culture parsing follow AddNode.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            Dim StartDate_S As String = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
            Dim EndDate_S As String = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue

            If SelectedNodeID_TextBox.Text = "" Then
                Exit Sub
            End If
            Dim err_msg As String = ""
            If globalObject.ValidateDate(StartDate_S, EndDate_S, err_msg) = False Then
                ErrorDisplay_Label.Text = err_msg
                Exit Sub
            End If
            Dim startDT As DateTime
            Dim endDT As DateTime
            Dim culture = globalObject.FirstUserLanguage(Request)
            Dim myCultureInfo As CultureInfo

            If culture.Contains("-") Then
                myCultureInfo = New CultureInfo(culture)
                startDT = DateTime.Parse(StartDate_S, myCultureInfo)
            Else
                startDT = DateTime.Parse(StartDate_S)
            End If

            Dim QF_startDT As String = startDT.ToString(New CultureInfo("en-US"))

            If culture.Contains("-") Then
                myCultureInfo = New CultureInfo(culture)
                endDT = DateTime.Parse(EndDate_S, myCultureInfo)
            Else
                endDT = DateTime.Parse(EndDate_S)
            End If

            Dim QF_endDT As String = endDT.ToString(New CultureInfo("en-US"))


            ''Edit on 15/03/2011 to add multiple series
            Dim NodeID_DataTable As DataTable = globalObject.GetDataForGraph_WBC(SelectedNodeID_TextBox.Text, QF_startDT, QF_endDT, DataType)

            Dim CurrentResponse As System.Web.HttpContext = System.Web.HttpContext.Current
            ' Drops any page output already buffered, so the download holds only the data written
            ' below.
            CurrentResponse.Response.Clear()

            Dim ColumnCount As Integer = NodeID_DataTable.Columns.Count
            Dim i As Integer

            For i = 0 To (ColumnCount - 1)
                ' Writes the header of column names, each followed by a tab, so every line ends
                ' with a trailing tab.
                CurrentResponse.Response.Write(NodeID_DataTable.Columns(i).ToString() + Chr(9))
            Next
            CurrentResponse.Response.Write(Environment.NewLine)

            For Each row As DataRow In NodeID_DataTable.Rows
                For i = 0 To (ColumnCount - 1)
                    ' Each value has any ";" removed and is followed by a tab, one table row per
                    ' line.
                    CurrentResponse.Response.Write(row(i).ToString().Replace(";", String.Empty) + Chr(9))
                Next
                CurrentResponse.Response.Write(Environment.NewLine)
            Next

            CurrentResponse.Response.ContentType = "text/csv"
            CurrentResponse.Response.AppendHeader("Content-Disposition", _
                             "attachment; filename=WBCGraphData.xls")
            CurrentResponse.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception

            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub


End Class
