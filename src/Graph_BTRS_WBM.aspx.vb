' Renders a page that charts sequence and RSSI readings of selected nodes over a chosen time
' window with a Syncfusion chart. Each request runs Page_Load, which styles the chart through
' InitializeControlSettings and UpdateChartUserSettings, clears it and calls AddNode. AddNode
' dispatches to per-metric builders, which parse the window in the browser's culture, order nodes
' with NodeOrderlist, fetch rows through CGlobal, shape them with GetData and bind one line series
' per node. Event handlers edit the node list, dates, zoom and scale options, and several call
' Page_Load again so the chart is rebuilt after their change. The secYAxis field is shared by the
' layout code and the RSSI series, and a query string with CR=1 rebuilds the chart for a node
' range and window given in the URL.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls

Imports Syncfusion.Drawing
Imports Syncfusion.Web.UI
Imports Syncfusion.Windows.Forms.Chart

Partial Public Class Graph_BTRS_WBM
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper for logging, culture lookup, node-list parsing, database reads and point
    ''' compression; every catch block on the page reports through its Log method and shows its
    ''' Error_Message.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Gates the AddNode call in Page_Load. It starts True on every request, and only
    ''' Menu1_MenuItemClick sets it False, when the start date lies after the end date, so the
    ''' Page_Load call made from that handler skips rebuilding the series.
    ''' </summary>
    Private UpdateGraph As Boolean = True
    Private Const ModuleName As String = "Graph_BTRS_WBM.aspx.vb"
    Private ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    ''' <summary>
    ''' Secondary vertical axis for RSSI series. Each page object gets its own instance, so it
    ''' carries nothing between requests; InitializeControlSettings styles it, InitChartBasedOnModel
    ''' sets its range and the zoom handlers reset its zoom.
    ''' </summary>
    Dim secYAxis As New ChartAxis(ChartOrientation.Vertical)

    ''' <summary>
    ''' Runs once per request from the framework and again from several handlers, which fire after
    ''' Load and call it directly so the chart reflects the values they just changed. Each run
    ''' restyles the chart, removes all series and rebuilds them from the current controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Stops the response from being cached, so each view runs this code again against current
        ' data.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        ' Only the authenticated account named master may use the page; anyone else is sent to the
        ' login page with this URL as the return target, and Response.Redirect ends the response
        ' so nothing below runs for them.
        If Not User.Identity.IsAuthenticated Or User.Identity.Name <> "master" Then
            Response.Redirect("login.aspx?ReturnUrl=" & Request.Url.ToString())
        End If
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        globalObject.SetPageCache(Page)
        ErrorDisplay_Label.Text = ""
        ' Default window on first display runs from the whole hour two hours back to the whole
        ' hour one hour ahead. At 14:35 the start is 12:00 and the end 15:00; near midnight the
        ' shifted times also move the dates, so at 00:30 the start date is the previous day.
        If Not Page.IsPostBack Then
            'populate start time for page load view
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(+1).Hour & ":00"
            EndDT_TextBox.Value = Now.AddHours(+1).Date

            FillNodeList()
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = ImageProviderOutputFormat.ImageHandler
        End If

        ' Styling runs before the series are built, so secYAxis is already in Chart1.Axes when
        ' AddNode_RSSI assigns series to it and the option-driven settings are in place first.
        InitializeControlSettings()
        ClearAllGraph()
        ' The builders receive the date text joined with the selected hour, such as a date
        ' followed by 12:00, and parse it in the browser's culture.
        Dim STDtime As String = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
        Dim EndDTime As String = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue
        If UpdateGraph Then
            AddNode(STDtime, EndDTime)
        End If

        ' An empty chart, for example when no node is selected or no metric box is ticked, shows
        ' no legend even when Legend_CheckBox is ticked, because UpdateChartUserSettings ran
        ' before the series were built.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        ' Query-string values feed CreateImage: SID is passed as the site ID, NID as the node
        ' text, FP as the folder path, SD and ED as the window.
        Dim SiteIDStr As String = Context.Request.QueryString("SID")
        Dim NodeIDStr As String = Context.Request.QueryString("NID")
        Dim FilePath As String = Context.Request.QueryString("FP")
        Dim StartDate As String = Context.Request.QueryString("SD")
        Dim EndDate As String = Context.Request.QueryString("ED")

        ' A missing key yields Nothing, which VB treats as equal to the empty string, so absent
        ' and empty parameters both take these defaults: node text 1-255, site 0, and a window
        ' from the start of yesterday to the start of today.
        If NodeIDStr = "" Then
            NodeIDStr = "1-255"
        End If
        If SiteIDStr = "" Then
            SiteIDStr = "0"
        End If
        If StartDate = "" Then
            ' The Date is turned into text in the current culture, and the builders later parse
            ' that text back.
            StartDate = Now.AddDays(-1).Date
        End If
        If EndDate = "" Then
            EndDate = Now.Date
        End If

        Dim CreateReportStr As String = Context.Request.QueryString("CR")
        ' Only CR=1 triggers the URL-driven rebuild; it runs after the normal build, whose series
        ' CreateImage removes first.
        If CreateReportStr = "1" Then
            CreateImage(SiteIDStr, NodeIDStr, FilePath, StartDate, EndDate)
        End If
    End Sub

    ''' <summary>
    ''' Applies fixed styling to Chart1 and secYAxis on every request, then layers the
    ''' check-box-dependent options on top through UpdateChartUserSettings.
    ''' </summary>
    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New BrushInfo(GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.LegendPosition = ChartDock.Right
        ' A custom palette of 23 entries, with MediumOrchid listed twice; it takes effect through
        ' the Palette setting that follows.
        Chart1.CustomPalette = {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood,
                                Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, Color.MediumOrchid,
                                Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Emboss
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray

        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        ' Labels are turned 270 degrees so the long timestamp text from GetFormattedLabelText
        ' stands upright, and overlapping labels are left as they are.
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold)

        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True
        ErrorDisplay_Label.Text = ""

        secYAxis.DrawGrid = True
        ' Default RSSI scale from 0 to 120 in steps of 20, which gives six intervals;
        ' InitChartBasedOnModel replaces it whenever a series is added.
        secYAxis.Range = New MinMaxInfo(0, 120, 20)
        secYAxis.HidePartialLabels = True
        secYAxis.OpposedPosition = False
        secYAxis.LabelIntersectAction = ChartLabelIntersectAction.MultipleRows
        secYAxis.ValueType = ChartValueType.Double
        secYAxis.Orientation = ChartOrientation.Vertical
        secYAxis.GridLineType.ForeColor = Color.LightGray
        ' secYAxis is added only when RSSI is checked, and once, though a handler builds the chart
        ' again. AddNode_RSSI, which binds series to it, runs under the same condition.
        If RSSI_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(secYAxis) Then
            Chart1.Axes.Add(secYAxis)
        End If
        ' Stacking lays the primary and secondary Y axes out one above the other, so sequence and
        ' RSSI lines get separate bands.
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.Stacking

        secYAxis.Title = "RSSI"
        ' With Indexed False, points are placed by their DateTime value rather than by position,
        ' which is why the axis-label handlers read e.Value as an OLE Automation date when it is
        ' past the point count.
        Chart1.Indexed = False
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Maps the option check boxes onto chart properties and sets the X range from the date text
    ''' boxes. A failure, such as an unreadable date, is logged and shown in ErrorDisplay_Label, and
    ''' the settings after the failing step are not applied in that run.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            'check if y axis zooming turn on
            If YAXISZOOM_CheckBox.Checked = True Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If
            'check if legend setting turn on
            If Legend_CheckBox.Checked = True Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Rectangle
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime
            'get the X range manually
            Dim StartDateX As Date = CDate(StartDT_TextBox.Text)
            Dim EndDateX As Date = CDate(EndDT_TextBox.Text)
            Dim xMin As Double = StartDateX.ToOADate
            Dim xMax As Double = EndDateX.ToOADate
            Dim intervalX As Double = (xMax - xMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(xMin, xMax, intervalX)

            'check if tooltip setting turn on
            If Tooltip_CheckBox.Checked = True Then
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            ' A log axis cannot show zero, so while this box is ticked GetData also drops zero
            ' values.
            If Log_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
                secYAxis.ValueType = ChartValueType.Logarithmic
            End If

            Chart1.Text = "WBM Node Sequence/RSSI Status Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "Sequence"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the chart for the URL-driven report. The window and node text go into the controls
    ''' first, because the builders read SelectedNodeID_TextBox and GetData reads the date text
    ''' boxes; AddNode then gets the raw dates.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ClearAllGraph()
        StartDT_TextBox.Text = StartDate
        EndDT_TextBox.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID
        AddNode(StartDate, EndDate)
        Dim filename As String = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"
    End Sub

    ''' <summary>
    ''' Clears all series and adds one line series per node for each ticked metric, sequence first,
    ''' then RSSI. Errors from either builder are logged and shown rather than thrown, so the page
    ''' still renders.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        Try
            Chart1.Series.Clear()

            If Sequence_CheckBox.Checked = True Then
                AddNode_Sequence(StartDate, EndDate)
            End If
            If RSSI_CheckBox.Checked = True Then
                AddNode_RSSI(StartDate, EndDate)
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Sub AddNode_Temperature(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Return
        End If
        'to prevent the chart begin repainted at each repeatition when adding serie.
        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim EndDatetime As Date
            Dim dataTable As DataTable
            Dim cultureName As String = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") Then
                STDatetime = Date.Parse(StartDate, New CultureInfo(cultureName))
            Else
                STDatetime = Date.Parse(StartDate)
            End If
            Dim stDate As String = STDatetime.ToString(New CultureInfo("en-US"))
            If cultureName.Contains("-") Then
                EndDatetime = Date.Parse(EndDate, New CultureInfo(cultureName))
            Else
                EndDatetime = Date.Parse(EndDate)
            End If
            Dim edDate As String = EndDatetime.ToString(New CultureInfo("en-US"))

            Dim NodeIDListCol As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim NodeOrderListCol As List(Of Integer) = NodeOrderlist(NodeIDListCol, stDate, edDate)
            Dim TotalNodes As Integer = 0
            Dim SelectedNodeID As Integer = 0
            Dim DefaultSeriesName As String = ""
            Dim CommaNodeList As New System.Text.StringBuilder()
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                If i <> 0 Then
                    CommaNodeList.Append(",")
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                Else
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                End If
            Next
            dataTable = globalObject.GetDataForGraph_WBM_BTRS(CommaNodeList.ToString(), stDate, edDate)
            If dataTable.Rows.Count = 0 Then
                'to finish the chart repainting earlier
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'paint each selected node to the chart
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                SelectedNodeID = NodeOrderListCol.Item(i)
                DefaultSeriesName = ""
                Dim dataView As DataView = dataTable.DefaultView
                dataView.RowFilter = "NodeID=" & SelectedNodeID
                Dim targetDataTable = dataView.ToTable()
                TotalNodes = targetDataTable.Rows.Count
                If TotalNodes <> 0 Then
                    Dim chartDataTable As DataTable = GetData(SelectedNodeID, StartDate, EndDate, DefaultSeriesName, "TEMPERATURE", targetDataTable)

                    DefaultSeriesName = SelectedNodeID & "-" & DefaultSeriesName & "_Temperature"
                    If ContainsSeries(DefaultSeriesName) = -1 Then
                        Dim serie As ChartSeries = New ChartSeries(DefaultSeriesName, ChartSeriesType.Line)

                        Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, chartDataTable, "X", "Y")
                        InitChartBasedOnModel(model)
                        serie.SeriesModel = model

                        AddHandler serie.PrepareStyle, AddressOf series_PrepareStyle_Temperature
                        Chart1.Series.Add(serie)
                        AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Temperature
                        serie.Style.Symbol.Size = New Size(3, 3)
                        serie.Style.Symbol.Shape = ChartSymbolShape.Circle
                        serie.Style.Symbol.ResetColor()
                        serie.Style.Symbol.Color = serie.BackColor
                        serie.Style.DisplayText = False

                        serie.Style.Symbol.Border.Color = (serie.BackColor)
                        If Tooltip_CheckBox.Checked = True Then
                            serie.PointsToolTipFormat = "{1}{2}"
                        End If

                        serie.YAxis = secYAxis
                    End If
                End If
            Next
            Chart1.Series.EndUpdate()
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    Private Sub AddNode_Battery(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Return
        End If
        'to prevent the chart begin repainted at each repeatition when adding serie.
        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim EndDatetime As Date
            Dim dataTable As DataTable
            Dim cultureName As String = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") Then
                STDatetime = Date.Parse(StartDate, New CultureInfo(cultureName))
            Else
                STDatetime = Date.Parse(StartDate)
            End If
            Dim stDate As String = STDatetime.ToString(New CultureInfo("en-US"))
            If cultureName.Contains("-") Then
                EndDatetime = Date.Parse(EndDate, New CultureInfo(cultureName))
            Else
                EndDatetime = Date.Parse(EndDate)
            End If
            Dim edDate As String = EndDatetime.ToString(New CultureInfo("en-US"))

            Dim NodeIDListCol As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim NodeOrderListCol As List(Of Integer) = NodeOrderlist(NodeIDListCol, stDate, edDate)
            Dim TotalNodes As Integer = 0
            Dim SelectedNodeID As Integer = 0
            Dim DefaultSeriesName As String = ""
            Dim CommaNodeList As New System.Text.StringBuilder()
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                If i <> 0 Then
                    CommaNodeList.Append(",")
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                Else
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                End If
            Next
            dataTable = globalObject.GetDataForGraph_WBM_BTRS(CommaNodeList.ToString(), stDate, edDate)
            If dataTable.Rows.Count = 0 Then
                'to finish the chart repainting earlier
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'paint each selected node to the chart
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                SelectedNodeID = NodeOrderListCol.Item(i)
                DefaultSeriesName = ""
                Dim dataView As DataView = dataTable.DefaultView
                dataView.RowFilter = "NodeID=" & SelectedNodeID
                Dim targetDataTable = dataView.ToTable()
                TotalNodes = targetDataTable.Rows.Count
                If TotalNodes <> 0 Then
                    Dim chartDataTable As DataTable = GetData(SelectedNodeID,
                                                              StartDT_TextBox.Text, EndDT_TextBox.Text,
                                                              DefaultSeriesName,
                                                              "BATTERY", targetDataTable)

                    DefaultSeriesName = SelectedNodeID & "-" & DefaultSeriesName & "_Battery"
                    If ContainsSeries(DefaultSeriesName) = -1 Then
                        Dim serie As ChartSeries = New ChartSeries(DefaultSeriesName, ChartSeriesType.Line)

                        Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, chartDataTable, "X", "Y")
                        InitChartBasedOnModel(model)
                        serie.SeriesModel = model

                        AddHandler serie.PrepareStyle, AddressOf series_PrepareStyle_Battery
                        Chart1.Series.Add(serie)
                        AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Battery
                        serie.Style.Symbol.Size = New Size(3, 3)
                        serie.Style.Symbol.Shape = ChartSymbolShape.Circle
                        serie.Style.Symbol.ResetColor()
                        serie.Style.Symbol.Color = serie.BackColor
                        serie.Style.DisplayText = False

                        serie.Style.Symbol.Border.Color = (serie.BackColor)
                        If Tooltip_CheckBox.Checked = True Then
                            serie.PointsToolTipFormat = "{1}{2}"
                        End If
                    End If
                End If
            Next
            Chart1.Series.EndUpdate()
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Builds one sequence series per selected node: it parses the window, orders the nodes by
    ''' latest RSSI0, fetches all their rows in one query, then splits the rows per node and shapes
    ''' each slice with GetData. With no node text it returns before BeginUpdate; every exit after
    ''' BeginUpdate calls EndUpdate, on empty data, at the end or in the catch.
    ''' </summary>
    Private Sub AddNode_Sequence(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Return
        End If
        'to prevent the chart begin repainted at each repeatition when adding serie.
        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim EndDatetime As Date
            Dim dataTable As DataTable
            ' A culture name with a region, such as en-GB, is used to read the user's date text,
            ' and a bare language name falls back to the thread's culture. The value is then
            ' written as en-US text for the query, so day-first input becomes month-first text.
            Dim cultureName As String = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") Then
                STDatetime = Date.Parse(StartDate, New CultureInfo(cultureName))
            Else
                STDatetime = Date.Parse(StartDate)
            End If
            Dim stDate As String = STDatetime.ToString(New CultureInfo("en-US"))
            If cultureName.Contains("-") Then
                EndDatetime = Date.Parse(EndDate, New CultureInfo(cultureName))
            Else
                EndDatetime = Date.Parse(EndDate)
            End If
            Dim edDate As String = EndDatetime.ToString(New CultureInfo("en-US"))
            ' GetNodeList turns the comma-separated text in SelectedNodeID_TextBox into node IDs;
            ' NodeOrderlist reorders them, and series are added in that order.
            Dim NodeIDListCol As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim NodeOrderListCol As List(Of Integer) = NodeOrderlist(NodeIDListCol, stDate, edDate)
            Dim TotalNodes As Integer = 0
            Dim SelectedNodeID As Integer = 0
            Dim DefaultSeriesName As String = ""

            ' Joins the ordered IDs with commas between entries, so IDs 12, 3 and 7 give 12,3,7.
            Dim CommaNodeList As New System.Text.StringBuilder()
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                If i <> 0 Then
                    CommaNodeList.Append(",")
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                Else
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                End If
            Next
            dataTable = globalObject.GetDataForGraph_WBM_BTRS(CommaNodeList.ToString(), stDate, edDate)
            ' When no node has a row in the window, no sequence series is added.
            If dataTable.Rows.Count = 0 Then
                'to finish the chart repainting earlier
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'paint each selected node to the chart
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                SelectedNodeID = NodeOrderListCol.Item(i)
                DefaultSeriesName = ""
                ' DefaultView is shared by every pass of this loop; the filter is replaced each
                ' time, for example NodeID=12, and ToTable copies only that node's rows, so a node
                ' without rows gets no series.
                Dim dataView As DataView = dataTable.DefaultView
                dataView.RowFilter = "NodeID=" & SelectedNodeID
                Dim targetDataTable = dataView.ToTable()
                TotalNodes = targetDataTable.Rows.Count
                If TotalNodes <> 0 Then
                    ' GetData receives the date text boxes rather than StartDate and EndDate, so
                    ' its X range spans whole dates, and it hands back the node's name through
                    ' DefaultSeriesName.
                    Dim chartDataTable As DataTable = GetData(SelectedNodeID,
                                                              StartDT_TextBox.Text, EndDT_TextBox.Text,
                                                              DefaultSeriesName,
                                                              "SEQUENCE", targetDataTable)

                    ' Names take the form ID-name_Sequence, for example 12-Name_Sequence, and the
                    ' tooltip handler shows the part before the first hyphen. ContainsSeries skips
                    ' a name already present, which happens when an ID appears twice in the node
                    ' text.
                    DefaultSeriesName = SelectedNodeID & "-" & DefaultSeriesName & "_Sequence"
                    If ContainsSeries(DefaultSeriesName) = -1 Then
                        Dim serie As ChartSeries = New ChartSeries(DefaultSeriesName, ChartSeriesType.Line)

                        ' The model binds the series to the X and Y columns of the table from
                        ' GetData, and InitChartBasedOnModel reapplies the Y scale options before
                        ' each series is attached.
                        Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, chartDataTable, "X", "Y")
                        InitChartBasedOnModel(model)
                        serie.SeriesModel = model

                        AddHandler serie.PrepareStyle, AddressOf series_PrepareStyle_Sequence
                        Chart1.Series.Add(serie)
                        AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Sequence
                        serie.Style.Symbol.Size = New Size(3, 3)
                        serie.Style.Symbol.Shape = ChartSymbolShape.Circle
                        ' The symbol fill and border take the series' BackColor, so the markers
                        ' match the line.
                        serie.Style.Symbol.ResetColor()
                        serie.Style.Symbol.Color = serie.BackColor
                        serie.Style.DisplayText = False

                        serie.Style.Symbol.Border.Color = (serie.BackColor)
                        ' The {1}{2} format does not last, because series_PrepareStyle_Sequence
                        ' sets the format to {2} and writes the tooltip text itself.
                        If Tooltip_CheckBox.Checked = True Then
                            serie.PointsToolTipFormat = "{1}{2}"
                        End If
                    End If
                End If
            Next
            Chart1.Series.EndUpdate()
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as AddNode_Sequence, with GetData reading the RSSI column, names ending in _RSSI,
    ''' and each series drawn against secYAxis instead of the primary Y axis.
    ''' </summary>
    Private Sub AddNode_RSSI(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Return
        End If
        'to prevent the chart begin repainted at each repeatition when adding serie.
        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim EndDatetime As Date
            Dim dataTable As DataTable
            Dim cultureName As String = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") Then
                STDatetime = Date.Parse(StartDate, New CultureInfo(cultureName))
            Else
                STDatetime = Date.Parse(StartDate)
            End If
            Dim stDate As String = STDatetime.ToString(New CultureInfo("en-US"))
            If cultureName.Contains("-") Then
                EndDatetime = Date.Parse(EndDate, New CultureInfo(cultureName))
            Else
                EndDatetime = Date.Parse(EndDate)
            End If
            Dim edDate As String = EndDatetime.ToString(New CultureInfo("en-US"))

            Dim NodeIDListCol As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim NodeOrderListCol As List(Of Integer) = NodeOrderlist(NodeIDListCol, stDate, edDate)
            Dim TotalNodes As Integer = 0
            Dim SelectedNodeID As Integer = 0
            Dim DefaultSeriesName As String = ""

            Dim CommaNodeList As New System.Text.StringBuilder()
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                If i <> 0 Then
                    CommaNodeList.Append(",")
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                Else
                    CommaNodeList.Append(NodeOrderListCol.Item(i))
                End If
            Next
            dataTable = globalObject.GetDataForGraph_WBM_BTRS(CommaNodeList.ToString(), stDate, edDate)
            If dataTable.Rows.Count = 0 Then
                'to finish the chart repainting earlier
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'paint each selected node to the chart
            For i As Integer = 0 To NodeOrderListCol.Count - 1
                SelectedNodeID = NodeOrderListCol.Item(i)
                DefaultSeriesName = ""
                Dim dataView As DataView = dataTable.DefaultView
                dataView.RowFilter = "NodeID=" & SelectedNodeID
                Dim targetDataTable = dataView.ToTable()
                TotalNodes = targetDataTable.Rows.Count
                ' RSSI values come from column 2 of the node's rows; GetData skips nulls and, on a
                ' log scale, zeros.
                If TotalNodes <> 0 Then
                    Dim chartDataTable As DataTable = GetData(SelectedNodeID,
                                                              StartDT_TextBox.Text, EndDT_TextBox.Text,
                                                              DefaultSeriesName,
                                                              "RSSI", targetDataTable)

                    ' A node's sequence and RSSI series differ in their suffix, for example
                    ' 12-Name_Sequence and 12-Name_RSSI, so ContainsSeries never lets one suppress
                    ' the other.
                    DefaultSeriesName = SelectedNodeID & "-" & DefaultSeriesName & "_RSSI"
                    If ContainsSeries(DefaultSeriesName) = -1 Then
                        Dim serie As ChartSeries = New ChartSeries(DefaultSeriesName, ChartSeriesType.Line)

                        Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, chartDataTable, "X", "Y")
                        InitChartBasedOnModel(model)
                        serie.SeriesModel = model

                        AddHandler serie.PrepareStyle, AddressOf series_PrepareStyle_RSSI
                        Chart1.Series.Add(serie)
                        AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_RSSI
                        serie.Style.Symbol.Size = New Size(3, 3)
                        serie.Style.Symbol.Shape = ChartSymbolShape.Circle
                        serie.Style.Symbol.ResetColor()
                        serie.Style.Symbol.Color = serie.BackColor
                        serie.Style.DisplayText = False

                        serie.Style.Symbol.Border.Color = (serie.BackColor)
                        If Tooltip_CheckBox.Checked = True Then
                            serie.PointsToolTipFormat = "{1}{2}"
                        End If

                        ' Only the RSSI series use the secondary axis, so the sequence and RSSI
                        ' scales stay apart in the stacked layout.
                        serie.YAxis = secYAxis
                    End If
                End If
            Next
            Chart1.Series.EndUpdate()
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Applies the Y scale options to both Y axes each time a series is added: automatic when
    ''' AutoScale_CheckBox is ticked, otherwise the fixed Min and Max from the text boxes. An
    ''' unreadable Min or Max makes CDbl throw; the error is logged and the axes keep their previous
    ''' range.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            'apply y axis auto-scale
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                secYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set
                ' The interval is a tenth of the span. For example, Min 50 and Max 100 give steps
                ' of 5, which is ten intervals.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                secYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Turns one node's rows into a two-column table, X a DateTime and Y the value, for
    ''' ChartOversizedDataBindModel. Input column 0 holds the timestamp, 1 the sequence, 2 the RSSI
    ''' and 3 the name returned through SeriesName, which ends up as the value from the last row
    ''' read. On any error it logs, shows the error and returns Nothing.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByVal Node_DataTable As DataTable) As DataTable
        Try
            Dim STDatetime As Date = StartDate
            Dim EndDatetime As Date = EndDate
            Dim datatable As New DataTable
            Dim xaxis As New DataColumn("X", Type.GetType("System.DateTime"))

            datatable.Columns.Add(xaxis)
            ' Y is created without a type, which makes it a String column, so the Double values
            ' are stored as text.
            datatable.Columns.Add(New DataColumn("Y"))
            Dim datarow As DataRow

            Dim dict2 As New Dictionary(Of DateTime, Double)

            Dim DataCount As Integer = Node_DataTable.Rows.Count
            Dim pointValue As Double = 0

            'if the total selected data on a day scale is less than 3000 points, display points as they are.
            '1 day of optimized data is about 2900, after the watchers has been completely turn on, 1 day read is about 2700 data point
            Dim currentDate As Date
            Dim NodeDeltaValue As Integer
            ' The threshold applies to this node's row count: 2999 rows give one point per usable
            ' row, while 3000 rows go through de-duplication and GetCompressedData.
            If DataCount < 3000 Then
                For i As Integer = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(i).Item(3)
                    currentDate = Node_DataTable.Rows(i).Item(0)
                    ' A row with a null value is skipped, and on a log scale so is a zero.
                    If DataType = "SEQUENCE" Then
                        If Node_DataTable.Rows(i).Item(1) Is DBNull.Value Then
                            Continue For
                        End If
                        If (Log_CheckBox.Checked = True) AndAlso (Node_DataTable.Rows(i).Item(1) = 0) Then
                            Continue For
                        End If
                        pointValue = Node_DataTable.Rows(i).Item(1) 'sequence

                    ElseIf DataType = "RSSI" Then
                        If Node_DataTable.Rows(i).Item(2) Is DBNull.Value Then
                            Continue For
                        End If
                        If (Log_CheckBox.Checked = True) AndAlso (Node_DataTable.Rows(i).Item(2) = 0) Then
                            Continue For
                        End If
                        pointValue = Node_DataTable.Rows(i).Item(2)
                    End If

                    datarow = datatable.NewRow()
                    datarow(0) = currentDate
                    datarow(1) = pointValue
                    datatable.Rows.Add(datarow)
                Next
            Else
                ' Rows are keyed by timestamp, so of several rows with one timestamp only the
                ' first that carries a value is kept; a null row does not claim the timestamp
                ' because the key is added only after the null check.
                dict2.Clear()
                For i As Integer = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(i).Item(3)
                    If Not dict2.ContainsKey(Node_DataTable.Rows(i).Item(0)) Then
                        If DataType = "SEQUENCE" Then
                            'skip if no value recorded.
                            If Node_DataTable.Rows(i).Item(1) Is DBNull.Value Then
                                Continue For
                            End If
                            'only add data if new
                            dict2.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(1))    'sequence
                        ElseIf DataType = "RSSI" Then
                            'skip if no value recorded.
                            If Node_DataTable.Rows(i).Item(2) Is DBNull.Value Then
                                Continue For
                            End If
                            'only add data if new
                            dict2.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(2))
                        End If
                    End If
                Next

                ' The node's delta from CGlobal is passed to GetCompressedData as its compression
                ' parameter.
                NodeDeltaValue = globalObject.GetNodeIDDelta(NodeID)

                Dim dict As Dictionary(Of DateTime, Double) = globalObject.GetCompressedData(dict2, NodeDeltaValue)

                For Each pair As KeyValuePair(Of DateTime, Double) In dict
                    ' Zeros are dropped after compression here rather than before it as in the raw
                    ' branch, so on a log scale no zero reaches the table either way.
                    If (Log_CheckBox.Checked = True) AndAlso (pair.Value = 0) Then
                        Continue For
                    End If
                    currentDate = pair.Key
                    pointValue = pair.Value

                    datarow = datatable.NewRow()
                    datarow(0) = currentDate
                    datarow(1) = pointValue
                    datatable.Rows.Add(datarow)
                Next
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & DataCount & ";" & dict.Count, "TALVITRAWebApp", ModuleName)
            End If

            ' Setting the X range here, once per series, replaces the one from
            ' UpdateChartUserSettings with the StartDate and EndDate passed in; the sequence and
            ' RSSI builders pass the same date text, so the range stays the same.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            'get the X range manually
            Dim StartDateX As Date = StartDate
            Dim EndDateX As Date = EndDate
            Dim xMin As Double = StartDateX.ToOADate
            Dim xMax As Double = EndDateX.ToOADate
            Dim intervalX As Double = (xMax - xMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(xMin, xMax, intervalX)

            Return datatable
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return Nothing
    End Function

    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim TotalNodes As Integer = 0
        Dim queryFilter As String = ""

        queryFilter = "SELECT BatteryStatus " &
            " FROM [dbo].[NodeStatus] " &
            " where NodeID in(@NodeID) and timestamp between @StartDT and @EndDT"
        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim command As SqlCommand
                command = New SqlCommand(queryFilter, connection)
                command.Parameters.AddWithValue("@NodeID", NodeID)
                command.Parameters.AddWithValue("@StartDT", STDatetime)
                command.Parameters.AddWithValue("@EndDT", EndDatetime)
                Dim reader As SqlDataReader = command.ExecuteReader()
                If Not reader.HasRows Then
                    Return 0
                End If

                TotalNodes = 0
                While reader.Read
                    TotalNodes = TotalNodes + 1
                End While
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return TotalNodes
    End Function

    Private Sub series_PrepareStyle_Temperature(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim modelChart As ChartImportData.ChartOversizedDataBindModel = series.SeriesModel

            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As DateTime
                Dim y As Double()
                x = modelChart.GetXData(args.Index)
                y = modelChart.GetY(args.Index)
                Dim rssi As Double = y(0)
                args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Temperature= " & rssi.ToString("F0")
            End If
            args.Handled = True

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    Private Sub series_PrepareStyle_Battery(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim modelChart As ChartImportData.ChartOversizedDataBindModel = series.SeriesModel

            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As DateTime
                Dim y As Double()
                x = modelChart.GetXData(args.Index)
                y = modelChart.GetY(args.Index)
                Dim rssi As Double = y(0)
                args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Battery= " & rssi.ToString("F0")
            End If
            args.Handled = True

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Builds the point tooltip from the bound model instead of the format string: node ID,
    ''' timestamp and value rounded to a whole number, separated by HTML line breaks. For series
    ''' 12-Name_Sequence and a value of 87.6 the text starts with 12 and ends with 88. Handled tells
    ''' the chart the style is already set.
    ''' </summary>
    Private Sub series_PrepareStyle_Sequence(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim modelChart As ChartImportData.ChartOversizedDataBindModel = series.SeriesModel

            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As DateTime
                Dim y As Double()
                x = modelChart.GetXData(args.Index)
                y = modelChart.GetY(args.Index)
                Dim rssi As Double = y(0)
                args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(x) & ";<br/>" & rssi.ToString("F0")
            End If
            args.Handled = True

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Same tooltip as series_PrepareStyle_Sequence, applied to RSSI points.
    ''' </summary>
    Private Sub series_PrepareStyle_RSSI(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim modelChart As ChartImportData.ChartOversizedDataBindModel = series.SeriesModel

            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As DateTime
                Dim y As Double()
                x = modelChart.GetXData(args.Index)
                y = modelChart.GetY(args.Index)
                Dim rssi As Double = y(0)
                args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(x) & ";<br/>" & rssi.ToString("F0")
            End If
            args.Handled = True

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Formats with the thread's current culture, which depends on what InitializeCulture passed to
    ''' SetCulture for this request.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As Date) As String
        Return dtX.ToString()
    End Function

    ''' <summary>
    ''' Returns the selected node IDs ordered by their latest RSSI0 in the window, highest first.
    ''' Nodes with no Diagnostic row in the window are left out; if none has one, the selection
    ''' order is returned instead, and if the query fails the list comes back empty, so no series
    ''' are drawn.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        'order nodes by RSSI0
        '    1) take the latest RSSI0 data of each node
        '    2) sort these nodes by descending order of RSSI0
        '    3) form a list of nodes in order
        Dim CommaNodeList As New System.Text.StringBuilder()
        For i As Integer = 0 To NodeIDListCol.Count - 1
            CommaNodeList.Append(NodeIDListCol.Item(i))
            If i < NodeIDListCol.Count - 1 Then
                CommaNodeList.Append(",")
            End If
        Next

        Dim query As String = ""
        Dim NodeOrderListCol As New List(Of Integer)

        ' The inner select finds each node's latest timestamp in the window, the join picks the
        ' row at that timestamp, and the outer filter keeps the selected IDs. A node with two rows
        ' at its latest timestamp appears twice, and ContainsSeries later skips its second series.
        query = "select" & vbTab & "re.nodeid, re.timestamp, re.RSSI0 " &
"from    dbo.Diagnostic re " &
"Join " &
"( SELECT" & vbTab & "NodeID, MAX([timestamp]) AS [timestamp] " &
"FROM dbo.Diagnostic " &
"where timestamp between '" & stDatetime & "' and '" & edDatetime & "' " &
" Group BY NodeID ) reMax " &
"ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp " &
"where" & vbTab & "re.NodeID in (" & CommaNodeList.ToString & ") " &
" order by re.RSSI0 DESC "
        Try
            Dim dt As DataTable = globalObject.GetDBSelectResult(query, "")

            Dim j As Integer = 0
            For j = 0 To dt.Rows.Count - 1
                NodeOrderListCol.Add(CInt(dt.Rows(j).Item(0)))
            Next
            If dt.Rows.Count = 0 Then
                'no data is found between the selected date range for any node, so just show
                'sorted nodes according to the selection order
                NodeOrderListCol = NodeIDListCol
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return NodeOrderListCol
    End Function

    ''' <summary>
    ''' Refills the node drop-down with a Select placeholder at index 0, then one entry per node as
    ''' ID-description, limited to nodes whose DeviceDetail is UPS and Units is mV. The handlers
    ''' that read the list take the text before the first hyphen as the node ID, and
    ''' AllNodes_CheckBox_CheckedChanged starts at index 1 to pass over the placeholder.
    ''' </summary>
    Private Sub FillNodeList()
        Dim connectionstring As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim query As String = ""
        Dim nodeSelectstr As String = ""
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        query = "SELECT [NodeID],[description] FROM [dbo].[Nodesettings] where (DeviceDetail='UPS') and (Units='mV') "
        Try
            Using connection As New SqlConnection(connectionstring)
                connection.Open()
                Dim command As New SqlCommand(query, connection)
                Dim reader As SqlDataReader = command.ExecuteReader()
                ' Leaving inside Using still disposes the connection, so the early exit on an
                ' empty result closes it as well.
                If Not reader.HasRows Then
                    Exit Sub
                End If

                While reader.Read
                    nodeSelectstr = reader(0) & "-" & reader(1)
                    StartNodeID_DropDownList.Items.Add(nodeSelectstr)
                End While
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of the first series with exactly this name, or -1; the builders use it to
    ''' keep series names unique within one rebuild.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        For i As Integer = 0 To Chart1.Series.Count - 1
            If (Chart1.Series(i).Name = SeriesName) Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Resets zoom and removes every series, hiding the legend. Page_Load already rebuilt the chart
    ''' earlier in this request, so the clearing shows in this response, and the next postback
    ''' rebuilds from SelectedNodeID_TextBox unless that text is changed.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
        ResetZoom()

        Chart1.Series.Clear()

        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' A zoom factor of 1 on each axis shows its full range.
    ''' </summary>
    Private Sub ResetZoom()
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
    End Sub

    ''' <summary>
    ''' UpdateGraph is already True on each request, and the rebuild ran in Page_Load before this
    ''' handler; the click only brings about a postback whose Page_Load draws from the current
    ''' controls.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The loop bound is taken once at the start, so removing index 0 that many times empties the
    ''' collection; three series take three passes.
    ''' </summary>
    Private Sub ClearAllGraph()
        For i As Integer = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    ''' <summary>
    ''' Fixed Min and Max are editable only while auto-scale is off. Page_Load is then called again
    ''' so the chart is rebuilt in this request after the text boxes are enabled or disabled.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If (AutoScale_CheckBox.Checked = True) Then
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
    ''' When ticked, replaces the selection with every node in the drop-down; when cleared, empties
    ''' it. With items Select, 3-A and 7-B the text becomes 3,7. A list holding only the placeholder
    ''' leaves the selection empty and exits without calling Page_Load again.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""
            Dim strAllnodes As String = ""
            'skip the 'Select' item at index 0
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If
            strAllnodes = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            For i As Integer = 2 To StartNodeID_DropDownList.Items.Count - 1
                strAllnodes = strAllnodes & "," & StartNodeID_DropDownList.Items(i).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = strAllnodes
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Applies the same reset as ResetZoom, then rebuilds through Page_Load.
    ''' </summary>
    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1

        Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Appends the picked node's ID, the text before the first hyphen, to the comma list. Unlike
    ''' the drop-down's change handler it does not look for an ID already present, and
    ''' ContainsSeries later reduces a repeated ID to one series.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    ''' <summary>
    ''' Only logs; Page_Load on this postback has already read the new state through
    ''' UpdateChartUserSettings and the builders.
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Only logs; the new Y-zoom state was already applied by UpdateChartUserSettings during
    ''' Page_Load on this postback.
    ''' </summary>
    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Sets the start date to the end date minus the number of days in the clicked item's text, so
    ''' an item reading 7 moves the start seven days before the end, and empty text gives 0, making
    ''' start equal end. Text that is not a number makes CInt throw, which is logged and shown.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True
            Dim numday As Integer = 0
            If e.Item.Text <> "" Then
                numday = CInt(e.Item.Text)
            End If
            Dim cultureName As String = globalObject.FirstUserLanguage(Request)
            Dim EndDatetime As Date
            Dim STDatetime As Date
            Dim STDtime As String = StartDT_TextBox.Text
            Dim EndDTime As String = EndDT_TextBox.Text
            If cultureName.Contains("-") Then
                STDatetime = Date.Parse(STDtime, New CultureInfo(cultureName))
            Else
                STDatetime = Date.Parse(STDtime)
            End If
            If cultureName.Contains("-") Then
                EndDatetime = Date.Parse(EndDTime, New CultureInfo(cultureName))
            Else
                EndDatetime = Date.Parse(EndDTime)
            End If
            ' Text and Value both receive the new date, turned into text in the current culture.
            StartDT_TextBox.Text = EndDatetime.AddDays(-numday)
            StartDT_TextBox.Value = EndDatetime.AddDays(-numday)
            ' CompareTo returns 1 when the start read before the change lies after the end, and
            ' then the rebuild in the Page_Load call below is skipped. The test uses that earlier
            ' start, not the one just set.
            If STDatetime.CompareTo(EndDatetime) = 1 Then
                UpdateGraph = False
            End If
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Labels the horizontal axis from the series with the most points, the first one on ties. The
    ''' integer part of e.Value is used as a point index when it is below the model's count, so 3.7
    ''' gives index 3; otherwise e.Value is read as an OLE Automation date. Vertical labels are left
    ''' to the chart.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Temperature(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim count As Integer = Chart1.Series.Count
            Dim maxPoint As Integer = 0
            Dim maxSeries As Integer = 0

            For i As Integer = 0 To count - 1
                If (Chart1.Series(i).Points.Count > maxPoint) Then
                    maxPoint = Chart1.Series(i).Points.Count
                    maxSeries = i
                End If
            Next

            ' When no series has any points, maxSeries stays 0 and the first series is used.
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(maxSeries).SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If model Is Nothing Then
                Exit Sub
            End If

            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim currentDate As Date = Date.FromOADate(e.Value)

            If pointIndex < model.Count Then
                Dim x As Date = model.GetXData(CInt(Fix(e.Value)))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(currentDate)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same labelling as Chart1_ChartFormatAxisLabel_Temperature: series with the most points,
    ''' integer index when in range, otherwise the value read as an OLE Automation date.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Battery(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim count As Integer = Chart1.Series.Count
            Dim maxPoint As Integer = 0
            Dim maxSeries As Integer = 0

            For i As Integer = 0 To count - 1
                If (Chart1.Series(i).Points.Count > maxPoint) Then
                    maxPoint = Chart1.Series(i).Points.Count
                    maxSeries = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(maxSeries).SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If model Is Nothing Then
                Exit Sub
            End If

            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim currentDate As Date = Date.FromOADate(e.Value)

            If pointIndex < model.Count Then
                Dim x As Date = model.GetXData(CInt(Fix(e.Value)))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(currentDate)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same labelling as Chart1_ChartFormatAxisLabel_Temperature; it is wired by its Handles clause
    ''' and again through AddHandler in AddNode_Sequence for each series added.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Sequence(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim count As Integer = Chart1.Series.Count
            Dim maxPoint As Integer = 0
            Dim maxSeries As Integer = 0

            For i As Integer = 0 To count - 1
                If (Chart1.Series(i).Points.Count > maxPoint) Then
                    maxPoint = Chart1.Series(i).Points.Count
                    maxSeries = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(maxSeries).SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If model Is Nothing Then
                Exit Sub
            End If

            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim currentDate As Date = Date.FromOADate(e.Value)

            If pointIndex < model.Count Then
                Dim x As Date = model.GetXData(CInt(Fix(e.Value)))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(currentDate)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same labelling as Chart1_ChartFormatAxisLabel_Temperature; it is wired by its Handles clause
    ''' and again through AddHandler in AddNode_RSSI for each series added.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_RSSI(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim count As Integer = Chart1.Series.Count
            Dim maxPoint As Integer = 0
            Dim maxSeries As Integer = 0

            For i As Integer = 0 To count - 1
                If (Chart1.Series(i).Points.Count > maxPoint) Then
                    maxPoint = Chart1.Series(i).Points.Count
                    maxSeries = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(maxSeries).SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If model Is Nothing Then
                Exit Sub
            End If

            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim currentDate As Date = Date.FromOADate(e.Value)

            If pointIndex < model.Count Then
                Dim x As Date = model.GetXData(CInt(Fix(e.Value)))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(currentDate)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the chosen node's ID to the comma list unless that exact ID is already there. With text
    ''' 3,7, choosing 7-B changes nothing, while choosing 12-C gives 3,7,12.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        Else
            If SelectedNodeID_TextBox.Text <> "" Then
                'if SelectedNodeID_TextBox contains selected node, do not add
                If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-"c)(0)) Then
                    Exit Sub
                Else
                    SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
                End If
            Else
                SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deselects every range shortcut in Menu1 once the start date is edited by hand, so no
    ''' shortcut appears chosen for a range it did not set.
    ''' </summary>
    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_TextBox.TextChanged
        For Each menuitem As MenuItem In Menu1.Items
            menuitem.Selected = False
        Next
    End Sub
    ''' <summary>
    ''' Runs early in the page lifecycle, before control events. When the browser sends a first
    ''' language, it is passed to SetCulture for both parameters; otherwise the default culture
    ''' stays.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim language As String = globalObject.FirstUserLanguage(Request)
        If language <> "" Then
            globalObject.SetCulture(language, language)
        End If
    End Sub

End Class
