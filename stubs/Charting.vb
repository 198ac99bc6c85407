' Stand-in for System.Windows.Forms.DataVisualization.Charting: Mono's assembly of that name is a
' skeleton that throws when a ChartArea is added. This keeps only the members SelneTo calls. It
' draws each enabled series in its chart area's plot rectangle (lines, or point markers), with
' the secondary series against AxisY2, the axes, their titles and the legend text. An axis whose
' Minimum or Maximum is NaN takes the range of its series' points on Refresh and paint, and
' PixelPositionToValue is the inverse of the drawing map.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Point
        Line
    End Enum

    Public Enum MarkerStyle
        None
        Circle
        Diamond
    End Enum

    Public Enum AxisType
        Primary
        Secondary
    End Enum

    Public Enum AxisEnabled
        Auto
        [True]
        [False]
    End Enum

    Public Enum Docking
        Top
    End Enum

    Public Enum LabelAutoFitStyles
        None
        LabelsAngleStep30
    End Enum

    Public Enum ChartDashStyle
        NotSet
        Dash
        Solid
    End Enum

    Public Class ViewEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Position in percent of the container; Auto fills it.</summary>
    Public Class ElementPosition
        Public Property Auto As Boolean = True
        Public Property X As Single
        Public Property Y As Single
        Public Property Width As Single
        Public Property Height As Single

        Friend Function Place(container As RectangleF) As RectangleF
            If Auto Then Return container
            Return New RectangleF(container.X + container.Width * X / 100, container.Y + container.Height * Y / 100,
                                  container.Width * Width / 100, container.Height * Height / 100)
        End Function
    End Class

    Public Class LabelStyle
        Public Property Format As String = ""
        Public Property ForeColor As Color = Color.Black
        Public Property Font As Font = New Font("Arial", 8)
        Public Property Enabled As Boolean = True
    End Class

    Public Class Grid
        Public Property LineColor As Color = Color.Black
        Public Property Enabled As Boolean = True
        Public Property LineDashStyle As ChartDashStyle = ChartDashStyle.Solid
        Public Property LineWidth As Integer = 1
    End Class

    Public Class StripLine
    End Class

    Public Class Title
    End Class

    Public Class Axis
        Private ReadOnly isVertical As Boolean
        Private minimumValue As Double = Double.NaN
        Private maximumValue As Double = Double.NaN
        Private autoMinimum As Double = Double.NaN
        Private autoMaximum As Double = Double.NaN
        ' The pixel span of the plot rectangle along this axis, from the last layout.
        Private pixelStart As Single
        Private pixelLength As Single

        Friend Sub New(vertical As Boolean)
            isVertical = vertical
        End Sub

        ''' <summary>NaN means automatic: reading it then gives the range of the axis' points.</summary>
        Public Property Minimum As Double
            Get
                Return If(Double.IsNaN(minimumValue), autoMinimum, minimumValue)
            End Get
            Set(value As Double)
                minimumValue = value
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return If(Double.IsNaN(maximumValue), autoMaximum, maximumValue)
            End Get
            Set(value As Double)
                maximumValue = value
            End Set
        End Property

        Public Property Title As String = ""
        Public Property TitleFont As Font = New Font("Arial", 9)
        Public Property TitleForeColor As Color = Color.Black
        Public Property LineColor As Color = Color.Black
        Public ReadOnly Property LabelStyle As New LabelStyle()
        Public ReadOnly Property MajorGrid As New Grid()
        Public ReadOnly Property StripLines As New Collection(Of StripLine)
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        ''' <summary>
        ''' IsReversed and LabelAutoFitStyle are stored but never read in this stub. The library
        ''' flips the axis direction when IsReversed is true.
        ''' </summary>
        Public Property IsReversed As Boolean
        ''' <summary>
        ''' IsStartedFromZero is never read here. The automatic range is exactly the smallest and
        ''' largest finite point: Y points from 998 to 1002 give 998 to 1002. The library instead
        ''' widens a value axis to include zero when this is true, and rounds the range to its
        ''' interval.
        ''' </summary>
        Public Property IsStartedFromZero As Boolean = True
        Public Property LabelAutoFitStyle As LabelAutoFitStyles = LabelAutoFitStyles.None

        Public Function PixelPositionToValue(position As Double) As Double
            If pixelLength <= 0 Then Return Double.NaN
            Dim fraction = (position - pixelStart) / pixelLength
            If isVertical Then fraction = 1 - fraction
            Return DrawMinimum + fraction * (DrawMaximum - DrawMinimum)
        End Function

        Friend Sub SetAutoRange(values As IEnumerable(Of Double))
            Dim finite = values.Where(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)).ToList()
            autoMinimum = If(finite.Count > 0, finite.Min(), Double.NaN)
            autoMaximum = If(finite.Count > 0, finite.Max(), Double.NaN)
        End Sub

        Friend Sub SetPixelSpan(start As Single, length As Single)
            pixelStart = start
            pixelLength = length
        End Sub

        ' The range used for drawing: an empty or missing range still gives a usable span.
        Friend ReadOnly Property DrawMinimum As Double
            Get
                Return If(Double.IsNaN(Minimum), 0, Minimum)
            End Get
        End Property

        Friend ReadOnly Property DrawMaximum As Double
            Get
                Dim max = Maximum
                Return If(Double.IsNaN(max) OrElse max <= DrawMinimum, DrawMinimum + 1, max)
            End Get
        End Property

        Friend Function ToPixel(value As Double) As Single
            Dim fraction = (value - DrawMinimum) / (DrawMaximum - DrawMinimum)
            If isVertical Then fraction = 1 - fraction
            Return CSng(pixelStart + fraction * pixelLength)
        End Function
    End Class

    Public MustInherit Class ChartNamedElement
        Protected Sub New(elementName As String)
            Name = elementName
        End Sub

        Public Property Name As String
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public ReadOnly Property AxisX As New Axis(False)
        Public ReadOnly Property AxisY As New Axis(True)
        Public ReadOnly Property AxisY2 As New Axis(True)
        Public ReadOnly Property Position As New ElementPosition()
        Public ReadOnly Property InnerPlotPosition As New ElementPosition()
    End Class

    Public Class Legend
        Inherits ChartNamedElement

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Property Docking As Docking = Docking.Top
        Public Property Alignment As StringAlignment = StringAlignment.Center
        Public Property Font As Font = New Font("Arial", 8)
        Public Property BackColor As Color = Color.White
        Public Property BorderColor As Color = Color.Gray
        Public Property BorderWidth As Integer = 1
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Position As New ElementPosition()
    End Class

    Public Class DataPointCollection
        Friend ReadOnly XValues As New List(Of Double)
        Friend ReadOnly YValues As New List(Of Double)

        Public Function AddXY(xValue As Double, yValue As Double) As Integer
            XValues.Add(xValue)
            YValues.Add(yValue)
            Return XValues.Count - 1
        End Function

        Public Sub Clear()
            XValues.Clear()
            YValues.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return XValues.Count
            End Get
        End Property
    End Class

    Public Class Series
        Inherits ChartNamedElement

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        Public Property Color As Color = Color.Blue
        Public Property BorderWidth As Integer = 1
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
        Public Property MarkerSize As Integer = 5
        Public Property MarkerColor As Color = Color.Empty
        Public Property MarkerBorderColor As Color = Color.Empty
        Public Property MarkerBorderWidth As Integer = 1
        Public Property YAxisType As AxisType = AxisType.Primary
        Public Property Enabled As Boolean = True
        Public Property IsVisibleInLegend As Boolean = True
        Public ReadOnly Property Points As New DataPointCollection()
    End Class

    ''' <summary>A collection whose items can also be found by name; a missing name throws.</summary>
    Public Class NamedElementCollection(Of T As ChartNamedElement)
        Inherits Collection(Of T)

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim found = Items.FirstOrDefault(Function(element) element.Name = name)
                If found Is Nothing Then Throw New ArgumentException($"No element named '{name}' in the collection.")
                Return found
            End Get
        End Property
    End Class

    Public Class Chart
        Inherits Control

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public ReadOnly Property ChartAreas As New NamedElementCollection(Of ChartArea)
        Public ReadOnly Property Series As New NamedElementCollection(Of Series)
        Public ReadOnly Property Legends As New NamedElementCollection(Of Legend)
        ''' <summary>
        ''' Titles added here are never drawn, unlike the library, which draws each chart title.
        ''' </summary>
        Public ReadOnly Property Titles As New Collection(Of Title)
        Public Property BorderlineDashStyle As ChartDashStyle = ChartDashStyle.NotSet
        Public Property BorderlineWidth As Integer = 1
        Public Property BorderlineColor As Color = Color.Black

        ''' <summary>Recomputes automatic axis ranges and the layout, then repaints.</summary>
        Public Overrides Sub Refresh()
            LayoutAreas()
            MyBase.Refresh()
        End Sub

        Private Function SeriesOn(axisType As AxisType) As IEnumerable(Of Series)
            Return Series.Where(Function(s) s.Enabled AndAlso s.YAxisType = axisType)
        End Function

        Private Function PlotRectangle(area As ChartArea) As RectangleF
            Dim client As New RectangleF(0, 0, ClientSize.Width, ClientSize.Height)
            Dim areaRect = area.Position.Place(client)
            If area.InnerPlotPosition.Auto Then
                Return New RectangleF(areaRect.X + 60, areaRect.Y + 30, Math.Max(1, areaRect.Width - 120), Math.Max(1, areaRect.Height - 70))
            End If
            Return area.InnerPlotPosition.Place(areaRect)
        End Function

        Private Sub LayoutAreas()
            For Each area In ChartAreas
                ' Series has no ChartArea property in this stub, so every area takes its ranges
                ' from all enabled series and draws all of them. The library puts each series only
                ' on the area it names.
                area.AxisX.SetAutoRange(Series.Where(Function(s) s.Enabled).SelectMany(Function(s) s.Points.XValues))
                area.AxisY.SetAutoRange(SeriesOn(AxisType.Primary).SelectMany(Function(s) s.Points.YValues))
                area.AxisY2.SetAutoRange(SeriesOn(AxisType.Secondary).SelectMany(Function(s) s.Points.YValues))
                Dim plot = PlotRectangle(area)
                area.AxisX.SetPixelSpan(plot.Left, plot.Width)
                area.AxisY.SetPixelSpan(plot.Top, plot.Height)
                area.AxisY2.SetPixelSpan(plot.Top, plot.Height)
            Next
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            LayoutAreas()
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            LayoutAreas()
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            For Each area In ChartAreas
                DrawArea(g, area)
            Next
            For Each legend In Legends.Where(Function(l) l.Enabled)
                DrawLegend(g, legend)
            Next
            ' Any style other than NotSet draws a solid border here, while the library draws Dash
            ' as a dashed line.
            If BorderlineDashStyle <> ChartDashStyle.NotSet AndAlso BorderlineWidth > 0 Then
                Using pen As New Pen(BorderlineColor, BorderlineWidth)
                    g.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
                End Using
            End If
        End Sub

        Private Sub DrawArea(g As Graphics, area As ChartArea)
            Dim plot = PlotRectangle(area)
            Dim showY2 = area.AxisY2.Enabled = AxisEnabled.True OrElse
                         (area.AxisY2.Enabled = AxisEnabled.Auto AndAlso SeriesOn(AxisType.Secondary).Any())
            DrawAxis(g, area.AxisX, plot, plot.Bottom, StringAlignment.Center)
            DrawAxis(g, area.AxisY, plot, plot.Left, StringAlignment.Far)
            If showY2 Then DrawAxis(g, area.AxisY2, plot, plot.Right, StringAlignment.Near)

            Dim state = g.Save()
            g.SetClip(RectangleF.Inflate(plot, 8, 8))
            For Each s In Series.Where(Function(item) item.Enabled AndAlso item.Points.Count > 0)
                Dim yAxis = If(s.YAxisType = AxisType.Secondary, area.AxisY2, area.AxisY)
                Dim pixels = Enumerable.Range(0, s.Points.Count).
                    Where(Function(i) Not Double.IsNaN(s.Points.YValues(i))).
                    Select(Function(i) New PointF(area.AxisX.ToPixel(s.Points.XValues(i)), yAxis.ToPixel(s.Points.YValues(i)))).ToArray()
                If s.ChartType = SeriesChartType.Line AndAlso pixels.Length > 1 AndAlso s.BorderWidth > 0 Then
                    Using pen As New Pen(s.Color, s.BorderWidth)
                        g.DrawLines(pen, pixels)
                    End Using
                End If
                If s.ChartType = SeriesChartType.Point OrElse s.MarkerStyle <> MarkerStyle.None Then
                    For Each p In pixels
                        DrawMarker(g, s, p)
                    Next
                End If
            Next
            g.Restore(state)
        End Sub

        Private Shared Sub DrawMarker(g As Graphics, s As Series, p As PointF)
            Dim half = s.MarkerSize / 2.0F
            Dim fill = If(s.MarkerColor.IsEmpty, s.Color, s.MarkerColor)
            Using path As New GraphicsPath()
                If s.MarkerStyle = MarkerStyle.Diamond Then
                    path.AddPolygon({New PointF(p.X, p.Y - half), New PointF(p.X + half, p.Y), New PointF(p.X, p.Y + half), New PointF(p.X - half, p.Y)})
                Else
                    path.AddEllipse(p.X - half, p.Y - half, s.MarkerSize, s.MarkerSize)
                End If
                Using brush As New SolidBrush(fill)
                    g.FillPath(brush, path)
                End Using
                If Not s.MarkerBorderColor.IsEmpty AndAlso s.MarkerBorderWidth > 0 Then
                    Using pen As New Pen(s.MarkerBorderColor, s.MarkerBorderWidth)
                        g.DrawPath(pen, path)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Draws the axis line, five grid lines with their labels and the title. position is the
        ''' pixel of the axis line across the plot; alignment places labels left, right or below.
        ''' </summary>
        Private Sub DrawAxis(g As Graphics, axis As Axis, plot As RectangleF, position As Single, alignment As StringAlignment)
            Dim horizontal = alignment = StringAlignment.Center
            Using gridPen As New Pen(axis.MajorGrid.LineColor, axis.MajorGrid.LineWidth),
                  linePen As New Pen(axis.LineColor),
                  labelBrush As New SolidBrush(axis.LabelStyle.ForeColor),
                  titleBrush As New SolidBrush(axis.TitleForeColor)
                If axis.MajorGrid.LineDashStyle = ChartDashStyle.Dash Then gridPen.DashStyle = DashStyle.Dash
                ' Grid lines and labels fall at six fixed points, the two axis ends and each fifth
                ' between them, so a range of 0 to 10 gives 0, 2, 4, 6, 8 and 10. The library
                ' places them by the axis interval instead.
                For i = 0 To 5
                    Dim value = axis.DrawMinimum + (axis.DrawMaximum - axis.DrawMinimum) * i / 5
                    Dim pixel = axis.ToPixel(value)
                    If axis.MajorGrid.Enabled Then
                        If horizontal Then g.DrawLine(gridPen, pixel, plot.Top, pixel, plot.Bottom) Else g.DrawLine(gridPen, plot.Left, pixel, plot.Right, pixel)
                    End If
                    If Not axis.LabelStyle.Enabled Then Continue For
                    Dim text = value.ToString(If(String.IsNullOrEmpty(axis.LabelStyle.Format), "G4", axis.LabelStyle.Format))
                    Dim size = g.MeasureString(text, axis.LabelStyle.Font)
                    Dim x = If(horizontal, pixel - size.Width / 2, If(alignment = StringAlignment.Far, position - size.Width - 4, position + 4))
                    Dim y = If(horizontal, position + 4, pixel - size.Height / 2)
                    g.DrawString(text, axis.LabelStyle.Font, labelBrush, x, y)
                Next
                If horizontal Then g.DrawLine(linePen, plot.Left, position, plot.Right, position) Else g.DrawLine(linePen, position, plot.Top, position, plot.Bottom)
                If String.IsNullOrEmpty(axis.Title) Then Return
                Dim titleSize = g.MeasureString(axis.Title, axis.TitleFont)
                If horizontal Then
                    g.DrawString(axis.Title, axis.TitleFont, titleBrush, plot.Left + (plot.Width - titleSize.Width) / 2, position + 22)
                Else
                    Dim state = g.Save()
                    Dim offset = If(alignment = StringAlignment.Far, -50 - titleSize.Height, 50)
                    g.TranslateTransform(position + offset, plot.Top + (plot.Height + titleSize.Width) / 2)
                    g.RotateTransform(-90)
                    g.DrawString(axis.Title, axis.TitleFont, titleBrush, 0, 0)
                    g.Restore(state)
                End If
            End Using
        End Sub

        Private Sub DrawLegend(g As Graphics, legend As Legend)
            ' Every legend lists all enabled series and ignores Docking, Alignment, BackColor and
            ' BorderColor. The library draws a legend's back colour and border.
            Dim entries = Series.Where(Function(s) s.Enabled AndAlso s.IsVisibleInLegend).ToList()
            If entries.Count = 0 Then Return
            Dim box = legend.Position.Place(New RectangleF(0, 0, ClientSize.Width, ClientSize.Height))
            If legend.Position.Auto Then box = New RectangleF(0, 0, ClientSize.Width, 28)
            Dim widths = entries.Select(Function(s) g.MeasureString(s.Name, legend.Font).Width + 30).ToList()
            Dim x = box.Left + Math.Max(0, (box.Width - widths.Sum()) / 2)
            Dim y = box.Top + box.Height / 2
            For i = 0 To entries.Count - 1
                Using swatch As New SolidBrush(entries(i).Color), textBrush As New SolidBrush(Color.Black)
                    g.FillRectangle(swatch, x, y - 4, 16, 8)
                    g.DrawString(entries(i).Name, legend.Font, textBrush, x + 20, y - g.MeasureString(entries(i).Name, legend.Font).Height / 2)
                End Using
                x += widths(i)
            Next
        End Sub
    End Class

End Namespace
