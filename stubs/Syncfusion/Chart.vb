' Stand-in for Syncfusion's chart web control. It is not a chart engine: it draws each series'
' points, taken from its SeriesModel, as a line into a PNG with System.Drawing (title, axis titles,
' the X range the page set, Y axes with their own scale, legend), raises PrepareStyle for each point
' and ChartFormatAxisLabel for each X label, and shows the picture inline or saves it.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web.UI.WebControls
Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms.Chart

Namespace Syncfusion.Drawing

    Public Enum GradientStyle
        Vertical
        ForwardDiagonal
        BackwardDiagonal
    End Enum

    Public Class BrushInfo
        Public ReadOnly Property Style As GradientStyle
        Public ReadOnly Property BackColor As Color
        Public ReadOnly Property ForeColor As Color
        Public Sub New(style As GradientStyle, foreColor As Color, backColor As Color)
            Me.Style = style
            Me.ForeColor = foreColor
            Me.BackColor = backColor
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Web.UI

    Public Enum ImageProviderOutputFormat
        Png = 0
        ImageHandler = 1
        Svg = 2
    End Enum

End Namespace

Namespace Syncfusion.Windows.Forms.Chart

    Public Enum ChartOrientation
        Horizontal
        Vertical
    End Enum

    Public Enum ChartSeriesType
        Line
    End Enum

    Public Enum ChartDock
        Top
        Bottom
        Left
        Right
    End Enum

    Public Enum ChartColorPalette
        [Default]
        Custom
    End Enum

    Public Enum ChartBorderSkinStyle
        None
        Emboss
    End Enum

    Public Enum ChartLabelIntersectAction
        None
        Rotate
        Wrap
        MultipleRows
    End Enum

    Public Enum ChartValueType
        [Double]
        DateTime
        Logarithmic
        Custom
    End Enum

    Public Enum ChartAxesLayoutMode
        Stacking
        SideBySide
    End Enum

    Public Enum ChartLegendRepresentationType
        None
        Series
        SeriesType
        Symbol
        Line
        Rectangle
    End Enum

    Public Enum ChartSymbolShape
        None
        Circle
    End Enum

    Public Enum ChartAxisRangeType
        Auto
        [Set]
    End Enum

    ''' <summary>The points of a series: Count, and X (as a number) and Y values by index.</summary>
    Public Interface IChartSeriesModel
        ReadOnly Property Count As Integer
        Function GetX(index As Integer) As Double
        Function GetY(index As Integer) As Double()
    End Interface

    Public Class MinMaxInfo
        Public ReadOnly Property Min As Double
        Public ReadOnly Property Max As Double
        Public ReadOnly Property Interval As Double
        Public Sub New(min As Double, max As Double, interval As Double)
            Me.Min = min
            Me.Max = max
            Me.Interval = interval
        End Sub
    End Class

    Public Class ChartLineInfo
        Public Property ForeColor As Color = Color.LightGray
        Public Property BackColor As Color
        Public Property Width As Single = 1
        Public Property Color As Color
    End Class

    Public Class ChartAxis
        Public ReadOnly Property GridLineType As New ChartLineInfo
        Public Property TickColor As Color = Color.Black
        Public Property TickSize As Size
        Public Property SmallTickSize As Size
        Public Property LabelAlignment As StringAlignment
        Public Property LabelIntersectAction As ChartLabelIntersectAction
        Public Property LabelRotate As Boolean
        Public Property LabelRotateAngle As Integer
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 8)
        Public Property DrawGrid As Boolean = True
        Public Property HidePartialLabels As Boolean
        Public Property Range As MinMaxInfo
        Public Property OpposedPosition As Boolean
        Public Property ValueType As ChartValueType
        Public Property Orientation As ChartOrientation
        Public Property Title As String = ""
        Public Property RangeType As ChartAxisRangeType
        Public Property ZoomFactor As Double = 1
        Public Sub New(orientation As ChartOrientation)
            Me.Orientation = orientation
        End Sub
    End Class

    Public Class ChartSymbolInfo
        Public Property Size As Size
        Public Property Shape As ChartSymbolShape
        Public Property Color As Color
        Public ReadOnly Property Border As New ChartLineInfo
        Public Sub ResetColor()
            Color = Color.Empty
        End Sub
    End Class

    Public Class ChartStyleInfo
        Public ReadOnly Property Symbol As New ChartSymbolInfo
        Public Property DisplayText As Boolean
        Public Property ToolTip As String
    End Class

    Public Class ChartPointIndexer
        Private ReadOnly series As ChartSeries
        Friend Sub New(series As ChartSeries)
            Me.series = series
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return If(series.SeriesModel Is Nothing, 0, series.SeriesModel.Count)
            End Get
        End Property
    End Class

    Public Class ChartPrepareStyleInfoEventArgs
        Inherits EventArgs
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Style As ChartStyleInfo
        Public Property Handled As Boolean
        Public Sub New(style As ChartStyleInfo, index As Integer)
            Me.Style = style
            Me.Index = index
        End Sub
    End Class

    Public Class ChartFormatAxisLabelEventArgs
        Inherits EventArgs
        Public ReadOnly Property AxisOrientation As ChartOrientation
        Public ReadOnly Property Value As Double
        Public Property Label As String
        Public Property Handled As Boolean
        Public Sub New(orientation As ChartOrientation, value As Double, label As String)
            AxisOrientation = orientation
            Me.Value = value
            Me.Label = label
        End Sub
    End Class

    Public Class ChartSeries
        Public Property Name As String
        Public Property Text As String
        Public Property SeriesModel As IChartSeriesModel
        Public ReadOnly Property Style As New ChartStyleInfo
        Public Property BackColor As Color = Color.SteelBlue
        Public Property PointsToolTipFormat As String
        Public Property YAxis As ChartAxis
        Public ReadOnly Property Points As ChartPointIndexer
        Public Event PrepareStyle As EventHandler(Of ChartPrepareStyleInfoEventArgs)

        ''' <summary>
        ''' The type argument is ignored and every series is drawn as a line, whereas Syncfusion's
        ''' chart draws a series as the type it is given.
        ''' </summary>
        Public Sub New(name As String, type As ChartSeriesType)
            Me.Name = name
            Text = name
            Points = New ChartPointIndexer(Me)
        End Sub

        ''' <summary>The style of one point, as the page's PrepareStyle handler sets it.</summary>
        Friend Function PointStyle(index As Integer) As ChartStyleInfo
            Dim args As New ChartPrepareStyleInfoEventArgs(New ChartStyleInfo, index)
            RaiseEvent PrepareStyle(Me, args)
            Return args.Style
        End Function
    End Class

