Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports Syncfusion.Windows.Forms.Chart
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration

Partial Class Graph_Diagnostic_UPS
    Inherits System.Web.UI.Page

    Dim globalObject As New CGlobal
    Dim UpdateGraph As Boolean = True
    Const ModuleName As String = "Graph_Diagnostic_UPS.aspx.vb"
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    Dim secYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim terYAxis As New ChartAxis(ChartOrientation.Vertical)
    Private Device_NodeID As New Dictionary(Of Int32, Int32)
    Private Device_Description As New Dictionary(Of Int32, String)
    Dim DataCountLimitForCompression_UPS As Integer = 100000


    ''' <summary>
    ''' Page Load method. It is fired while the page loads.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Dim strEndDTime As String = ""
        Dim NodeInfoArray() As CGlobal.NodeInfo
        Dim strSiteID As String = ""
        Dim strNodeID As String = ""
        Dim strFPath As String = ""
        Dim strcreate As String = ""
        Dim strstartDT As String = ""
        Dim strendDT As String = ""
        Dim strStartDTime As String

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        globalObject.SetPageCache(Page)
        ErrorDisplay_Label.Text = ""
        If (Not Page.IsPostBack) Then
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(+1).Hour & ":00"
            EndDT_TextBox.Value = Now.AddHours(+1).Date
            FillNodeList()
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Png
            NodeInfoArray = globalObject.GetNodeInfoListFromDB("UPS", "")
            UpdateWBMNodeSelection(NodeInfoArray)
        End If

        InitializeControlSettings()
        ClearAllGraph()
        strStartDTime = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
        strEndDTime = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue

        If UpdateGraph Then
            ' The nodes come from the UPS, bank and battery lists here; a report request
            ' (CreateImage) names its own.
            FillNodeList()
            'Accumulating data of graphs for graph export as image
            AddNode(strStartDTime, strEndDTime)
        End If
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        'Export graph as image for axis if the querystring param CR is '1'
        strSiteID = Context.Request.QueryString("SID")
        strNodeID = Context.Request.QueryString("NID")
        strFPath = Context.Request.QueryString("FP")
        strstartDT = Context.Request.QueryString("SD")
        strendDT = Context.Request.QueryString("ED")
        If strNodeID = "" Then
            strNodeID = "1-255"
        End If
        If strSiteID = "" Then
            strSiteID = "0"
        End If
        If strstartDT = "" Then
            strstartDT = (Now.AddDays(-1).Date)
        End If
        If strendDT = "" Then
            strendDT = (Now.Date)
        End If
        strcreate = Context.Request.QueryString("CR")
        If strcreate = "1" Then
            CreateImage(strSiteID, strNodeID, strFPath, strstartDT, strendDT)
        End If
    End Sub

    ''' <summary>
    ''' Method sets the Y axis settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeControlSettings()
        'Set the properties related to basic appearance of chart
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.Transparent, System.Drawing.Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)
        Chart1.LegendPosition = ChartDock.Top

        'Set the color for each series
        Chart1.CustomPalette = New System.Drawing.Color() {System.Drawing.Color.SandyBrown, System.Drawing.Color.Red, System.Drawing.Color.BlueViolet,
                                                           System.Drawing.Color.Green, System.Drawing.Color.LightPink, System.Drawing.Color.MediumBlue,
                                                           System.Drawing.Color.Black, System.Drawing.Color.Brown, System.Drawing.Color.BurlyWood, System.Drawing.Color.CadetBlue,
                                                           System.Drawing.Color.Chocolate, System.Drawing.Color.Coral, System.Drawing.Color.MediumOrchid, System.Drawing.Color.Crimson,
                                                           System.Drawing.Color.LightSlateGray, System.Drawing.Color.MediumOrchid, System.Drawing.Color.PeachPuff, System.Drawing.Color.LimeGreen, System.Drawing.Color.Moccasin, System.Drawing.Color.Orange, System.Drawing.Color.Chartreuse, System.Drawing.Color.YellowGreen, System.Drawing.Color.Turquoise}
        Chart1.Palette = Syncfusion.Windows.Forms.Chart.ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.None

        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryXAxis.TickColor = System.Drawing.Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New System.Drawing.Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New System.Drawing.Size(2, 2)

        'Align the lables to the left.
        Chart1.PrimaryXAxis.LabelAlignment = System.Drawing.StringAlignment.Near
        'Set the required rotation angle for the labels
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270

        'Set the font properties for labels.
        Chart1.PrimaryXAxis.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)

        'Set the properties for the gridlines in primary X axis
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = System.Drawing.Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1
        Chart1.EnableXZooming = True
        'Set the property to hide the partial labels
        Chart1.PrimaryXAxis.HidePartialLabels = True
        ErrorDisplay_Label.Text = ""


        'Set the caption for the chart.
        Chart1.Text = "WBM Node Packet Graph"

        'Set the header caption name for the X axis.
        Chart1.PrimaryXAxis.Title = "Timestamp"

        'Set the header caption name for the Y axis.
        Chart1.PrimaryYAxis.Title = "WBM NodeID"

        'Create new Axis and set properties

        With secYAxis
            .DrawGrid = True
            .Range = New MinMaxInfo(0, 120, 20)
            .HidePartialLabels = True
            .OpposedPosition = False
            .LabelIntersectAction = ChartLabelIntersectAction.Wrap
            .ValueType = ChartValueType.Double
            .Orientation = ChartOrientation.Vertical
            .GridLineType.ForeColor = System.Drawing.Color.LightGray
        End With
        'The following code add the axis to the chart
        If Temperature_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(secYAxis) Then Chart1.Axes.Add(secYAxis)
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.Stacking
        secYAxis.Title = "Temperature(C)"

        'Adding 3rd YAxis
        With terYAxis
            .DrawGrid = True
            .Range = New MinMaxInfo(0, 120, 20)
            .HidePartialLabels = True
            .OpposedPosition = False
            .LabelIntersectAction = ChartLabelIntersectAction.Wrap
            .ValueType = ChartValueType.Double
            .Orientation = ChartOrientation.Vertical
            .GridLineType.ForeColor = System.Drawing.Color.LightGray
        End With

        If Resistance_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(terYAxis) Then Chart1.Axes.Add(terYAxis)
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.Stacking
        terYAxis.Title = "Resistance(mOhm)"



        Chart1.Indexed = False

        UpdateChartUserSettings()


    End Sub


    ''' <summary>
    ''' Method sets the Chart properties based on values set by controls
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateChartUserSettings()
        Dim StartDTIme As DateTime
        Dim startRange As Double
        Dim endRange As Double
        Dim EndDTIme As DateTime
        Dim Interval As Double

        Try

            'Check or uncheck the ZoomAndPan 
            'Checked - enable zoom and PAN else disable
            Chart1.EnableXZooming = False
            Chart1.EnableYZooming = False


            If Voltage_CheckBox.Checked = True And Temperature_CheckBox.Checked = False And Resistance_CheckBox.Checked = False Then
                Chart1.EnableXZooming = True
            End If

            ' Enabling YAxis Zoom only if there is only one YAxis
            If YAXISZOOM_CheckBox.Checked = True And Voltage_CheckBox.Checked = True And Temperature_CheckBox.Checked = False And Resistance_CheckBox.Checked = False Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            'Enable or disable the legend
            If Legend_CheckBox.Checked = True Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Series
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            'Chart X axis range based on range selected in date time picker
            Chart1.PrimaryXAxis.ValueType = ChartValueType.Custom



            StartDTIme = StartDT_TextBox.Text
            EndDTIme = EndDT_TextBox.Text
            startRange = StartDTIme.ToOADate()
            endRange = EndDTIme.ToOADate()

            Dim noOfTicks As Integer
            noOfTicks = 10

            Interval = (endRange - startRange) / noOfTicks
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(startRange, endRange, Interval)


            'If you want to enable ToolTip, set the code like this

            If Tooltip_CheckBox.Checked Then

                'set calc region property, so that each series calculates its own region
                'so that you can receive the appropriate information      
                Chart1.CalcRegions = True
                'Enable the tooltip for all points for all series
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Method used for exporting graph as image 
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="NodeID"></param>
    ''' <param name="FilePath"></param>
    ''' <param name="StartDate"></param>
    ''' <param name="EndDate"></param>
    ''' <remarks></remarks>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        Dim image_name As String
        Try
            ClearAllGraph()
            StartDT_TextBox.Text = StartDate
            EndDT_TextBox.Text = EndDate
            SelectedNodeID_TextBox.Text = NodeID
            AddNode(StartDate, EndDate)
            image_name = FilePath + "\NodeReading_" + SiteID + "_" + NodeID + ".png"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Method is used for loading the chart with data 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)

        Try
            'Clear all series
            Chart1.Series.Clear()

            'Following code will count the no of Y axis to be displayed and then fix the max count that can
            'be handled by chart
            Dim no_of_subgraphs As Integer = 0
            If Voltage_CheckBox.Checked = True Then no_of_subgraphs = no_of_subgraphs + 1
            If Temperature_CheckBox.Checked = True Then no_of_subgraphs = no_of_subgraphs + 1
            If Resistance_CheckBox.Checked = True Then no_of_subgraphs = no_of_subgraphs + 1


            If no_of_subgraphs >= 2 Then
                DataCountLimitForCompression_UPS = 500
            End If

            If Voltage_CheckBox.Checked = True Then
                'Add the nodes for primary Y Axis
                AddNode_PrimYAxis(StartDate, EndDate)
            End If
            If Temperature_CheckBox.Checked = True Then
                AddNode_SecYAxis(StartDate, EndDate)
            End If
            If Resistance_CheckBox.Checked = True Then
                AddNode_TerYAxis(StartDate, EndDate)
            End If


        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    Private Sub AddNode_PrimYAxis(ByVal StartDate As String, ByVal EndDate As String)

        Dim NodeList As List(Of Int32)
        Dim reordered_list As List(Of Int32)
        Dim listDevices As StringBuilder
        Dim dt As DataTable
        Dim SeriesName As String = ""
        Dim CompressedDataCount As Integer = 0
        Dim UnitName As String = ""
        Dim SeriesDataMultiBindedModel As ChartImportData.ChartOversizedDataBindModel
        Dim nodeID As Integer = 0
        Dim row_count As Integer = 0
        Dim strEndTime As DateTime
        Dim strStartTime As DateTime
        Dim cultureName As String
        Dim strStartDTime As String
        Dim strEndDTime As String
        Dim node_DT As DataTable
        Dim NodeData As DataTable
        Dim i As Integer
        Dim dv As DataView


        ' Add the nodes for primary Y Axis
        'When textbox is empty just exit
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()
        Try
            cultureName = globalObject.FirstUserLanguage(Request)
            If cultureName.Contains("-") Then
                strStartTime = DateTime.Parse(StartDate, New CultureInfo(cultureName))
            Else
                strStartTime = DateTime.Parse(StartDate)
            End If

            strStartDTime = strStartTime.ToString(New CultureInfo("en-US"))

            If cultureName.Contains("-") Then
                strEndTime = DateTime.Parse(EndDate, New CultureInfo(cultureName))
            Else
                strEndTime = DateTime.Parse(EndDate)
            End If

            strEndDTime = strEndTime.ToString(New CultureInfo("en-US"))


            i = 0
            'Get the SeriesName,NodeID and Data
            'Add one Y Axis. Have to chage it based on the Node Group(Site,sensor type etc.)
            NodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            reordered_list = WTRNodeOrderlist(NodeList, strStartDTime, strEndDTime, "Reading1")

            row_count = 0
            nodeID = 0

            SeriesName = ""
            listDevices = New StringBuilder
            For i = 0 To reordered_list.Count - 1
                If i <> 0 Then
                    listDevices.Append(",")
                    listDevices.Append(reordered_list.Item(i))
                Else
                    listDevices.Append(reordered_list.Item(i))
                End If
            Next

            dt = globalObject.GetDataForGraph_WBM(listDevices.ToString(), strStartDTime, strEndDTime, "")

            If dt.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'For the nodes in reordered list create datatable which has the data
            For i = 0 To reordered_list.Count - 1
                nodeID = reordered_list.Item(i)
                UnitName = globalObject.GetNodeIDUnits(nodeID)
                SeriesName = ""
                CompressedDataCount = 0

                dv = dt.DefaultView
                dv.RowFilter = "NodeID=" & nodeID
                node_DT = dv.ToTable()

                'checked whether DT contains rows matching the selected time
                row_count = node_DT.Rows.Count

                If row_count = 0 Then
                    Continue For
                End If

                NodeData = GetData(nodeID, StartDate, EndDate, SeriesName, "NODEID", CompressedDataCount, node_DT)


                If NodeData Is Nothing Then
                    Continue For
                End If

                SeriesName = nodeID & "-" & SeriesName
                If (ContainsSeries(SeriesName) > -1) Then
                    Continue For
                End If

                'Add the series to the chart
                'Create a series with the corresponding name
                Dim ser As New ChartSeries(SeriesName, ChartSeriesType.Line)
                'Create the data bind model
                SeriesDataMultiBindedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, NodeData, "X", "Y")
                'Assign data for the data bind model for the corresponding axis
                InitChartBasedOnModel(SeriesDataMultiBindedModel)
                'Assign the data bind model to the series
                ser.SeriesModel = SeriesDataMultiBindedModel
                'This event enable us to display the tooltip.
                AddHandler ser.PrepareStyle, AddressOf series_PrepareStyle_PrimYAxis
                Chart1.Series.Add(ser)
                'Display the label in X axis annotated with the formatted strings corresponding to categories
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                'condition for no data in Datatable
                If CompressedDataCount = 0 Then
                    'hides the symbol marker for the series
                    ser.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    'Hides the small box in legend of widht(60 by default)
                    ser.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.None
                    ' Set the color of the series with white
                    ser.Style.Symbol.ResetColor()
                    'for Right side Series 
                    ser.Style.Symbol.Color = ser.BackColor
                    'Hides the node Label on Point/Symbol
                    ser.Style.DisplayText = False
                    'Sets the border color of the series by default it is BLACK
                    ser.Style.Symbol.Border.Color = ser.BackColor
                End If
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    Private Sub AddNode_SecYAxis(ByVal StartDate As String, ByVal EndDate As String)

        Dim NodeList As List(Of Int32)
        Dim reordered_list As List(Of Int32)
        Dim listDevices As StringBuilder
        Dim dt As DataTable
        Dim SeriesName As String = ""
        Dim CompressedDataCount As Integer = 0
        Dim UnitName As String = ""
        Dim SeriesDataMultiBindedModel As ChartImportData.ChartOversizedDataBindModel
        Dim nodeID As Integer = 0
        Dim row_count As Integer = 0
        Dim i As Integer
        Dim SecYaxisData As DataTable


        ' Add the nodes for Secondary Y Axis

        'When textbox is empty just exit
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()


        Try
            i = 0
            'Get the SeriesName,NodeID and Data
            'Add one Y Axis. Have to chage it based on the Node Group(Site,sensor type etc.)
            NodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            reordered_list = WTRNodeOrderlist(NodeList, StartDate, EndDate, "Reading2")

            row_count = 0
            nodeID = 0

            SeriesName = ""
            listDevices = New StringBuilder
            For i = 0 To reordered_list.Count - 1
                If i <> 0 Then
                    listDevices.Append(",")
                    listDevices.Append(reordered_list.Item(i))
                Else
                    listDevices.Append(reordered_list.Item(i))
                End If
            Next

            dt = globalObject.GetDataForGraph_WBM(listDevices.ToString(), StartDate, EndDate, "")

            'For the nodes in reordered list create datatable which has the data
            For i = 0 To reordered_list.Count - 1
                nodeID = reordered_list.Item(i)
                UnitName = globalObject.GetNodeIDUnits(nodeID)
                SeriesName = ""
                CompressedDataCount = 0

                Dim dv As DataView = dt.DefaultView
                dv.RowFilter = "NodeID=" & nodeID
                Dim node_DT As DataTable = dv.ToTable
                'checked whether DT contains rows matching the selected time
                row_count = node_DT.Rows.Count

                If row_count = 0 Then
                    Continue For
                End If

                SecYaxisData = GetData(nodeID, StartDate, EndDate, SeriesName, "TEMPERATURE", CompressedDataCount, node_DT)


                If SecYaxisData Is Nothing Then
                    Continue For
                End If

                SeriesName = nodeID & "-" & SeriesName & "_Temperature"

                If (ContainsSeries(SeriesName) > -1) Then
                    Continue For
                End If

                'Add the series to the chart
                'Create a series with the corresponding name
                Dim ser As New ChartSeries(SeriesName, ChartSeriesType.Line)

                'Create the data bind model
                SeriesDataMultiBindedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, SecYaxisData, "X", "Y")
                'Assign data for the data bind model for the corresponding axis
                InitChartBasedOnModel(SeriesDataMultiBindedModel)
                'Assign the data bind model to the series
                ser.SeriesModel = SeriesDataMultiBindedModel
                'This event enable us to display the tooltip.
                AddHandler ser.PrepareStyle, AddressOf series_PrepareStyle_SecYAxis
                Chart1.Series.Add(ser)
                'Display the label in X axis annotated with the formatted strings corresponding to categories
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                If CompressedDataCount = 0 Then
                    ser.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    ser.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.None
                    ser.Style.Symbol.ResetColor()
                    ser.Style.Symbol.Color = ser.BackColor
                    ser.Style.DisplayText = False
                    ser.Style.Symbol.Border.Color = ser.BackColor

                End If

                'Axis to Series
                ser.YAxis = secYAxis
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    Private Sub AddNode_TerYAxis(ByVal StartDate As String, ByVal EndDate As String)

        Dim NodeList As List(Of Int32)
        Dim reordered_list As List(Of Int32)
        Dim listDevices As StringBuilder
        Dim dt As DataTable
        Dim SeriesName As String = ""
        Dim CompressedDataCount As Integer = 0
        Dim UnitName As String = ""
        Dim SeriesDataMultiBindedModel As ChartImportData.ChartOversizedDataBindModel
        Dim nodeID As Integer = 0
        Dim row_count As Integer = 0
        Dim i As Integer
        Dim TerYaxisData As DataTable


        ' Add the nodes for Tertiary Y Axis

        'When textbox is empty just exit
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()


        Try
            i = 0
            'Get the SeriesName,NodeID and Data
            'Add one Y Axis. Have to chage it based on the Node Group(Site,sensor type etc.)
            NodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            reordered_list = WTRNodeOrderlist(NodeList, StartDate, EndDate, "Reading3")

            row_count = 0
            nodeID = 0

            SeriesName = ""
            listDevices = New StringBuilder
            For i = 0 To reordered_list.Count - 1
                If i <> 0 Then
                    listDevices.Append(",")
                    listDevices.Append(reordered_list.Item(i))
                Else
                    listDevices.Append(reordered_list.Item(i))
                End If
            Next

            dt = globalObject.GetDataForGraph_WBM(listDevices.ToString(), StartDate, EndDate, "")

            'For the nodes in reordered list create datatable which has the data
            For i = 0 To reordered_list.Count - 1
                nodeID = reordered_list.Item(i)
                UnitName = globalObject.GetNodeIDUnits(nodeID)
                SeriesName = ""
                CompressedDataCount = 0

                Dim dv As DataView = dt.DefaultView
                dv.RowFilter = "NodeID=" & nodeID
                Dim node_DT As DataTable = dv.ToTable
                'checked whether DT contains rows matching the selected time
                row_count = node_DT.Rows.Count

                If row_count = 0 Then
                    Continue For
                End If

                TerYaxisData = GetData(nodeID, StartDate, EndDate, SeriesName, "RESISTANCE", CompressedDataCount, node_DT)


                If TerYaxisData Is Nothing Then
                    Continue For
                End If

                SeriesName = nodeID & "-" & SeriesName & "_Resistance"

                If (ContainsSeries(SeriesName) > -1) Then
                    Continue For
                End If

                'Add the series to the chart
                'Create a series with the corresponding name
                Dim ser As New ChartSeries(SeriesName, ChartSeriesType.Line)

                'Create the data bind model
                SeriesDataMultiBindedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, TerYaxisData, "X", "Y")
                'Assign data for the data bind model for the corresponding axis
                InitChartBasedOnModel(SeriesDataMultiBindedModel)
                'Assign the data bind model to the series
                ser.SeriesModel = SeriesDataMultiBindedModel
                'This event enable us to display the tooltip.
                AddHandler ser.PrepareStyle, AddressOf series_PrepareStyle_TerYAxis
                Chart1.Series.Add(ser)
                'Display the label in X axis annotated with the formatted strings corresponding to categories
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                If CompressedDataCount = 0 Then
                    ser.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    ser.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.None
                    ser.Style.Symbol.ResetColor()
                    ser.Style.Symbol.Color = ser.BackColor
                    ser.Style.DisplayText = False
                    ser.Style.Symbol.Border.Color = ser.BackColor

                End If

                'Axis to Series
                ser.YAxis = terYAxis
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)

        Try
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                secYAxis.RangeType = ChartAxisRangeType.Auto
                terYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set
                terYAxis.RangeType = ChartAxisRangeType.Set
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(Min_TextBox.Text, Max_TextBox.Text, (Max_TextBox.Text - Min_TextBox.Text) / 10)
                secYAxis.Range = New MinMaxInfo(Min_TextBox.Text, Max_TextBox.Text, (Max_TextBox.Text - Min_TextBox.Text) / 10)
                terYAxis.Range = New MinMaxInfo(Min_TextBox.Text, Max_TextBox.Text, (Max_TextBox.Text - Min_TextBox.Text) / 10)

            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    'this will return deltaTimeStamp entries table for particular NODEID on particular Date timestamp
    Private Function GetData(ByVal NodeID As Int32, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByRef CompressedDataCount As Integer, ByVal Node_DataTable As DataTable) As DataTable
        Dim row_count As Integer
        Dim strStartDTIme As DateTime
        Dim strendDTime As DateTime
        Dim StartDTIme As DateTime
        Dim EndDTIme As DateTime
        Dim NodeDictionary As Dictionary(Of Date, Double)
        Dim Interval As Double
        Dim startRange As Double
        Dim endRange As Double
        Dim NodeCollectionLimit As Integer
        Dim DataT As DataTable
        Dim XColumn As DataColumn
        Dim tempX_date As Date
        Dim Compressed_Dictionary As Dictionary(Of Date, Double)
        Dim i As Integer
        Dim ComList As KeyValuePair(Of Date, Double)
        Dim NodeDeltaValue As Integer
        Dim newDatarow As DataRow


        Try
            strStartDTIme = StartDate
            strendDTime = EndDate
            DataT = New DataTable
            XColumn = New DataColumn("X", GetType(DateTime))
            DataT.Columns.Add(XColumn)
            DataT.Columns.Add(New DataColumn("Y"))

            NodeDictionary = New Dictionary(Of Date, Double)

            NodeCollectionLimit = Node_DataTable.Rows.Count

            Dim TempValue As Double = 0.0
            If (NodeCollectionLimit < DataCountLimitForCompression_UPS) Then
                For row_count = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(row_count).Item(4)
                    tempX_date = Node_DataTable.Rows(row_count).Item(0)

                    If DataType = "VOLTAGE" Then
                        If Node_DataTable.Rows(row_count).Item(1) Is System.DBNull.Value Then
                            Continue For
                        End If
                        TempValue = Node_DataTable.Rows(row_count).Item(1)

                    ElseIf DataType = "TEMPERATURE" Then
                        If Node_DataTable.Rows(row_count).Item(2) Is System.DBNull.Value Then
                            Continue For
                        End If
                        TempValue = Node_DataTable.Rows(row_count).Item(2)

                    ElseIf DataType = "RESISTANCE" Then
                        If Node_DataTable.Rows(row_count).Item(3) Is System.DBNull.Value Then
                            Continue For
                        End If
                        TempValue = Node_DataTable.Rows(row_count).Item(3)

                    ElseIf DataType = "NODEID" Then
                        If Node_DataTable.Rows(row_count).Item(5) Is System.DBNull.Value Then
                            Continue For
                        End If
                        TempValue = Node_DataTable.Rows(row_count).Item(5)

                    End If

                    newDatarow = DataT.NewRow
                    newDatarow(0) = tempX_date
                    newDatarow(1) = TempValue
                    DataT.Rows.Add(newDatarow)
                Next
            Else
                NodeDictionary.Clear()

                'Filling the dictionary with raw values
                For i = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(i).Item(4)
                    If NodeDictionary.ContainsKey(Node_DataTable.Rows(i).Item(0)) = False Then
                        If DataType = "VOLTAGE" Then
                            If Node_DataTable.Rows(i).Item(1) Is System.DBNull.Value Then
                                Continue For
                            End If
                            NodeDictionary.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(1))

                        ElseIf DataType = "TEMPERATURE" Then
                            If Node_DataTable.Rows(i).Item(2) Is System.DBNull.Value Then
                                Continue For
                            End If
                            NodeDictionary.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(2))

                        ElseIf DataType = "RESISTANCE" Then
                            If Node_DataTable.Rows(i).Item(3) Is System.DBNull.Value Then
                                Continue For
                            End If
                            NodeDictionary.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(3))

                        ElseIf DataType = "NODEID" Then
                            If Node_DataTable.Rows(i).Item(5) Is System.DBNull.Value Then
                                Continue For
                            End If
                            NodeDictionary.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(5))

                        End If
                    End If
                Next

                NodeDeltaValue = globalObject.GetNodeIDDelta(NodeID)
                Compressed_Dictionary = globalObject.GetCompressedData(NodeDictionary, NodeDeltaValue)

                For Each ComList In Compressed_Dictionary
                    tempX_date = ComList.Key
                    TempValue = ComList.Value

                    newDatarow = DataT.NewRow
                    newDatarow(0) = tempX_date
                    newDatarow(1) = TempValue
                    DataT.Rows.Add(newDatarow)
                Next

                CompressedDataCount = Compressed_Dictionary.Count
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & NodeCollectionLimit & ";" & Compressed_Dictionary.Count, "TALVITRAWebApp", ModuleName)
            End If

            ''FOR THE COMPARISION OF TRENDS WITH DIFFERENT STARTDATE AND ENDDATE THE AXIS RANGE MUST BE LIMITED TO
            ''THE SELECTED STARTDATE AND ENDDATE RANGE

            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            ' STARTING DATE TIME OF MAX X AXIS 
            StartDTIme = StartDate
            'ENDING DATE TIME OF MAX X AXIS
            EndDTIme = EndDate
            startRange = StartDTIme.ToOADate()
            endRange = EndDTIme.ToOADate()
            Dim noOfTicks As Integer
            noOfTicks = 10

            Interval = (endRange - startRange) / noOfTicks
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(startRange, endRange, Interval)
            Return DataT
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return Nothing
    End Function

    Private Function GetTotalRowCount(ByVal NodeID As Int32, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim DbCmd As SqlCommand
        Dim DataReader As SqlDataReader
        Dim rowCount As Integer
        Dim stmt As String = ""
        rowCount = 0
        'Retrieve data for PRIMYAXISNODECOLLECTION only between start and end date
        stmt = "SELECT Reading1  FROM [dbo].[WTRReadings]  where NodeID in(" & NodeID & ") and timestamp between @STDatetime and @EndDatetime"
        Try
            Using dbCon As New SqlConnection(ConnectionString)
                dbCon.Open()
                DbCmd = New SqlCommand(stmt, dbCon)
                DbCmd.Parameters.AddWithValue("@STDatetime", STDatetime)
                DbCmd.Parameters.AddWithValue("@EndDatetime", EndDatetime)
                DataReader = DbCmd.ExecuteReader()
                If DataReader.HasRows = False Then
                    Return (0)
                End If
                rowCount = 0
                While DataReader.Read()
                    rowCount = rowCount + 1
                End While

                dbCon.Close()
            End Using

        Catch ex As System.Exception

            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return (rowCount)

    End Function

    ''' <summary>
    ''' Function which gets invoked when the data is rendered.Used for accessing the data bind 
    ''' model for the corresponding series for dynamic formatting
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_PrimYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try

            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            'Get the data bind model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel,
                                                                              ChartImportData.ChartOversizedDataBindModel)
            'Allow only two columns for formatting. 0th column for labels and 1st column for y-values
            series.PointsToolTipFormat = "{2}"
            If Not args Is Nothing Then
                Dim dtX As DateTime = CDate(model.GetXData(args.Index))

                Dim dataSeriesY As Double() = model.GetY(args.Index)
                Dim y_val As Double = dataSeriesY(0)
                'Number Formatting can be done here for Y
                args.Style.ToolTip = series.Text.Split("-"c)(0) + "<br/>" + GetFormattedLabelText(dtX) + ";<br/>" + y_val.ToString("F0")
            End If

            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Function which gets invoked when the data is rendered.Used for accessing the data bind 
    ''' model for the corresponding series for dynamic formatting
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_SecYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try

            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            'Get the data bind model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel,
                                                                              ChartImportData.ChartOversizedDataBindModel)
            'Allow only two columns for formatting. 0th column for labels and 1st column for y-values
            series.PointsToolTipFormat = "{2}"
            If Not args Is Nothing Then
                Dim dtX As DateTime = CDate(model.GetXData(args.Index))

                Dim dataSeriesY As Double() = model.GetY(args.Index)
                Dim y_val As Double = dataSeriesY(0)
                'Number Formatting can be done here for Y
                args.Style.ToolTip = series.Text + "<br/> Timestamp= " + GetFormattedLabelText(dtX) + "; <br/> Temperature= " + y_val.ToString("F0")
            End If

            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Function which gets invoked when the data is rendered.Used for accessing the data bind 
    ''' model for the corresponding series for dynamic formatting
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_TerYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Dim y_val As Double
        Try

            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            'Get the data bind model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel,
                                                                              ChartImportData.ChartOversizedDataBindModel)
            'Allow only two columns for formatting. 0th column for labels and 1st column for y-values
            series.PointsToolTipFormat = "{2}"
            If Not args Is Nothing Then
                Dim dtX As DateTime = CDate(model.GetXData(args.Index))

                Dim dataSeriesY As Double() = model.GetY(args.Index)
                y_val = dataSeriesY(0)
                'Number Formatting can be done here for Y
                args.Style.ToolTip = series.Text + "<br/> Timestamp= " + GetFormattedLabelText(dtX) + "; <br/> Resistance= " + y_val.ToString("F1")
            End If

            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Function which gets invoked when the data is rendered.Used for accessing the data bind 
    ''' model for the corresponding series for dynamic formatting
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_ForYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try

            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            'Get the data bind model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel,
                                                                              ChartImportData.ChartOversizedDataBindModel)
            'Allow only two columns for formatting. 0th column for labels and 1st column for y-values
            series.PointsToolTipFormat = "{2}"
            If Not args Is Nothing Then
                Dim dtX As DateTime = CDate(model.GetXData(args.Index))

                Dim dataSeriesY As Double() = model.GetY(args.Index)
                Dim y_val As Double = dataSeriesY(0)
                'Number Formatting can be done here for both X and Y
                args.Style.ToolTip = series.Text + "<br/> Timestamp= " + GetFormattedLabelText(dtX) + "; <br/> Highstage Current= " + y_val.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        Return dtX.ToString()
    End Function

    Private Function WTRNodeOrderlist(ByVal NodeIDListCol As List(Of Int32), ByVal stDatetime As String, ByVal edDatetime As String, ByVal Reading As String) As List(Of Int32)
        Dim Conn_str As String
        Dim sql_str As String
        Dim fList As New List(Of Int32)
        Dim DbCmd As SqlCommand
        Dim sqlDReader As SqlDataReader
        Dim listDevices As StringBuilder
        Dim icount As Integer = 0

        listDevices = New StringBuilder
        For icount = 0 To NodeIDListCol.Count - 1
            listDevices.Append(NodeIDListCol.Item(icount))
            If icount < NodeIDListCol.Count - 1 Then 'to avoid last ',' comma
                listDevices.Append(",")
            End If
        Next

        'Getting the connection string from web config file
        Conn_str = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        'Adding datetime param explicitly instead of concatinating strings

        sql_str = "select	re.nodeid, re.timestamp, re." + Reading + " " +
                    "from    dbo.WTRUPSReadings_EngValue re Join ( " +
                                "SELECT	NodeID, " +
                                        "MAX([timestamp]) AS [timestamp] " +
                                "FROM dbo.WTRUPSReadings_EngValue " +
                                "where timestamp between @stDatetime and @edDatetime " +
                                "Group BY NodeID " +
                            ") reMax ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp " +
                "where	re.NodeID in (" + listDevices.ToString + ") " +
                " order by re." + Reading + " DESC "


        'Creating connection
        Try
            Using dbConn As New SqlConnection(Conn_str)

                'Opening Connection
                dbConn.Open()

                'Create command for querying database
                DbCmd = New SqlCommand(sql_str, dbConn)
                DbCmd.Parameters.AddWithValue("@stDatetime", stDatetime)
                DbCmd.Parameters.AddWithValue("@edDatetime", edDatetime)

                'Executing the command
                sqlDReader = DbCmd.ExecuteReader()

                'Return DataBase call result
                If (sqlDReader.HasRows = False) Then
                    Return (NodeIDListCol)
                End If

                While sqlDReader.Read()
                    fList.Add(sqlDReader.Item(0))
                End While

                dbConn.Close()
            End Using

        Catch ex As System.Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return fList

    End Function

    Private Sub FillNodeList()
        Dim strBatteryList As String = ""

        Try
            strBatteryList = GetSelectedBatteryList()
            SelectedNodeID_TextBox.Text = strBatteryList

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    Private Function GetSelectedBatteryList() As String

        Dim cnt As Integer
        Dim cnt1 As Integer
        Dim listNodes As String
        Dim listDevices As StringBuilder
        Dim Temp_resultString As String
        Dim nodelist As Dictionary(Of Int32, String)

        listDevices = New StringBuilder
        listNodes = "test,test,"
        Temp_resultString = listNodes.Remove(listNodes.Length - 1, 1)
        For cnt1 = 0 To Bank_DropDownList.Items.Count - 1
            For cnt = 0 To Battery_ListBox.Items.Count - 1


                If (Bank_DropDownList.SelectedValue = "ALL") Then
                    listDevices.Append("'" + UPS_DropDownList.SelectedValue + "_" + Bank_DropDownList.Items(cnt1).Text + "_" + Battery_ListBox.Items(cnt).Text + "'")
                    listDevices.Append(",")
                ElseIf (Battery_ListBox.SelectedValue = "ALL") Then
                    listDevices.Append("'" + UPS_DropDownList.SelectedValue + "_" + Bank_DropDownList.SelectedValue + "_" + Battery_ListBox.Items(cnt).Text + "'")
                    listDevices.Append(",")
                Else
                    If (Battery_ListBox.Items(cnt).Selected = True) Then
                        listDevices.Append("'" + UPS_DropDownList.SelectedValue + "_" + Bank_DropDownList.SelectedValue + "_" + Battery_ListBox.Items(cnt).Text + "'")
                        listDevices.Append(",")

                    End If

                End If
            Next
        Next

        Temp_resultString = listDevices.ToString()

        Temp_resultString = Temp_resultString.TrimEnd(","c)

        If (UPS_DropDownList.SelectedValue = "ALL") Then
            nodelist = Nothing
            listNodes = globalObject.GetNodeIDListFromDescription("ALL", nodelist, "")
        Else
            nodelist = Nothing
            listNodes = globalObject.GetNodeIDListFromDescription(Temp_resultString, nodelist, "")
        End If

        If listNodes Is Nothing Then
            Return ("")
        Else
            Return (listNodes.ToString.Remove(0, 1))
        End If

    End Function


    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        Dim i As Integer

        For i = 0 To Chart1.Series.Count - 1
            If (Chart1.Series(i).Name = SeriesName) Then
                Return i
            End If
        Next
        Return -1
    End Function


    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
        Chart1.Series.Clear()
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub


    Private Sub ClearAllGraph()
        Dim GraphCount As Integer
        For GraphCount = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next GraphCount
    End Sub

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

    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
    End Sub

    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "Graph.aspx.vb")

    End Sub

    Protected Sub Menu1_MenuItemClick(sender As Object, e As MenuEventArgs) Handles Menu1.MenuItemClick
        Dim Duration As Integer = 0
        Dim cultureName As String
        Dim strStartTime As String
        Dim strEndTime As String
        Dim strStartDTime As DateTime
        Dim strEndDTime As DateTime


        Try

            UpdateGraph = True

            If e.Item.Text <> "" Then
                Duration = e.Item.Text
            End If
            cultureName = globalObject.FirstUserLanguage(Request)
            strStartTime = StartDT_TextBox.Text
            strEndTime = EndDT_TextBox.Text

            If cultureName.Contains("-") Then
                strStartDTime = DateTime.Parse(strStartTime, New CultureInfo(cultureName))
            Else
                strStartDTime = DateTime.Parse(strStartTime)
            End If

            If cultureName.Contains("-") Then
                strEndDTime = DateTime.Parse(strEndTime, New CultureInfo(cultureName))
            Else
                strEndDTime = DateTime.Parse(strEndTime)
            End If

            StartDT_TextBox.Text = strEndDTime.AddDays(-(Duration))
            StartDT_TextBox.Value = strEndDTime.AddDays(-(Duration))

            If strStartDTime.CompareTo(strEndDTime) = 1 Then
                UpdateGraph = False
            End If
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub


    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal) Then
            'Add the label in X axis

            'Get the no of series
            Dim numberOfSeries As Integer = Chart1.Series.Count

            'If no series is present, don't show any labels
            If (numberOfSeries = 0) Then
                Exit Sub
            End If

            Dim maxPointCount As Integer = 0
            Dim indexOfseriesWithMaxPoints As Integer = 0
            'Find the series with maximum values
            For index As Integer = 0 To numberOfSeries - 1
                If (Chart1.Series(index).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(index).Points.Count
                    'Get the series with maximum values
                    indexOfseriesWithMaxPoints = index
                End If
            Next index

            'Get the model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(indexOfseriesWithMaxPoints).SeriesModel,
                                                                                ChartImportData.ChartOversizedDataBindModel)

            If (model Is Nothing) Then
                Exit Sub
            Else
                'Get the index
                Dim index As Integer = CInt(Fix(e.Value))
                Dim dt As DateTime = DateTime.FromOADate(e.Value)
                If (index < model.Count) Then
                    Dim dtX As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                    e.Label = GetFormattedLabelText(dtX)
                Else
                    e.Label = GetFormattedLabelText(dt)
                End If

                e.Handled = True
            End If
        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_Battery(sender As Object, e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal) Then
            'Add the label in X axis

            'Get the no of series
            Dim numberOfSeries As Integer = Chart1.Series.Count

            'If no series is present, don't show any labels
            If (numberOfSeries = 0) Then
                Exit Sub
            End If

            Dim maxPointCount As Integer = 0
            Dim indexOfseriesWithMaxPoints As Integer = 0
            'Find the series with maximum values
            For index As Integer = 0 To numberOfSeries - 1
                If (Chart1.Series(index).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(index).Points.Count
                    'Get the series with maximum values
                    indexOfseriesWithMaxPoints = index
                End If
            Next index

            'Get the model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(indexOfseriesWithMaxPoints).SeriesModel,
                                                                                ChartImportData.ChartOversizedDataBindModel)

            If (model Is Nothing) Then
                Exit Sub
            Else
                'Get the index
                Dim index As Integer = CInt(Fix(e.Value))
                Dim dt As DateTime = DateTime.FromOADate(e.Value)
                If (index < model.Count) Then
                    Dim dtX As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                    e.Label = GetFormattedLabelText(dtX)
                Else
                    e.Label = GetFormattedLabelText(dt)
                End If

                e.Handled = True
            End If
        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_Sequence(sender As Object, e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            'Add the label in X axis

            'Get the no of series
            Dim numberOfSeries As Integer = Chart1.Series.Count

            'If no series is present, don't show any labels
            If (numberOfSeries = 0) Then
                Exit Sub
            End If

            Dim maxPointCount As Integer = 0
            Dim indexOfseriesWithMaxPoints As Integer = 0
            'Find the series with maximum values
            For index As Integer = 0 To numberOfSeries - 1
                If (Chart1.Series(index).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(index).Points.Count
                    'Get the series with maximum values
                    indexOfseriesWithMaxPoints = index
                End If
            Next index

            'Get the model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(indexOfseriesWithMaxPoints).SeriesModel,
                                                                                ChartImportData.ChartOversizedDataBindModel)

            If (model Is Nothing) Then
                Exit Sub
            Else
                'Get the index
                Dim index As Integer = CInt(Fix(e.Value))
                Dim dt As DateTime = DateTime.FromOADate(e.Value)
                If (index < model.Count) Then
                    Dim dtX As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                    e.Label = GetFormattedLabelText(dtX)
                Else
                    e.Label = GetFormattedLabelText(dt)
                End If

                e.Handled = True
            End If
        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_RSSI(sender As Object, e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal) Then
            'Add the label in X axis

            'Get the no of series
            Dim numberOfSeries As Integer = Chart1.Series.Count

            'If no series is present, don't show any labels
            If (numberOfSeries = 0) Then
                Exit Sub
            End If

            Dim maxPointCount As Integer = 0
            Dim indexOfseriesWithMaxPoints As Integer = 0
            'Find the series with maximum values
            For index As Integer = 0 To numberOfSeries - 1
                If (Chart1.Series(index).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(index).Points.Count
                    'Get the series with maximum values
                    indexOfseriesWithMaxPoints = index
                End If
            Next index

            'Get the model from the series
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(indexOfseriesWithMaxPoints).SeriesModel,
                                                                                ChartImportData.ChartOversizedDataBindModel)

            If (model Is Nothing) Then
                Exit Sub
            Else
                'Get the index
                Dim index As Integer = CInt(Fix(e.Value))
                Dim dt As DateTime = DateTime.FromOADate(e.Value)
                If (index < model.Count) Then
                    Dim dtX As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                    e.Label = GetFormattedLabelText(dtX)
                Else
                    e.Label = GetFormattedLabelText(dt)
                End If

                e.Handled = True
            End If
        End If
    End Sub
    Protected Sub ResetZoom_Button0_Click(sender As Object, e As EventArgs) Handles ResetZoom_Button0.Click
        UpdateGraph = True

        Chart1.ZoomOutIncrement = 1.0
        Chart1.PrimaryXAxis.ZoomFactor = 1.0
        Chart1.PrimaryYAxis.ZoomFactor = 1.0
        secYAxis.ZoomFactor = 1.0
        Page_Load(sender, e)
    End Sub
    Private Sub UpdateWBMNodeSelection(ByVal NodeList1 As CGlobal.NodeInfo())
        Dim NodeInfoCount As Integer
        Dim resultSplit As String()
        Dim separator As Char

        Dim listItem_ALL_UPS As ListItem = New ListItem("ALL")
        Dim listItem_ALL_Bank As ListItem = New ListItem("ALL")
        Dim listItem_ALL_Battery As ListItem = New ListItem("ALL")
        UPS_DropDownList.Items.Clear()
        Bank_DropDownList.Items.Clear()
        Battery_ListBox.Items.Clear()
        UPS_DropDownList.Items.Add(listItem_ALL_UPS)
        Bank_DropDownList.Items.Add(listItem_ALL_Bank)
        Battery_ListBox.Items.Add(listItem_ALL_Battery)



        For NodeInfoCount = 0 To NodeList1.Length - 1

            If (NodeList1(NodeInfoCount).Description Is Nothing) _
                Or (NodeList1(NodeInfoCount).Units <> "mV") Then
                Continue For
            End If

            separator = "_"
            resultSplit = NodeList1(NodeInfoCount).Description.Split(separator)

            listItem_ALL_UPS = New ListItem(resultSplit(0))
            listItem_ALL_Bank = New ListItem(resultSplit(1))
            listItem_ALL_Battery = New ListItem(resultSplit(2))


            If (UPS_DropDownList.Items.Contains(listItem_ALL_UPS) = False) Then
                UPS_DropDownList.Items.Add(listItem_ALL_UPS)
            End If

            ''check for Bank selection
            If (Bank_DropDownList.Items.Contains(listItem_ALL_Bank) = False) Then
                Bank_DropDownList.Items.Add(listItem_ALL_Bank)
            End If

            ''check for Battery selection
            If (Battery_ListBox.Items.Contains(listItem_ALL_Battery) = False) Then
                Battery_ListBox.Items.Add(listItem_ALL_Battery)
            End If



        Next
    End Sub

    Protected Sub Export_Button_Click(sender As Object, e As EventArgs) Handles Export_Button.Click

        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Dim startTime_str As String
        Dim endTime_str As String
        Dim result As Boolean
        Dim DataT As DataTable
        Dim context As HttpContext
        Dim Column As Integer
        Dim i As Integer
        Dim sqlStr As New StringBuilder
        Dim errstr As String = ""
        Dim dr As DataRow

        Try
            startTime_str = StartDT_TextBox.Text
            endTime_str = EndDT_TextBox.Text

            If (SelectedNodeID_TextBox.Text = "") Then
                Exit Sub
            End If

            errstr = ""

            'Check for all fields before updating
            result = globalObject.ValidateDate(startTime_str, endTime_str, errstr)
            If (result = False) Then
                ErrorDisplay_Label.Text = errstr
                Exit Sub
            End If

            DataT = globalObject.GetDataForGraph_WBM(SelectedNodeID_TextBox.Text, startTime_str, endTime_str, "")

            context = HttpContext.Current
            context.Response.Clear()


            Column = DataT.Columns.Count
            'column write from dataTable Column names
            sqlStr = New StringBuilder
            For i = 0 To Column - 1
                sqlStr.Append(DataT.Columns(i).ToString() & vbTab)
            Next
            sqlStr = sqlStr.Replace("Reading1", "Voltage" + "(mV)")
            sqlStr = sqlStr.Replace("Reading2", "Temperature" + "(C)")
            sqlStr = sqlStr.Replace("Reading3", "Resistance" + "(mOhms)")
            context.Response.Write(sqlStr.ToString())
            context.Response.Write(Environment.NewLine)

            'rows write from dataTable Rows data
            For Each dr In DataT.Rows
                For i = 0 To Column - 1
                    context.Response.Write(dr(i).ToString().Replace(";", String.Empty) + vbTab)
                Next
                context.Response.Write(Environment.NewLine)
            Next
            context.Response.ContentType = "text/csv"
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=WBMGraphData.xls")
            context.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request by aborting the thread once the file is sent: no error.
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub StartDT_TextBox_TextChanged(sender As Object, e As EventArgs) Handles StartDT_TextBox.TextChanged
        Dim menuItem As MenuItem
        For Each menuItem In Menu1.Items
            menuItem.Selected = False
        Next

    End Sub

    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()

        Dim language As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            language = Request.UserLanguages(0)
        End If

        If language <> "" Then
            globalObject.SetCulture(language, language)
        End If
    End Sub


End Class
