' Plots readings of the chosen WFM nodes against time on one chart. The chart has a primary Y axis
' plus door-switch, low-stage and high-stage current axes, and each extra axis joins only when its
' box is ticked. Each request runs Page_Load, which applies chart defaults, clears the series and,
' while UpdateGraph is True, calls AddNode. AddNode sends each ticked box to its AddNode_*YAxis
' method, which orders the ids with WTRNodeOrderlist, fetches all their rows in one call, splits
' them per node and shapes each part into an X/Y table with GetData. These steps share the
' Device_NodeID map from FillNodeList and the extra axis fields, and several handlers rerun
' Page_Load to redraw.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Globalization
Imports Syncfusion.Windows.Forms.Chart
Imports Syncfusion.Drawing
Imports System.Drawing
Imports System.Math
Imports System.Drawing.Drawing2D
Imports Syncfusion.Web.UI.WebControls.Chart
Imports System.Web.UI.WebControls.WebControl

Public Class Graph_Diagnostic_WFM
    Inherits Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Server controls declared in the page markup; WithEvents lets the Handles clauses further
    ''' down attach to their events.
    ''' </summary>
    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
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
    Protected WithEvents ResetZoom_Button0 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ResetZoom_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Log_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu
    Protected WithEvents DoorSwitch_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents HS_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents LS_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Temperature_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Chart1 As Global.Syncfusion.Web.UI.WebControls.Chart.ChartWebControl
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    ''' <summary>
    ''' Helper used for logging, for the error text shown in ErrorDisplay_Label, and for the node,
    ''' data and culture calls made below; a new one is created with each page object, that is, once
    ''' per request.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Gate for drawing in Page_Load. It starts True on every request, and only Menu1_MenuItemClick
    ''' sets it to False, when the old start date lies after the end date, so the reload there skips
    ''' AddNode.
    ''' </summary>
    Dim UpdateGraph As Boolean = True
    Private Const ModuleName As String = "Graph_Diagnostic_WFM.aspx.vb"
    ''' <summary>
    ''' Read while the page object is being constructed, so every request needs this
    ''' connection-string entry in configuration; WTRNodeOrderlist reads the same entry into its own
    ''' local variable.
    ''' </summary>
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Extra vertical axes for door switch, low-stage and high-stage current. They are instance
    ''' fields built anew for each request; InitializeControlSettings adds each one to Chart1.Axes
    ''' only while its box is ticked, and the AddNode_*YAxis methods assign their series to them.
    ''' </summary>
    Dim secYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim terYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim fourthYAxis As New ChartAxis(ChartOrientation.Vertical)
    ''' <summary>
    ''' FillNodeList keys this map by the NodeID column of Nodesettings and stores the DeviceID
    ''' column as the value; every AddNode_*YAxis method looks up each selected id here before
    ''' filtering rows.
    ''' </summary>
    Dim Device_NodeID As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Holds the description only for Nodesettings rows whose DeviceID equals their NodeID, the
    ''' same rows that become dropdown entries.
    ''' </summary>
    Dim Device_Description As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Row count at or above which GetData compresses a node's rows instead of copying them one for
    ''' one. AddNode lowers it to 500 when two or more reading boxes are ticked; as an instance
    ''' field it is back at 100000 on the next request.
    ''' </summary>
    Dim DataCountLimitForCompression_WFM As Integer = 100000

    ''' <summary>
    ''' Runs on every request before any control event handler, and some handlers call it a second
    ''' time to redraw. It builds the chart from the current control state, then replots for the
    ''' query-string nodes and dates only when CR=1 is present.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Stops the browser from caching the page, so each visit is requested from the server
        ' again.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        Dim CreateImage_Flag, NodeID, FilePath, SiteID, StartDT, EndDT As String

        globalObject.SetPageCache(Me)
        ErrorDisplay_Label.Text = ""

        ' First-load defaults: the start is the top of the hour two hours ago and the end the top
        ' of the hour one hour ahead. At 14:35 this gives 12:00 and 15:00 on today's date. At
        ' 01:10 the start becomes 23:00 on the previous date, because the date also comes from the
        ' shifted time. The hour has no leading zero, such as 9:00, so the dropdown values must
        ' use that form.
        If Not Page.IsPostBack Then
            StartTime_DropDownList.SelectedValue = DateAndTime.Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = DateAndTime.Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = DateAndTime.Now.AddHours(1).Hour & ":00"
            EndDT_TextBox.Value = DateAndTime.Now.AddHours(1).Date

            ' The node list is filled here only on first load. On postbacks AddNode calls
            ' FillNodeList when the node map is empty, since the map lives for one request only.
            FillNodeList()
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.ImageHandler
        End If

        ' Chart setup runs on every request before any series exist, so the extra axes are already
        ' in Chart1.Axes when the AddNode_*YAxis methods point series at them.
        InitializeControlSettings()
        ' Runs even when UpdateGraph is False, so in that case the chart shows no series at all;
        ' AddNode clears the series again before it adds its own.
        ClearAllGraph()
        Dim END_DT As String
        ' Start and end are the date text, a space and the hour value, for example the date
        ' followed by 12:00. They stay as text here and are parsed later by the AddNode_*YAxis
        ' methods and GetData.
        Dim STR_DT As String = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
        END_DT = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue
        If UpdateGraph = True Then AddNode(STR_DT, END_DT)
        ' With no series the legend is blanked and hidden, whatever the legend box says.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If


        'Read the CreateImage flag, FilePath, SiteID, NodeID, StartDateTime, EndDateTime
        SiteID = Context.Request.QueryString("SID")
        NodeID = Context.Request.QueryString("NID")
        FilePath = Context.Request.QueryString("FP")
        StartDT = Context.Request.QueryString("SD")
        EndDT = Context.Request.QueryString("ED")

        ' A missing query-string key yields Nothing, which the VB = operator treats as equal to an
        ' empty string, so absent keys fall back to these defaults. The node default is the text
        ' 1-255. The dates default to yesterday and today at midnight, turned into text with the
        ' current culture.
        If NodeID = "" Then NodeID = "1-255"
        If SiteID = "" Then SiteID = "0"
        If StartDT = "" Then StartDT = DateAndTime.Now.AddDays(-1).Date
        If EndDT = "" Then EndDT = DateAndTime.Now.Date

        CreateImage_Flag = Context.Request.QueryString("CR")
        ' Only the value 1 triggers the replot; any other value, or none, leaves the chart as
        ' drawn from the controls above.
        If CreateImage_Flag = "1" Then
            CreateImage(SiteID, NodeID, FilePath, StartDT, EndDT)
        End If

    End Sub
    ''' <summary>
    ''' Sets the fixed look of the chart and configures the three extra axes, adding each one only
    ''' while its reading box is ticked. It ends with UpdateChartUserSettings, so the user choices
    ''' applied there override defaults set here, such as X zooming.
    ''' </summary>
    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.LegendPosition = Syncfusion.Windows.Forms.Chart.ChartDock.Bottom
        ' Series take their colours from this list in the order they are added. AddNode adds the
        ' primary series first, then door switch, low-stage and high-stage.
        Chart1.CustomPalette = New Color() _
            {Color.SandyBrown, _
            Color.Red, _
            Color.BlueViolet, _
            Color.Green, _
            Color.LightPink, _
            Color.MediumBlue, _
            Color.Black, _
            Color.Brown, _
            Color.BurlyWood, _
            Color.CadetBlue, _
            Color.Chocolate, _
            Color.Coral, _
            Color.MediumOrchid, _
            Color.Crimson, _
            Color.LightSlateGray, _
            Color.MediumOrchid, _
            Color.PeachPuff, _
            Color.LimeGreen, _
            Color.Moccasin, _
            Color.Orange, _
            Color.Chartreuse, _
            Color.YellowGreen, _
            Color.Turquoise}
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Emboss
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray

        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        ' Labels turned 270 degrees read from bottom to top, which gives room for the full
        ' date-and-time text from GetFormattedLabelText.
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, System.Drawing.FontStyle.Bold)
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        ' This True does not last: UpdateChartUserSettings turns X zooming off, and back on only
        ' when Temperature is the sole ticked reading box.
        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True

        ErrorDisplay_Label.Text = ""
        Chart1.Text = "WFM Node Packet Graph"
        Chart1.PrimaryXAxis.Title = "Timestamp"
        Chart1.PrimaryYAxis.Title = "WFM NodeID"


        ' Door-switch axis. The Contains check matters when a handler reruns Page_Load in the same
        ' request: the axis object is the same one, so without the check it would be added to the
        ' chart a second time.
        secYAxis.DrawGrid = True
        secYAxis.Range = New MinMaxInfo(0, 1, 2)
        secYAxis.HidePartialLabels = True
        secYAxis.OpposedPosition = False
        secYAxis.LabelIntersectAction = ChartLabelIntersectAction.Rotate
        secYAxis.ValueType = ChartValueType.Double
        secYAxis.Orientation = ChartOrientation.Vertical
        secYAxis.GridLineType.ForeColor = Color.LightGray
        If DoorSwitch_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(secYAxis) Then
            Chart1.Axes.Add(secYAxis)
        End If
        ' Side-by-side layout gives each added vertical axis its own position next to the others.
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.SideBySide
        secYAxis.Title = "Door Switch"

        terYAxis.DrawGrid = True
        ' The low-stage current axis spans 0 to 120 in steps of 20, which gives seven labelled
        ' lines. This range holds only until InitChartBasedOnModel takes the range from the Min
        ' and Max boxes or switches the axis to automatic scaling.
        terYAxis.Range = New MinMaxInfo(0, 120, 20)
        terYAxis.HidePartialLabels = True
        terYAxis.OpposedPosition = False
        terYAxis.LabelIntersectAction = ChartLabelIntersectAction.Rotate
        terYAxis.ValueType = ChartValueType.Double
        terYAxis.Orientation = ChartOrientation.Vertical
        terYAxis.GridLineType.ForeColor = Color.LightGray
        If LS_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(terYAxis) Then
            Chart1.Axes.Add(terYAxis)
        End If
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.SideBySide
        terYAxis.Title = "Lowstage Current(A)"

        fourthYAxis.DrawGrid = True
        ' The high-stage current axis has the same 0 to 120 default range and the same Contains
        ' guard against a second add within one request.
        fourthYAxis.Range = New MinMaxInfo(0, 120, 20)
        fourthYAxis.HidePartialLabels = True
        fourthYAxis.OpposedPosition = False
        fourthYAxis.LabelIntersectAction = ChartLabelIntersectAction.Rotate
        fourthYAxis.ValueType = ChartValueType.Double
        fourthYAxis.Orientation = ChartOrientation.Vertical
        fourthYAxis.GridLineType.ForeColor = Color.LightGray
        If HS_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(fourthYAxis) Then
            Chart1.Axes.Add(fourthYAxis)
        End If
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.SideBySide
        fourthYAxis.Title = "Highstage Current(A)"

        ' Non-indexed mode places points by their X values, which are dates here, rather than
        ' evenly by point number; the X ranges set later in OLE days rely on this.
        Chart1.Indexed = False
        UpdateChartUserSettings()
    End Sub
    ''' <summary>
    ''' Applies the check-box choices: zooming, legend, tooltips, logarithmic scale, and an X range
    ''' taken from the two date boxes. Any exception, such as one from an unparsable date, is logged
    ''' and shown in ErrorDisplay_Label, and the settings after the failing line are not applied for
    ''' this request.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            Chart1.EnableXZooming = False
            Chart1.EnableYZooming = False

            ' X zooming stays off whenever an extra axis is shown and turns on only for a chart
            ' with Temperature alone. Y zooming needs that same state plus the Y-zoom box.
            If Temperature_CheckBox.Checked = True And DoorSwitch_CheckBox.Checked = False And LS_CheckBox.Checked = False And HS_CheckBox.Checked = False Then
                Chart1.EnableXZooming = True
            End If

            If YAXISZOOM_CheckBox.Checked = True And Temperature_CheckBox.Checked = True And DoorSwitch_CheckBox.Checked = False And LS_CheckBox.Checked = False And HS_CheckBox.Checked = False Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            If Legend_CheckBox.Checked Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.SeriesType
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            Chart1.PrimaryXAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.DateTime

            ' CDate runs before the empty checks below, so an empty date box throws here and the
            ' catch skips the tooltip and log settings.
            Dim FromDate As DateTime = CDate(StartDT_TextBox.Text)
            Dim ToDate As DateTime = CDate(EndDT_TextBox.Text)

            If StartDT_TextBox.Text <> "" Then
                FromDate = CDate(StartDT_TextBox.Text)
            End If

            If EndDT_TextBox.Text <> "" Then
                ToDate = CDate(EndDT_TextBox.Text)
            End If

            ' These are OLE Automation dates, counted in days. The textboxes hold only
            ' a date, so the range runs from midnight to midnight.
            Dim xMin As Double = FromDate.ToOADate
            Dim xMax As Double = ToDate.ToOADate

            ' The axis gets ten intervals. For boxes one day apart the span is 1.0, so labels fall
            ' every 0.1 day, which is 2.4 hours. GetData later replaces this range with one that
            ' includes the chosen hours.
            Dim intervalX As Double = (xMax - xMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(xMin, xMax, intervalX)


            ' Tooltips and region calculation are switched on and off together; the tooltip text
            ' itself comes from the series_PrepareStyle handlers.
            If Tooltip_CheckBox.Checked Then
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            ' The log scale applies only to the primary and door-switch axes; the two current axes
            ' stay linear. With the box ticked, GetData also drops zero values, which a
            ' logarithmic axis cannot place.
            If Log_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Logarithmic
                secYAxis.ValueType = ChartValueType.Logarithmic
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Replots for the query-string site, nodes and dates. It writes the ids into the node box that
    ''' the AddNode_*YAxis methods read, then calls AddNode with the same dates. The node text is
    ''' used as given, for example the default 1-255.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)

        Dim graphPath As String

        Try

            'Clear the graph chart
            ClearAllGraph()

            ' The AddNode_*YAxis methods take their dates from the arguments, not from these
            ' boxes; the boxes show the chosen range on the page.
            StartDT_TextBox.Text = StartDate
            EndDT_TextBox.Text = EndDate

            'Populate the Node_seetings text box with NodeID values in the NodeID paramter
            SelectedNodeID_TextBox.Text = NodeID

            'Call the graph class Add node logic
            AddNode(StartDate, EndDate)

            graphPath = FilePath & "\" & "NodeReading_" & SiteID & "_" & NodeID & ".png"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds all series for the given start and end texts. It counts the ticked reading boxes to
    ''' pick the compression limit, then calls one AddNode_*YAxis method per ticked box. Each of
    ''' those catches its own failures, so the later ones still run.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        Try

            Chart1.Series.Clear()

            ' The node map is empty on every postback until it is filled here, which keeps the
            ' Device_NodeID lookups from throwing. When Page_Load reruns in the same request the
            ' map is already full, so FillNodeList is not called twice and its Add calls never
            ' meet existing keys.
            If Device_NodeID.Count = 0 Then FillNodeList()
            Dim TotalCheckBoxChecked As Integer = 0

            If Temperature_CheckBox.Checked = True Then TotalCheckBoxChecked += 1
            If DoorSwitch_CheckBox.Checked = True Then TotalCheckBoxChecked += 1
            If LS_CheckBox.Checked = True Then TotalCheckBoxChecked += 1
            If HS_CheckBox.Checked = True Then TotalCheckBoxChecked += 1


            ' With two or more readings on one chart the limit drops to 500. For example, with
            ' Temperature and Low-stage ticked, a node with 600 rows in range is compressed by
            ' GetData; with Temperature alone all 600 rows would be plotted. The lowered value
            ' holds for the rest of the request.
            If TotalCheckBoxChecked >= 2 Then DataCountLimitForCompression_WFM = 500

            ' The primary-axis series reads column 6 through the NODEID branch; each other box
            ' adds the series of its own axis.
            If Temperature_CheckBox.Checked = True Then
                AddNode_PrimYAxis(StartDate, EndDate)
            End If
            If DoorSwitch_CheckBox.Checked = True Then
                AddNode_SecYAxis(StartDate, EndDate)
            End If
            If LS_CheckBox.Checked = True Then
                AddNode_TerYAxis(StartDate, EndDate)
            End If
            If HS_CheckBox.Checked = True Then
                AddNode_ForYAxis(StartDate, EndDate)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other three axis methods, this one first turns the start and end texts from the
    ''' browser culture into en-US text and uses those for the ordering and data queries. GetData
    ''' still receives the original texts.
    ''' </summary>
    Private Sub AddNode_PrimYAxis(ByVal StartDate As String, ByVal EndDate As String)    'This function add the data corresponding to primary Y axis.
        Dim NodeIDList As List(Of Integer)
        Dim NodeIDListCol As List(Of Integer)
        Dim tDT As DataTable
        Dim NodeID As Integer
        Dim DeviceID As Integer
        Dim SeriesName As String
        Dim STRowCount As Integer = 0
        Dim CompressedDataCount As Integer
        Dim data As Global.System.Data.DataTable
        Dim STDateTime, EDDateTime As Date

        ' An empty node box adds nothing. The exit comes before BeginUpdate, so no EndUpdate is
        ' owed.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        'Added for holding update
        Chart1.Series.BeginUpdate()

        Try
            ' A language with a region, such as de-DE, parses day-first text; a bare language such
            ' as de falls back to the current culture. Either way the result is rewritten
            ' month-first as en-US text, so day 31 of January comes out as 1/31 followed by the
            ' year and time.
            Dim userLanguage As String = globalObject.FirstUserLanguage(Request)

            If userLanguage.Contains("-") Then
                STDateTime = DateTime.Parse(StartDate, New CultureInfo(userLanguage))
            Else
                STDateTime = DateTime.Parse(StartDate)
            End If

            Dim STTimeStamp As String = STDateTime.ToString(New CultureInfo("en-US"))

            If userLanguage.Contains("-") Then
                EDDateTime = DateTime.Parse(EndDate, New CultureInfo(userLanguage))
            Else
                EDDateTime = DateTime.Parse(EndDate)
            End If

            Dim EDTimeStamp As String = EDDateTime.ToString(New CultureInfo("en-US"))

            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            ' Reorders the ids by each node's latest Reading5 value in the range, highest first,
            ' so series are added and coloured in that order; ids with no reading in the range
            ' drop out of the list.
            NodeIDListCol = WTRNodeOrderlist(NodeIDList, STTimeStamp, EDTimeStamp, "Reading5")
            Dim NodeIDUnits As String = ""
            Dim objDefaultView As DataView
            Dim objDataTable As DataTable
            Dim TotalDeviceNodeIDList As New Text.StringBuilder

            ' Joins the ordered ids into one comma list, so 12, 3 and 7 become 12,3,7 and a single
            ' fetch returns the rows of every node.
            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    TotalDeviceNodeIDList.Append(",")
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                Else
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                End If
            Next


            ' One fetch for all nodes; the loop below slices it per node instead of querying once
            ' per node.
            tDT = globalObject.GetDataForGraph_WFM(TotalDeviceNodeIDList.ToString(), STTimeStamp, EDTimeStamp, "")
            For n As Integer = 0 To NodeIDListCol.Count - 1
                DeviceID = NodeIDListCol(n)
                NodeIDUnits = globalObject.GetNodeIDUnits(DeviceID)
                ' The listed id is looked up among the NodeID-column keys and replaced by that
                ' row's DeviceID value, which then filters the rows and starts the series name. An
                ' id not in the map throws KeyNotFoundException; the catch below then ends the
                ' whole loop, so later nodes get no series.
                NodeID = Device_NodeID.Item(DeviceID)
                DeviceID = NodeID
                SeriesName = ""
                CompressedDataCount = 0

                objDefaultView = tDT.DefaultView
                ' The shared DefaultView is refiltered on every pass. ToTable copies the matching
                ' rows, so the next pass's filter does not change this copy. For DeviceID 7 the
                ' filter text is NodeID=7.
                objDefaultView.RowFilter = "NodeID=" & DeviceID
                objDataTable = objDefaultView.ToTable()


                STRowCount = objDataTable.Rows.Count

                ' A node with no rows in the range gets no series, so GetData is never called with
                ' an empty table.
                If STRowCount <> 0 Then
                    ' GetData returns the X/Y table, sets SeriesName to column 5 of the node's
                    ' last row, and sets CompressedDataCount to the number of points left after
                    ' compression, or 0 when the rows were copied unchanged.
                    data = GetData(DeviceID, StartDate, EndDate, SeriesName, "NODEID", CompressedDataCount, objDataTable)
                    If data Is Nothing Then Continue For 'Nothing data is returned

                    ' For DeviceID 7 and column text abc the name is 7-abc; the tooltip handler
                    ' shows only the part before the first dash.
                    SeriesName = DeviceID & "-" & SeriesName

                    ' A name already in the chart is skipped, so an id that reaches the list twice
                    ' still yields one series.
                    If ContainsSeries(SeriesName) > -1 Then Continue For 'Same series already present in the chart

                    Dim series As New ChartSeries(SeriesName, ChartSeriesType.Line)

                    ' The model binds the series to the X and Y columns of the table GetData
                    ' built.
                    Dim model = New ChartImportData.ChartOversizedDataBindModel(Chart1, data, "X", "Y")

                    ' Called for every series added; each call applies the same Y range settings
                    ' from the scale controls.
                    InitChartBasedOnModel(model)
                    series.SeriesModel = model
                    ' The PrepareStyle handler supplies each point's tooltip text.
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle_PrimYAxis
                    Chart1.Series.Add(series)
                    ' Each pass adds one more subscription on top of the Handles clause. The
                    ' handler computes the same label from the same inputs every time it runs.
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    ' Point symbols are drawn only for uncompressed series, so a compressed series
                    ' shows as a bare line. The symbol fill and border take the series colour, so
                    ' the dots match the line.
                    If CompressedDataCount = 0 Then
                        series.Style.Symbol.Size = New Size(3, 3)
                        series.Style.Symbol.Shape = ChartSymbolShape.Circle
                        series.Style.Symbol.ResetColor()
                        series.Style.Symbol.Color = series.BackColor

                        'Hiding the current values through tooltip.
                        series.Style.DisplayText = False
                        series.Style.Symbol.Border.Color = series.BackColor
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
    ''' Door-switch series follow the primary flow with four differences: the start and end texts
    ''' reach the ordering and data queries as typed, the ids are ordered by Reading4, GetData reads
    ''' column 3, and each series goes on secYAxis.
    ''' </summary>
    Private Sub AddNode_SecYAxis(ByVal StartDate As String, ByVal EndDate As String)      'This function adds data for Door Switch for secondary Y axis.
        Dim tDT As DataTable
        Dim NodeIDList As List(Of Integer)
        Dim NodeIDListCol As List(Of Integer)
        Dim NodeID As Integer
        Dim DeviceID As Integer
        Dim SeriesName As String
        Dim STRowCount As Integer = 0
        Dim CompressedDataCount As Integer
        Dim data As Global.System.Data.DataTable

        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Try

            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            NodeIDListCol = WTRNodeOrderlist(NodeIDList, StartDate, EndDate, "Reading4")
            Dim NodeIDUnits As String = ""
            Dim objDefaultView As DataView
            Dim objDataTable As DataTable
            Dim TotalDeviceNodeIDList As New Text.StringBuilder


            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    TotalDeviceNodeIDList.Append(",")
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                Else
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                End If
            Next

            ' One fetch of all ordered ids, sliced per node below as in the primary method.
            tDT = globalObject.GetDataForGraph_WFM(TotalDeviceNodeIDList.ToString(), StartDate, EndDate, "")

            For n As Integer = 0 To NodeIDListCol.Count - 1
                DeviceID = NodeIDListCol(n)
                NodeIDUnits = globalObject.GetNodeIDUnits(DeviceID)
                ' The same NodeID-to-DeviceID lookup as the primary method; an unknown id throws,
                ' and the catch ends the loop.
                NodeID = Device_NodeID.Item(DeviceID)
                DeviceID = NodeID
                SeriesName = ""
                CompressedDataCount = 0

                objDefaultView = tDT.DefaultView
                objDefaultView.RowFilter = "NodeID=" & DeviceID
                objDataTable = objDefaultView.ToTable()


                STRowCount = objDataTable.Rows.Count

                If STRowCount <> 0 Then
                    data = GetData(DeviceID, StartDate, EndDate, SeriesName, "DOORSWITCH", CompressedDataCount, objDataTable)
                    If data Is Nothing Then Continue For 'Nothing data is returned

                    ' The _DoorSwitch suffix keeps these names apart from the same node's primary
                    ' series, so ContainsSeries does not take them for duplicates.
                    SeriesName = DeviceID & "-" & SeriesName & "_DoorSwitch"

                    If ContainsSeries(SeriesName) > -1 Then Continue For 'Same series already present in the chart

                    Dim series As New ChartSeries(SeriesName, ChartSeriesType.Line)
                    Dim model = New ChartImportData.ChartOversizedDataBindModel(Chart1, data, "X", "Y")
                    InitChartBasedOnModel(model)
                    series.SeriesModel = model
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle_SecYAxis
                    Chart1.Series.Add(series)
                    ' Attaches the door-switch label handler rather than the primary one; all four
                    ' label handlers produce the same horizontal-axis label.
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_SecYAxis

                    If CompressedDataCount = 0 Then
                        series.Style.Symbol.Size = New Size(3, 3)
                        series.Style.Symbol.Shape = ChartSymbolShape.Circle
                        series.Style.Symbol.ResetColor()
                        series.Style.Symbol.Color = series.BackColor

                        'Hiding the current values through tooltip.
                        series.Style.DisplayText = False
                        series.Style.Symbol.Border.Color = series.BackColor
                    End If

                    'Assign the series with separate Y axis. 
                    series.YAxis = secYAxis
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
    ''' Low-stage current series: ids ordered by Reading1, GetData reads column 1 through LSC, and
    ''' each series goes on terYAxis. The dates pass to the queries as typed.
    ''' </summary>
    Private Sub AddNode_TerYAxis(ByVal StartDate As String, ByVal EndDate As String)    'This function add data for specific series in Lowstage Current.
        Dim tDT As DataTable
        Dim NodeIDList As List(Of Integer)
        Dim NodeIDListCol As List(Of Integer)
        Dim NodeID As Integer
        Dim DeviceID As Integer
        Dim SeriesName As String
        Dim STRowCount As Integer = 0
        Dim CompressedDataCount As Integer
        Dim data As Global.System.Data.DataTable

        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        'Added for holding update
        Chart1.Series.BeginUpdate()

        Try

            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            NodeIDListCol = WTRNodeOrderlist(NodeIDList, StartDate, EndDate, "Reading1")
            Dim NodeIDUnits As String = ""
            Dim objDefaultView As DataView
            Dim objDataTable As DataTable
            Dim TotalDeviceNodeIDList As New Text.StringBuilder


            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    TotalDeviceNodeIDList.Append(",")
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                Else
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                End If
            Next


            tDT = globalObject.GetDataForGraph_WFM(TotalDeviceNodeIDList.ToString(), StartDate, EndDate, "")
            For n As Integer = 0 To NodeIDListCol.Count - 1
                DeviceID = NodeIDListCol(n)
                NodeIDUnits = globalObject.GetNodeIDUnits(DeviceID)
                NodeID = Device_NodeID.Item(DeviceID)
                DeviceID = NodeID
                SeriesName = ""
                CompressedDataCount = 0

                objDefaultView = tDT.DefaultView
                objDefaultView.RowFilter = "NodeID=" & DeviceID
                objDataTable = objDefaultView.ToTable()


                STRowCount = objDataTable.Rows.Count

                If STRowCount <> 0 Then
                    data = GetData(DeviceID, StartDate, EndDate, SeriesName, "LSC", CompressedDataCount, objDataTable)
                    If data Is Nothing Then Continue For 'Nothing data is returned

                    ' The _Lowstage Current suffix separates these names from the node's series on
                    ' the other axes.
                    SeriesName = DeviceID & "-" & SeriesName & "_Lowstage Current"

                    If ContainsSeries(SeriesName) > -1 Then Continue For 'Same series already present in the chart

                    Dim series As New ChartSeries(SeriesName, ChartSeriesType.Line)
                    Dim model = New ChartImportData.ChartOversizedDataBindModel(Chart1, data, "X", "Y")
                    InitChartBasedOnModel(model)
                    series.SeriesModel = model
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle_TerYAxis
                    Chart1.Series.Add(series)
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    If CompressedDataCount = 0 Then
                        series.Style.Symbol.Size = New Size(3, 3)
                        series.Style.Symbol.Shape = ChartSymbolShape.Circle
                        series.Style.Symbol.ResetColor()
                        series.Style.Symbol.Color = series.BackColor

                        'Hiding the current values through tooltip.
                        series.Style.DisplayText = False
                        series.Style.Symbol.Border.Color = series.BackColor
                    End If

                    '' Assign the series with separate Y axis.
                    series.YAxis = terYAxis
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
    ''' High-stage current series: ids ordered by Reading2, GetData reads column 2 through HSC, and
    ''' each series goes on fourthYAxis. The dates pass to the queries as typed.
    ''' </summary>
    Private Sub AddNode_ForYAxis(ByVal StartDate As String, ByVal EndDate As String)    'This function add data for specific series in fourth Yaxis.
        Dim tDT As DataTable
        Dim NodeIDList As List(Of Integer)
        Dim NodeIDListCol As List(Of Integer)
        Dim NodeID As Integer
        Dim DeviceID As Integer
        Dim SeriesName As String
        Dim STRowCount As Integer = 0
        Dim CompressedDataCount As Integer
        Dim data As Global.System.Data.DataTable

        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        'Added for holding update
        Chart1.Series.BeginUpdate()

        Try

            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            NodeIDListCol = WTRNodeOrderlist(NodeIDList, StartDate, EndDate, "Reading2")
            Dim NodeIDUnits As String = ""
            Dim objDefaultView As DataView
            Dim objDataTable As DataTable
            Dim TotalDeviceNodeIDList As New Text.StringBuilder


            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    TotalDeviceNodeIDList.Append(",")
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                Else
                    TotalDeviceNodeIDList.Append(NodeIDListCol(i))
                End If
            Next


            tDT = globalObject.GetDataForGraph_WFM(TotalDeviceNodeIDList.ToString(), StartDate, EndDate, "")
            For n As Integer = 0 To NodeIDListCol.Count - 1
                DeviceID = NodeIDListCol(n)
                NodeIDUnits = globalObject.GetNodeIDUnits(DeviceID)
                NodeID = Device_NodeID.Item(DeviceID)
                DeviceID = NodeID
                SeriesName = ""
                CompressedDataCount = 0

                objDefaultView = tDT.DefaultView
                objDefaultView.RowFilter = "NodeID=" & DeviceID
                objDataTable = objDefaultView.ToTable()


                STRowCount = objDataTable.Rows.Count

                If STRowCount <> 0 Then
                    data = GetData(DeviceID, StartDate, EndDate, SeriesName, "HSC", CompressedDataCount, objDataTable)
                    ' The _Highstage Current suffix separates these names from the node's series
                    ' on the other axes.
                    SeriesName = DeviceID & "-" & SeriesName & "_Highstage Current"

                    If ContainsSeries(SeriesName) > -1 Then Continue For 'Same series already present in the chart

                    Dim series As New ChartSeries(SeriesName, ChartSeriesType.Line)
                    Dim model = New ChartImportData.ChartOversizedDataBindModel(Chart1, data, "X", "Y")
                    InitChartBasedOnModel(model)
                    series.SeriesModel = model
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle_ForYAxis
                    Chart1.Series.Add(series)
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    If CompressedDataCount = 0 Then
                        series.Style.Symbol.Size = New Size(3, 3)
                        series.Style.Symbol.Shape = ChartSymbolShape.Circle
                        series.Style.Symbol.ResetColor()
                        series.Style.Symbol.Color = series.BackColor

                        'Hiding the current values through tooltip.
                        series.Style.DisplayText = False
                        series.Style.Symbol.Border.Color = series.BackColor
                    End If

                    '' Assign the series with separate Y axis.
                    series.YAxis = fourthYAxis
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
    ''' With Auto Scale ticked, the primary and both current axes fit their data. Otherwise every Y
    ''' axis takes its range from the Min and Max boxes.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            ' Runs once per series added, so each series repeats the same settings and the last
            ' call decides the ranges.
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                terYAxis.RangeType = ChartAxisRangeType.Auto
                fourthYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set
                terYAxis.RangeType = ChartAxisRangeType.Set
                fourthYAxis.RangeType = ChartAxisRangeType.Set
                ' The manual range's interval is a tenth of the span. For example, Min 0 and Max 50
                ' step by 5, and Min 20 and Max 50 step by 3, ten intervals each.
                ' Non-numeric text throws before any range is assigned, so the axes are left in
                ' Set mode with their old ranges.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                secYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                terYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                fourthYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds the X/Y table for one node from its slice of the fetched rows. Columns are read by
    ''' position: 0 is the timestamp, 1 low-stage, 2 high-stage, 3 door switch, 4 temperature, 5 the
    ''' series-name text, and 6 the primary reading chosen by NODEID. Rows with a null value are
    ''' skipped. Any exception is logged, and the function returns Nothing.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByRef CompressedDataCount As Integer, ByVal Node_DataTable As DataTable) As DataTable
        Try
            Dim STDate, EndDate1 As DateTime
            ' An unparsable start or end text throws here, so GetData returns Nothing before it
            ' reads any rows.
            STDate = CDate(StartDate)
            EndDate1 = CDate(EndDate)
            Dim GraphDataTable As DataTable = New DataTable()
            Dim XCol As Global.System.Data.DataColumn = New Global.System.Data.DataColumn("X", GetType(Date))
            GraphDataTable.Columns.Add(XCol)
            ' No type is given, so the Y column takes the DataColumn default of String and each
            ' Double is stored as text.
            GraphDataTable.Columns.Add(New Global.System.Data.DataColumn("Y"))
            Dim dicGraph As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)()
            Dim CompressedDataTableCount As Integer = 0
            Dim NodeCnt As Double = 0
            CompressedDataTableCount = Node_DataTable.Rows.Count
            Dim STDatetime As DateTime
            Dim SysDatetime As DateTime
            Dim Log_dbval As Double = 0
            Dim dr As DataRow

            ' Below the limit, every row is copied in order, duplicate timestamps included. At or
            ' above it, the rows go through a timestamp dictionary and GetCompressedData. With the
            ' default limit of 100000, a node with 100000 rows is compressed and one with 99999 is
            ' not.
            If CompressedDataTableCount < DataCountLimitForCompression_WFM Then
                '' Transfering the data to graph data table.
                For g As Integer = 0 To Node_DataTable.Rows.Count - 1
                    ' SeriesName is set before any skip, so it ends as column 5 of the table's
                    ' last row even when that row itself is skipped.
                    SeriesName = Node_DataTable.Rows(g).Item(5)
                    SysDatetime = CDate(Node_DataTable.Rows(g).Item(0))

                    If DataType = "LSC" Then
                        If Node_DataTable.Rows(g).Item(1) Is DBNull.Value Then Continue For

                        ' In log mode zeros are dropped, because a logarithmic axis has no place
                        ' for 0; negative values are kept.
                        If Log_CheckBox.Checked = True Then
                            If Node_DataTable.Rows(g).Item(1) = 0 Then
                                Continue For
                            End If
                        End If

                        Log_dbval = CDbl(Node_DataTable.Rows(g).Item(1))
                    ElseIf DataType = "HSC" Then
                        If Node_DataTable.Rows(g).Item(2) Is DBNull.Value Then Continue For

                        If Log_CheckBox.Checked = True Then
                            If Node_DataTable.Rows(g).Item(2) = 0 Then
                                Continue For
                            End If
                        End If

                        Log_dbval = CDbl(Node_DataTable.Rows(g).Item(2))
                    ElseIf DataType = "DOORSWITCH" Then
                        If Node_DataTable.Rows(g).Item(3) Is DBNull.Value Then Continue For 'The datatype isn't correctly read. Passes the data which is invalid.

                        If Log_CheckBox.Checked = True Then
                            If Node_DataTable.Rows(g).Item(3) = 0 Then
                                Continue For
                            End If
                        End If

                        Log_dbval = CDbl(Node_DataTable.Rows(g).Item(3))

                    ElseIf DataType = "TEMPERATURE" Then
                        If Node_DataTable.Rows(g).Item(4) Is DBNull.Value Then Continue For

                        If Log_CheckBox.Checked = True Then
                            If Node_DataTable.Rows(g).Item(4) = 0 Then
                                Continue For
                            End If
                        End If

                        Log_dbval = CDbl(Node_DataTable.Rows(g).Item(4))
                    ElseIf DataType = "NODEID" Then
                        ' NODEID reads column 6, the value AddNode_PrimYAxis plots.
                        If Node_DataTable.Rows(g).Item(6) Is DBNull.Value Then Continue For

                        If Log_CheckBox.Checked = True Then
                            If Node_DataTable.Rows(g).Item(6) = 0 Then
                                Continue For
                            End If
                        End If

                        Log_dbval = CDbl(Node_DataTable.Rows(g).Item(6))
                    End If

                    dr = GraphDataTable.NewRow
                    dr(0) = SysDatetime
                    dr(1) = Log_dbval
                    GraphDataTable.Rows.Add(dr)
                Next
            Else

                '' Adding the data to the graph dictionary.
                dicGraph.Clear()

                ' The dictionary keeps the first non-null value for each timestamp and ignores
                ' later rows with the same time. A row skipped for a null value leaves its
                ' timestamp free, so a later row at that time can still be added.
                For n As Integer = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(n).Item(5)
                    If dicGraph.ContainsKey(CDate(Node_DataTable.Rows(n).Item(0))) = False Then

                        If DataType = "LSC" Then
                            If Node_DataTable.Rows(n).Item(1) Is DBNull.Value Then Continue For
                            dicGraph.Add(CDate(Node_DataTable.Rows(n).Item(0)), CDbl(Node_DataTable.Rows(n).Item(1)))
                        ElseIf DataType = "HSC" Then
                            If Node_DataTable.Rows(n).Item(2) Is DBNull.Value Then Continue For
                            dicGraph.Add(CDate(Node_DataTable.Rows(n).Item(0)), CDbl(Node_DataTable.Rows(n).Item(2)))
                        ElseIf DataType = "DOORSWITCH" Then
                            If Node_DataTable.Rows(n).Item(3) Is DBNull.Value Then Continue For
                            dicGraph.Add(CDate(Node_DataTable.Rows(n).Item(0)), CDbl(Node_DataTable.Rows(n).Item(3)))
                        ElseIf DataType = "TEMPERATURE" Then
                            If Node_DataTable.Rows(n).Item(4) Is DBNull.Value Then Continue For
                            dicGraph.Add(CDate(Node_DataTable.Rows(n).Item(0)), CDbl(Node_DataTable.Rows(n).Item(4)))
                        ElseIf DataType = "NODEID" Then
                            If Node_DataTable.Rows(n).Item(6) Is DBNull.Value Then Continue For
                            dicGraph.Add(CDate(Node_DataTable.Rows(n).Item(0)), CDbl(Node_DataTable.Rows(n).Item(6)))
                        End If

                    End If
                Next

                Dim CompressedData As Dictionary(Of DateTime, Double)

                ' The node's delta setting is fetched per node and passed to the compressor
                ' together with the deduplicated points.
                Dim DeltaVal As Integer = globalObject.GetNodeIDDelta(NodeID)

                CompressedData = globalObject.GetCompressedData(dicGraph, DeltaVal)  'This function returns decimated data. In this way, the data for a very long time range is optimized for faster display.

                '' Transfering compressed data to graph data table.
                For Each val As KeyValuePair(Of DateTime, Double) In CompressedData
                    ' In log mode zeros are removed after compression, so the compressor still
                    ' sees them.
                    If Log_CheckBox.Checked = True Then
                        If val.Value = 0 Then
                            Continue For
                        End If
                    End If
                    STDatetime = val.Key
                    NodeCnt = val.Value
                    dr = GraphDataTable.NewRow
                    dr(0) = STDatetime
                    dr(1) = NodeCnt
                    GraphDataTable.Rows.Add(dr)
                Next
                ' A nonzero count tells the caller the series was compressed. An empty compressed
                ' result gives 0, which the caller treats as uncompressed data.
                CompressedDataCount = CompressedData.Count
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & CompressedDataTableCount & ";" & CompressedData.Count, "TALVITRAWebApp", ModuleName)
            End If
            ' Replaces the midnight-to-midnight range from UpdateChartUserSettings with one built
            ' from the full start and end texts. For 12:00 to 15:00 on one day the span is 0.125
            ' day and the interval 0.0125 day, or 18 minutes. Every GetData call sets this same
            ' range again.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            ' Assigning the text to a DateTime converts it with the current culture, as CDate does
            ' above.
            Dim FromDate As DateTime = StartDate
            Dim ToDate As DateTime = EndDate
            Dim xMin As Double = FromDate.ToOADate
            Dim xMax As Double = ToDate.ToOADate
            Dim intervalX As Double = (xMax - xMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(xMin, xMax, intervalX)
            Return GraphDataTable
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts the WTRReadings rows for one node within the time range. It returns the last count
    ''' read, 0 when the reader has no rows, and 0 after an exception raised before any row is read;
    ''' the exception is logged and shown.
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim RowCount As Integer = 0
        Dim SQL_String As String = ""
        SQL_String = "SELECT Count(*) as [RowCount]  FROM [dbo].[WTRReadings]  where NodeID in(" & NodeID & ") and timestamp between @StartDT and @EndDT"
        Try
            Using ConnToSQL As SqlConnection = New SqlConnection(ConnectionString)
                ConnToSQL.Open()
                Dim Cmd As New SqlCommand(SQL_String, ConnToSQL)
                Cmd.Parameters.AddWithValue("@StartDT", STDatetime)
                Cmd.Parameters.AddWithValue("@EndDT", EndDatetime)
                Dim DR As SqlDataReader = Cmd.ExecuteReader()
                If Not DR.HasRows Then Return 0
                RowCount = 0
                While DR.Read
                    RowCount = CInt(DR(0))
                End While
                ConnToSQL.Close()
            End Using
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return RowCount
    End Function

    ''' <summary>
    ''' Sets the tooltip for one point: the id part of the series name, the timestamp, and the value
    ''' with no decimals, separated by HTML line breaks. For series 7-abc and a value of 23.6, it
    ''' shows 7, the time and 24.
    ''' </summary>
    Private Sub series_PrepareStyle_PrimYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As Date = CDate(model.GetXData(args.Index))
                Dim y As Double = model.GetY(args.Index)(0)
                args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" _
                                & GetFormattedLabelText(x) & ";<br/>" _
                                & y.ToString("F0")
            End If

            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Door-switch tooltip: the full series name, the timestamp, and the value rounded to a whole
    ''' number, so 1.0 shows as 1.
    ''' </summary>
    Private Sub series_PrepareStyle_SecYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim x As Date = CDate(model.GetXData(args.Index))
                Dim y As Double = model.GetY(args.Index)(0)
                args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Doorswitch= " & y.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Low-stage tooltip with two decimals below 1 and one decimal otherwise: 0.456 shows as 0.46
    ''' and 12.34 as 12.3. Negative values fall into the below-1 case.
    ''' </summary>
    Private Sub series_PrepareStyle_TerYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim x As Date = CDate(model.GetXData(args.Index))
                Dim y As Double = model.GetY(args.Index)(0)
                If y < 1 Then
                    args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Lowstage Current= " & y.ToString("F2")
                Else
                    args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Lowstage Current= " & y.ToString("F1")
                End If

            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' High-stage tooltip with the same precision rule as low-stage: 0.5 shows as 0.50 and 7.26 as
    ''' 7.3.
    ''' </summary>
    Private Sub series_PrepareStyle_ForYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim x As Date = CDate(model.GetXData(args.Index))
                Dim y As Double = model.GetY(args.Index)(0)
                If y < 1 Then
                    args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Highstage Current= " & y.ToString("F2")
                Else
                    args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(x) & "; <br/> Highstage Current= " & y.ToString("F1")
                End If

            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Used for every tooltip and axis label. DateTime.ToString with no format gives the current
    ''' culture's short date and long time.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As Date) As String
        Return dtX.ToString()
    End Function

    ''' <summary>
    ''' Orders node ids by their latest reading in the range, highest first. The inner query finds
    ''' each node's newest timestamp between the bounds, the join brings back the chosen reading
    ''' column from that row, and only listed ids are kept. A list of zero or one id comes back
    ''' unchanged, without a query.
    ''' </summary>
    Private Function WTRNodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String, ByVal Reading As String) As List(Of Integer)
        Dim TempCount As New Text.StringBuilder
        Dim SQL_String As String = ""

        ' Builds the comma list for the IN clause, so 3, 8 and 12 give 3,8,12 with no trailing
        ' comma.
        For NodesList As Integer = 0 To NodeIDListCol.Count - 1
            TempCount.Append(NodeIDListCol(NodesList))
            If NodesList < NodeIDListCol.Count - 1 Then
                TempCount.Append(",")
            End If
        Next

        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        SQL_String = ""
        Dim NodeIDListColtemp As New List(Of Integer)

        If NodeIDListCol.Count <= 1 Then
            NodeIDListColtemp = NodeIDListCol
            Return NodeIDListColtemp
        End If


        ' The column name and the id list are written into the SQL text, and only the two bounds
        ' go in as parameters; vbTab serves as whitespace in the statement.
        SQL_String = "select" & vbTab & "re.nodeid, re.timestamp, re." & Reading & " from    dbo.WTRReadings_EngValue re Join (" & _
                     " SELECT" & vbTab & "NodeID, MAX([timestamp]) AS [timestamp]" & _
                     " FROM dbo.WTRReadings_EngValue" & _
                     " where timestamp between @StartDT and @EndDT Group BY NodeID ) reMax ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp " & _
                     "where" & vbTab & "re.NodeID in (" & TempCount.ToString & ")  order by re." & Reading & " DESC "

        Try
            Using ConnToSQL As SqlConnection = New SqlConnection(ConnectionString)
                ConnToSQL.Open()
                Dim Cmd As New SqlCommand(SQL_String, ConnToSQL)
                Cmd.Parameters.AddWithValue("@StartDT", stDatetime)
                Cmd.Parameters.AddWithValue("@EndDT", edDatetime)
                Dim DR As SqlDataReader = Cmd.ExecuteReader()
                ' When no listed id has a row in range, the input list comes back unchanged, so
                ' the caller still tries every id.
                If Not DR.HasRows Then Return NodeIDListCol
                While DR.Read
                    ' A node with two rows at its newest timestamp appears twice; the callers then
                    ' skip the second series by its name.
                    NodeIDListColtemp.Add(CInt(DR(0)))
                End While
                ConnToSQL.Close()
            End Using
        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        ' Ids with no reading in range are absent from this list. After an exception it holds only
        ' the ids read so far, possibly none, so fewer series, or none, are drawn.
        Return NodeIDListColtemp

    End Function

    ''' <summary>
    ''' Loads the WFM rows of Nodesettings into the node dropdown and the two maps, and keeps the
    ''' user's selection.
    ''' </summary>
    Private Sub FillNodeList()

        ' The selection is read before the list is cleared and restored at the end.
        Dim NodeID As String = StartNodeID_DropDownList.SelectedValue
        Dim NodeList, SQL_String As String

        NodeList = ""
        SQL_String = ""

        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")


        SQL_String = "SELECT [DeviceID],[description],[NodeID] FROM [dbo].[Nodesettings] where DeviceDetail='WFM'"

        Try
            Using ConnToSQL As SqlConnection = New SqlConnection(ConnectionString)
                ConnToSQL.Open()

                Dim Cmd As New SqlCommand(SQL_String, ConnToSQL)
                Dim DR As SqlDataReader = Cmd.ExecuteReader()

                ' With no WFM rows, only the Select placeholder remains and both maps stay empty.
                If Not DR.HasRows Then Return

                While DR.Read
                    ' Only rows whose DeviceID equals their NodeID become dropdown entries, shown
                    ' as id-description, such as 5-abc. Every row goes into Device_NodeID, so a
                    ' row of 9, xyz, 12 maps 12 to 9 without a dropdown entry. A repeated NodeID
                    ' value makes Add throw, and the catch stops the fill at that row.
                    If DR.Item(0) = DR.Item(2) Then
                        NodeList = DR(0) & "-" & DR(1)
                        StartNodeID_DropDownList.Items.Add(NodeList)
                        Device_Description.Add(DR(0), DR(1))
                    End If
                    Device_NodeID.Add(DR(2), DR(0))

                End While

                ConnToSQL.Close()
                ' Setting a value the new list does not contain throws; the catch below then logs
                ' it and shows the error text.
                If NodeID <> "" Then
                    StartNodeID_DropDownList.SelectedValue = NodeID
                End If
            End Using
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' Searches Chart1.Series for an exact name and returns its position, or -1 when no series has
    ''' that name.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            If Chart1.Series(i).Name = SeriesName Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Removes the series that Page_Load just drew in this postback. The node box keeps its text,
    ''' so the next postback draws them again unless the box is changed.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
        ResetGraph()
        Chart1.Series.Clear()

        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' By the time this handler runs, Page_Load has already drawn the graph, because UpdateGraph
    ''' starts True; setting it here causes no further draw.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' The loop bound is fixed when the loop starts, and each pass removes the first series, so
    ''' three series take three passes and leave none.
    ''' </summary>
    Private Sub ClearAllGraph()
        For Index As Integer = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    ''' <summary>
    ''' The Min and Max boxes are usable only with manual scale. Page_Load then runs a second time,
    ''' so the chart is rebuilt within this request using the posted scale setting.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")

        If AutoScale_CheckBox.Checked = True Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If

        UpdateGraph = True
        Page_Load(sender, e)
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Ticking fills the node box with the id part of every dropdown entry after the Select
    ''' placeholder, and unticking empties it. For the entries Select, 3-abc and 8-def, the text
    ''' becomes 3,8. The chart is not redrawn here.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AllNodes_CheckBox.Checked = True Then
            SelectedNodeID_TextBox.Text = ""
            Dim Nodes As String = ""

            ' With only the placeholder in the list there is nothing to add, so the box stays
            ' empty.
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If

            Nodes = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            For MenuList As Integer = 2 To StartNodeID_DropDownList.Items.Count - 1
                Nodes = Nodes & "," & StartNodeID_DropDownList.Items(MenuList).Text.Split("-"c)(0)
            Next

            SelectedNodeID_TextBox.Text = Nodes
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Same effect as Add_Button_Click: the redraw already happened in Page_Load.
    ''' </summary>
    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Appends the id of the chosen entry, the text before its first dash, to the node box. Unlike
    ''' the dropdown's change handler, it does not check whether the id is already listed.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        ' The placeholder "Select" is not a node and is never added.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text &= "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    ''' <summary>
    ''' Only logs; UpdateChartUserSettings reads the tooltip box itself on every request.
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")

    End Sub

    ''' <summary>
    ''' Only logs; UpdateChartUserSettings reads the Y-zoom box itself on every request.
    ''' </summary>
    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Only logs; ASP.NET raises LoadComplete after the control event handlers.
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Each menu item's text is a day count, and the start date becomes the end date minus that
    ''' many days. With the end on day D and the item 7, the start is D minus 7. An empty item text
    ''' gives 0, so start equals end. Non-numeric text throws and is reported.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True
            Dim MenuValue As Integer = 0
            If e.Item.Text <> "" Then MenuValue = CInt(e.Item.Text)

            Dim userLanguage As String = globalObject.FirstUserLanguage(Request)
            Dim FromDateStr As String = Me.StartDT_TextBox.Text
            Dim ToDateStr As String = Me.EndDT_TextBox.Text

            Dim SecondDate As DateTime
            Dim FirstDate As DateTime

            ' Both boxes are parsed with the browser culture when it includes a region, and with
            ' the current culture otherwise.
            If userLanguage.Contains("-") Then
                FirstDate = DateTime.Parse(FromDateStr, New CultureInfo(userLanguage))
            Else
                FirstDate = DateTime.Parse(FromDateStr)
            End If


            If userLanguage.Contains("-") Then
                SecondDate = DateTime.Parse(ToDateStr, New CultureInfo(userLanguage))
            Else
                SecondDate = DateTime.Parse(ToDateStr)
            End If

            ' The new start is written to the box as text in the current culture and also set as
            ' the calendar's value.
            StartDT_TextBox.Text = SecondDate.AddDays(-MenuValue)
            StartDT_TextBox.Value = SecondDate.AddDays(-MenuValue)

            ' The test uses the start date from before this change. If that date lay after the
            ' end, the reload below skips AddNode and the chart stays empty.
            If FirstDate.CompareTo(SecondDate) = 1 Then
                UpdateGraph = False
            End If

            'Reload the page so that the selected Daily, Weekly or Monthly range is shown.
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Labels the horizontal axis only. It picks the series with the most points, the first one on
    ''' ties. When that series uses an oversized-data model, e.Value counts as a point index if it
    ''' is below the point count, and as an OLE date otherwise. A value of 2.7 with 300 points
    ''' labels point 2; a value of 40000.25 is past the count and shows as 06:00 of that OLE day.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then Exit Sub
            Dim index As Integer = Chart1.Series.Count
            Dim label As Integer
            Dim maxpoints As Integer = 0
            Dim maxpointsIndex As Integer = 0
            For i As Integer = 0 To index - 1
                If Chart1.Series.Item(i).Points.Count > maxpoints Then
                    maxpoints = Chart1.Series.Item(i).Points.Count
                    maxpointsIndex = i
                End If
            Next
            ' A series bound any other way gives Nothing, and the label is then left to the chart.
            Dim model As ChartImportData.ChartOversizedDataBindModel = If(TypeOf Chart1.Series.Item(maxpointsIndex).SeriesModel Is ChartImportData.ChartOversizedDataBindModel, _
                     DirectCast(Chart1.Series.Item(maxpointsIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel), _
                     Nothing)
            If model Is Nothing Then Exit Sub
            label = CInt(Fix(e.Value))
            Dim Oadate As Date = DateTime.FromOADate(e.Value)

            If label < model.Count Then
                Dim x As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(Oadate)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same body as the primary label handler and also wired by Handles, so all four label handlers
    ''' run for every label and each writes the same text.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_SecYAxis(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then Exit Sub
            Dim index As Integer = Chart1.Series.Count
            Dim label As Integer
            Dim maxpoints As Integer = 0
            Dim maxpointsIndex As Integer = 0
            For i As Integer = 0 To index - 1
                If Chart1.Series.Item(i).Points.Count > maxpoints Then
                    maxpoints = Chart1.Series.Item(i).Points.Count
                    maxpointsIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = If(TypeOf Chart1.Series.Item(maxpointsIndex).SeriesModel Is ChartImportData.ChartOversizedDataBindModel, _
                     DirectCast(Chart1.Series.Item(maxpointsIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel), _
                     Nothing)
            If model Is Nothing Then Exit Sub
            label = CInt(Fix(e.Value))
            Dim Oadate As Date = DateTime.FromOADate(e.Value)

            If label < model.Count Then
                Dim x As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(Oadate)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Identical to the other label handlers; its Handles clause makes it run for every label as
    ''' well.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_TerYAxis(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then Exit Sub
            Dim index As Integer = Chart1.Series.Count
            Dim label As Integer
            Dim maxpoints As Integer = 0
            Dim maxpointsIndex As Integer = 0
            For i As Integer = 0 To index - 1
                If Chart1.Series.Item(i).Points.Count > maxpoints Then
                    maxpoints = Chart1.Series.Item(i).Points.Count
                    maxpointsIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = If(TypeOf Chart1.Series.Item(maxpointsIndex).SeriesModel Is ChartImportData.ChartOversizedDataBindModel, _
                     DirectCast(Chart1.Series.Item(maxpointsIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel), _
                     Nothing)
            If model Is Nothing Then Exit Sub
            label = CInt(Fix(e.Value))
            Dim Oadate As Date = DateTime.FromOADate(e.Value)

            If label < model.Count Then
                Dim x As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(Oadate)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Identical to the other label handlers; its Handles clause makes it run for every label as
    ''' well.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_ForYAxis(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then Exit Sub
            Dim index As Integer = Chart1.Series.Count
            Dim label As Integer
            Dim maxpoints As Integer = 0
            Dim maxpointsIndex As Integer = 0
            For i As Integer = 0 To index - 1
                If Chart1.Series.Item(i).Points.Count > maxpoints Then
                    maxpoints = Chart1.Series.Item(i).Points.Count
                    maxpointsIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = If(TypeOf Chart1.Series.Item(maxpointsIndex).SeriesModel Is ChartImportData.ChartOversizedDataBindModel, _
                     DirectCast(Chart1.Series.Item(maxpointsIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel), _
                     Nothing)
            If model Is Nothing Then Exit Sub
            label = CInt(Fix(e.Value))
            Dim Oadate As Date = DateTime.FromOADate(e.Value)

            If label < model.Count Then
                Dim x As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(x)
            Else
                e.Label = GetFormattedLabelText(Oadate)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Resets the zoom on the X, primary Y and door-switch axes, then runs Page_Load again to
    ''' redraw over the full range; the two current axes keep their zoom factors.
    ''' </summary>
    Protected Sub ResetZoom_Button0_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button0.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
        Page_Load(sender, e)

    End Sub

    ''' <summary>
    ''' The same zoom reset without a redraw; Remove_Button_Click calls it before it clears the
    ''' series.
    ''' </summary>
    Private Sub ResetGraph()
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
    End Sub

    ''' <summary>
    ''' Selecting an entry appends its id unless the node box already holds it. With 3,8 in the box,
    ''' choosing 8-def changes nothing and choosing 12-xyz gives 3,8,12. The match is on exact text,
    ''' so an id typed with a space, such as " 8", is not matched.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        'Add dropdown selected item into the text box
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If

        If SelectedNodeID_TextBox.Text <> "" Then
            ' The id is added only if the list does not already hold it.
            If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split("-"c)(0)) = False Then
                SelectedNodeID_TextBox.Text &= "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
            End If
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    ''' <summary>
    ''' Sends the raw rows for the node box and the date boxes as a tab-separated download instead
    ''' of the page. The dates must first pass ValidateDate; an empty node box sends nothing, and
    ''' the page renders as usual.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            Dim StartDate As String = Me.StartDT_TextBox.Text
            Dim EndDate As String = Me.EndDT_TextBox.Text


            If SelectedNodeID_TextBox.Text = "" Then Exit Sub

            Dim ErrMessage As String = ""
            If globalObject.ValidateDate(StartDate, EndDate, ErrMessage) = False Then
                ErrorDisplay_Label.Text = ErrMessage
                Exit Sub
            End If

            ' The node text goes to the fetch as typed, without the ordering and id mapping the
            ' chart uses, and the dates go with no time part.
            Dim DT As DataTable = globalObject.GetDataForGraph_WFM(SelectedNodeID_TextBox.Text, StartDate, EndDate, "")

            Dim HttpContext As HttpContext = HttpContext.Current

            ' Clearing drops any page output buffered so far, so the download holds only the lines
            ' written below.
            HttpContext.Response.Clear()

            Dim ColumnCnt As Integer = DT.Columns.Count
            Dim sStringBuilder As New Text.StringBuilder()

            For i As Integer = 0 To ColumnCnt - 1
                sStringBuilder.Append(DT.Columns(i).ToString & vbTab)
            Next
            ' Header cells are renamed from the stored column names. Each header and data line
            ' ends with a tab before its line break.
            sStringBuilder.Replace("Reading1", "LSCurrent")
            sStringBuilder.Replace("Reading2", "HSCurrent")
            sStringBuilder.Replace("Reading5", "Temperature")
            sStringBuilder.Replace("Reading4", "DoorSwitch")
            HttpContext.Response.Write(sStringBuilder.ToString)
            HttpContext.Response.Write(Environment.NewLine)

            For Each row As DataRow In DT.Rows
                For i As Integer = 0 To ColumnCnt - 1
                    ' Remove the ";" present in the string and separate the cells with a tab.
                    HttpContext.Response.Write(row(i).ToString.Replace(";", String.Empty) & vbTab)
                Next
                HttpContext.Response.Write(Environment.NewLine)
            Next

            ' The body is tab-separated text sent as text/csv under a file name ending in .xls.
            HttpContext.Response.ContentType = "text/csv"
            HttpContext.Response.AppendHeader("Content-Disposition", "attachment; filename=WFMGraphData.xls")
            ' Response.End raises ThreadAbortException. The first catch below takes it as no error,
            ' and it is raised again when that catch ends, so the exit log line is not reached
            ' after a successful export.
            HttpContext.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    'Adding this function as when the date is selected via the calendar control the menu item is selected for that day which needs to be reset.
    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_TextBox.TextChanged
        Dim item As MenuItem
        ' Only top-level menu items are unselected; the loop does not visit child items.
        For Each item In Menu1.Items
            item.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Initializes the culture.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        ' ASP.NET calls InitializeCulture early in the request, before Page_Load and the control
        ' event handlers.
        MyBase.InitializeCulture()

        'Get the first language selected in the browser
        Dim userLanguage As String = ""
        ' UserLanguages is Nothing when the request carries no Accept-Language header, so it is
        ' checked before it is indexed.
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            userLanguage = Request.UserLanguages(0)
        End If

        ' The browser's first language is passed as both arguments; when the browser sends none,
        ' SetCulture is not called.
        If userLanguage <> "" Then
            globalObject.SetCulture(userLanguage, userLanguage)
        End If
    End Sub

End Class