End Namespace

Namespace Syncfusion.Web.UI.WebControls.Chart

    Public Class ChartSeriesCollection
        Inherits List(Of ChartSeries)
        Private ReadOnly chart As ChartWebControl
        Friend Sub New(chart As ChartWebControl)
            Me.chart = chart
        End Sub
        ''' <summary>Adds a series and gives it the next palette colour.</summary>
        Public Shadows Sub Add(series As ChartSeries)
            series.BackColor = chart.PaletteColor(Count)
            MyBase.Add(series)
        End Sub
        ''' <summary>
        ''' BeginUpdate and EndUpdate do nothing here; in Syncfusion's chart the pair holds back
        ''' redrawing while series are changed, which this stub needs no help with since it draws
        ''' only when rendered or saved.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
    End Class

    Public Class ChartLegend
        Public Property Text As String
        Public Property Visible As Boolean = True
        Public Property RepresentationType As ChartLegendRepresentationType
        Public Property ShowSymbol As Boolean
    End Class

    Public Class ChartArea
        Public Property BackInterior As BrushInfo
        ''' <summary>
        ''' YAxesLayoutMode is not read: extra Y axes are always placed side by side to the left of
        ''' the plot, whereas Syncfusion stacks them one above the other in Stacking mode.
        ''' </summary>
        Public Property YAxesLayoutMode As ChartAxesLayoutMode
    End Class

    Public Class ChartBorderAppearance
        Public Property SkinStyle As ChartBorderSkinStyle
    End Class

    Public Class ChartWebControl
        Inherits WebControl

        Private Shared ReadOnly DefaultPalette As Color() = {Color.SteelBlue, Color.OrangeRed, Color.ForestGreen, Color.DarkViolet, Color.Goldenrod, Color.Teal, Color.Black, Color.Crimson}

        Public Property AutoTempFileCleanUp As Boolean
        ''' <summary>
        ''' OutputFormat is ignored: the picture is always a PNG written inline as a data URI, while
        ''' Syncfusion serves it through an image handler or as SVG when those formats are chosen.
        ''' </summary>
        Public Property OutputFormat As Syncfusion.Web.UI.ImageProviderOutputFormat
        Public ReadOnly Property Series As ChartSeriesCollection
        Public ReadOnly Property Legend As New ChartLegend
        Public Property BackInterior As BrushInfo
        Public ReadOnly Property ChartArea As New ChartArea
        Public Property ChartInterior As BrushInfo
        ''' <summary>
        ''' LegendPosition is not read; the legend is always drawn in rows along the bottom, unlike
        ''' Syncfusion, which docks it on the side set here.
        ''' </summary>
        Public Property LegendPosition As ChartDock = ChartDock.Right
        Public Property CustomPalette As Color()
        Public Property Palette As ChartColorPalette
        Public ReadOnly Property BorderAppearance As New ChartBorderAppearance
        Public ReadOnly Property PrimaryXAxis As New ChartAxis(ChartOrientation.Horizontal)
        Public ReadOnly Property PrimaryYAxis As New ChartAxis(ChartOrientation.Vertical)
        ''' <summary>
        ''' EnableXZooming, EnableYZooming and the axes' ZoomFactor have no effect in this stub;
        ''' Syncfusion's chart lets the user zoom along the enabled axes.
        ''' </summary>
        Public Property EnableXZooming As Boolean
        Public ReadOnly Property Axes As New List(Of ChartAxis)
        Public Property Indexed As Boolean
        Public Property EnableYZooming As Boolean
        Public Property CalcRegions As Boolean
        Public Property ShowToolTips As Boolean
        Public Property Text As String = ""
        Public Property ZoomOutIncrement As Double = 1
        Public Event ChartFormatAxisLabel As EventHandler(Of ChartFormatAxisLabelEventArgs)

        Public Sub New()
            Series = New ChartSeriesCollection(Me)
            Width = Unit.Pixel(900)
            Height = Unit.Pixel(500)
        End Sub

        Friend Function PaletteColor(index As Integer) As Color
            Dim colors = If(Palette = ChartColorPalette.Custom AndAlso CustomPalette IsNot Nothing AndAlso CustomPalette.Length > 0, CustomPalette, DefaultPalette)
            Return colors(index Mod colors.Length)
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim png As Byte()
            Dim tips As List(Of KeyValuePair(Of PointF, String))
            Using stream As New IO.MemoryStream
                tips = Draw(stream)
                png = stream.ToArray()
            End Using
            ' The alternative text names the chart and its series, as the legend does.
            Dim alt = Text & ": " & String.Join(", ", Series.Select(Function(s) s.Text))
            writer.Write("<img id=""" & ClientID & """ alt=""" & HttpUtility.HtmlAttributeEncode(alt) & """ usemap=""#" & ClientID & "_map"" src=""data:image/png;base64," & Convert.ToBase64String(png) & """ />")
            If ShowToolTips AndAlso CalcRegions Then
                ' Each point's tooltip, from the page's PrepareStyle handler, on a region of the picture.
                writer.Write("<map name=""" & ClientID & "_map"">")
                For Each tip In tips
                    writer.Write("<area shape=""circle"" coords=""" & CInt(tip.Key.X) & "," & CInt(tip.Key.Y) & ",4"" title=""" & HttpUtility.HtmlAttributeEncode(tip.Value.Replace("<br/>", vbLf)) & """ />")
                Next
                writer.Write("</map>")
            End If
        End Sub

        ''' <summary>Writes the chart as a PNG file.</summary>
        Public Sub SaveImage(path As String)
            Using stream As New IO.FileStream(path, IO.FileMode.Create)
                Draw(stream)
            End Using
        End Sub

        ''' <summary>The axis a series is drawn against.</summary>
        Private Function AxisOf(series As ChartSeries) As ChartAxis
            Return If(series.YAxis, PrimaryYAxis)
        End Function

        ''' <summary>The range an axis shows: the one the page set, or the span of its series' data.</summary>
        Private Function RangeOf(axis As ChartAxis, values As IEnumerable(Of Double)) As MinMaxInfo
            If axis.RangeType = ChartAxisRangeType.Set AndAlso axis.Range IsNot Nothing AndAlso axis.Range.Max > axis.Range.Min Then Return axis.Range
            Dim list = values.Where(Function(v) Not Double.IsNaN(v) AndAlso (axis.ValueType <> ChartValueType.Logarithmic OrElse v > 0)).ToList()
            If list.Count = 0 Then Return New MinMaxInfo(0, 1, 0.1)
            Dim min = list.Min(), max = list.Max()
            If max = min Then min -= 1 : max += 1
            ' A little room above and below, so lines at the extremes stay off the frame.
            Dim pad = (max - min) * 0.05
            If axis.ValueType <> ChartValueType.Logarithmic OrElse min - pad > 0 Then min -= pad
            max += pad
            Return New MinMaxInfo(min, max, (max - min) / 10)
        End Function

        ''' <summary>Draws the chart and returns where each point is, with the tooltip the page set.</summary>
        Private Function Draw(output As IO.Stream) As List(Of KeyValuePair(Of PointF, String))
            Dim tips As New List(Of KeyValuePair(Of PointF, String))
            Dim w = CInt(If(Width.IsEmpty, 900, Width.Value)), h = CInt(If(Height.IsEmpty, 500, Height.Value))
            Dim yAxes = New List(Of ChartAxis) From {PrimaryYAxis}
            yAxes.AddRange(Axes.Where(Function(a) a.Orientation = ChartOrientation.Vertical AndAlso a IsNot PrimaryYAxis))
            Dim legendHeight = If(Legend.Visible, 20 * ((Series.Count + 3) \ 4), 0)
            Dim plot As New Rectangle(70 + 60 * (yAxes.Count - 1), 40, 0, 0)
            plot.Width = w - plot.Left - 30
            plot.Height = h - plot.Top - 140 - legendHeight

            Dim xRange = RangeOf(PrimaryXAxis, Series.Where(Function(s) s.SeriesModel IsNot Nothing).SelectMany(Function(s) Enumerable.Range(0, s.SeriesModel.Count).Select(Function(i) s.SeriesModel.GetX(i))))
            Using bitmap As New Bitmap(w, h), g = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 8), titleFont As New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(If(BackInterior Is Nothing OrElse BackInterior.BackColor.A = 0, Color.White, BackInterior.BackColor))
                g.DrawString(Text, titleFont, Brushes.Black, (w - g.MeasureString(Text, titleFont).Width) / 2, 8)
                g.DrawRectangle(Pens.Gray, plot)

                ' X labels at the interval of the range, as the page's handler words them.
                Dim xInterval = If(xRange.Interval > 0, xRange.Interval, (xRange.Max - xRange.Min) / 10)
                Dim x = xRange.Min
                While x <= xRange.Max + xInterval / 1000
                    Dim px = plot.Left + CSng((x - xRange.Min) / (xRange.Max - xRange.Min) * plot.Width)
                    Dim label = If(PrimaryXAxis.ValueType = ChartValueType.DateTime, DateTime.FromOADate(x).ToString("g"), x.ToString("G4"))
                    Dim args As New ChartFormatAxisLabelEventArgs(ChartOrientation.Horizontal, x, label)
                    RaiseEvent ChartFormatAxisLabel(Me, args)
                    If PrimaryXAxis.DrawGrid Then g.DrawLine(Pens.Gainsboro, px, plot.Top, px, plot.Bottom)
                    Dim state = g.Save()
                    g.TranslateTransform(px - 6, plot.Bottom + 4)
                    ' Labels are always turned 90 degrees, whatever LabelRotate, LabelRotateAngle
                    ' or LabelIntersectAction say; Syncfusion rotates them only as those settings
                    ' ask.
                    g.RotateTransform(90)
                    g.DrawString(args.Label, font, Brushes.Black, 0, 0)
                    g.Restore(state)
                    x += xInterval
                End While
                g.DrawString(PrimaryXAxis.Title, font, Brushes.Black, plot.Left + (plot.Width - g.MeasureString(PrimaryXAxis.Title, font).Width) / 2, h - 16 - legendHeight)

                For a = 0 To yAxes.Count - 1
                    Dim axis = yAxes(a)
                    Dim onAxis = Series.Where(Function(s) AxisOf(s) Is axis AndAlso s.SeriesModel IsNot Nothing).ToList()
                    Dim range = RangeOf(axis, onAxis.SelectMany(Function(s) Enumerable.Range(0, s.SeriesModel.Count).Select(Function(i) s.SeriesModel.GetY(i)(0))))
                    Dim logarithmic = axis.ValueType = ChartValueType.Logarithmic AndAlso range.Min > 0
                    Dim scale = Function(v As Double) As Single
                                    Dim t = If(logarithmic, (Math.Log10(v) - Math.Log10(range.Min)) / (Math.Log10(range.Max) - Math.Log10(range.Min)), (v - range.Min) / (range.Max - range.Min))
                                    Return plot.Bottom - CSng(Math.Max(0, Math.Min(1, t)) * plot.Height)
                                End Function
                    ' OpposedPosition is not read, so each extra axis goes a further 60 pixels to
                    ' the left; Syncfusion places an opposed axis on the other side of the plot.
                    Dim left = plot.Left - 60 * a
                    g.DrawLine(Pens.Gray, left, plot.Top, left, plot.Bottom)
                    For k = 0 To 5
                        Dim v = If(logarithmic, Math.Pow(10, Math.Log10(range.Min) + k / 5.0 * (Math.Log10(range.Max) - Math.Log10(range.Min))), range.Min + k / 5.0 * (range.Max - range.Min))
                        Dim py = scale(v)
                        If a = 0 AndAlso axis.DrawGrid Then g.DrawLine(Pens.Gainsboro, plot.Left, py, plot.Right, py)
                        Dim text = v.ToString("G4")
                        g.DrawString(text, font, Brushes.Black, left - 4 - g.MeasureString(text, font).Width, py - 6)
                    Next
                    Dim state = g.Save()
                    g.TranslateTransform(left - 58, plot.Top + plot.Height / 2.0F)
                    g.RotateTransform(-90)
                    g.DrawString(axis.Title, font, Brushes.Black, -g.MeasureString(axis.Title, font).Width / 2, 0)
                    g.Restore(state)

                    g.SetClip(plot)
                    For Each s In onAxis
                        Dim points As New List(Of PointF)
                        For i = 0 To s.SeriesModel.Count - 1
                            Dim y = s.SeriesModel.GetY(i)(0)
                            If Double.IsNaN(y) OrElse (logarithmic AndAlso y <= 0) Then Continue For
                            points.Add(New PointF(plot.Left + CSng((s.SeriesModel.GetX(i) - xRange.Min) / (xRange.Max - xRange.Min) * plot.Width), scale(y)))
                            ' Only the tooltip from the style the handler fills in is used; symbol
                            ' settings and DisplayText set there change nothing here, while
                            ' Syncfusion applies them to the point.
                            Dim tip = s.PointStyle(i).ToolTip
                            If tip IsNot Nothing Then tips.Add(New KeyValuePair(Of PointF, String)(points(points.Count - 1), tip))
                        Next
                        Using pen As New Pen(s.BackColor, 2)
                            If points.Count > 1 Then g.DrawLines(pen, points.ToArray())
                            ' Any symbol shape is drawn as a 4-pixel dot in the series colour; the
                            ' symbol's Size, Color and Border are ignored, unlike Syncfusion,
                            ' which draws the symbol as configured.
                            If s.Style.Symbol.Shape <> ChartSymbolShape.None OrElse points.Count = 1 Then
                                For Each p In points
                                    g.FillEllipse(New SolidBrush(s.BackColor), p.X - 2, p.Y - 2, 4, 4)
                                Next
                            End If
                        End Using
                    Next
                    g.ResetClip()
                Next

                If Legend.Visible Then
                    For i = 0 To Series.Count - 1
                        Dim lx = 20 + (i Mod 4) * (w - 40) \ 4, ly = h - legendHeight + 4 + 20 * (i \ 4)
                        g.FillRectangle(New SolidBrush(Series(i).BackColor), lx, ly + 3, 14, 8)
                        g.DrawString(Series(i).Text, font, Brushes.Black, lx + 18, ly)
                    Next
                End If
                bitmap.Save(output, ImageFormat.Png)
            End Using
            Return tips
        End Function
    End Class

End Namespace
