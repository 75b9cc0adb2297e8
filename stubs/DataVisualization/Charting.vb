' Stand-in for System.Web.DataVisualization, which Mono doesn't have: only the members that the
' dashboard's graph handler (DashboardControls/_RenderSimpleGraph.ashx.vb) calls. It is no chart
' renderer: SaveImage draws each series plainly (pie slices, bars or columns, or a line) with
' System.Drawing, with the point labels and a legend when one is enabled.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.UI.WebControls

Namespace System.Web.UI.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
        Spline
        StepLine
        FastLine
        Area
        SplineArea
        Bar
        Column
        Pie
    End Enum

    Public Enum RenderType
        ImageTag
        BinaryStreaming
    End Enum

    Public Enum AntiAliasingStyles
        None
        Graphics
    End Enum

    Public Enum ChartColorPalette
        None
        BrightPastel
    End Enum

    Public Enum AxisEnabled
        Auto
        [True]
        [False]
    End Enum

    Public Enum AxisType
        Primary
    End Enum

    Public Enum Docking
        Right
    End Enum

    Public Enum LegendStyle
        Column
    End Enum

    Public Enum LegendTableStyle
        Tall
    End Enum

    Public Enum LabelAutoFitStyles
        None
        WordWrap
    End Enum

    Public Enum ChartImageFormat
        Png
        Tiff
        Gif
    End Enum

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class LabelStyle
        Public Property Enabled As Boolean = True
        Public Property ForeColor As Color = Color.Black
    End Class

    Public Class Axis
        Public Property MajorGrid As New Grid
        Public Property MinorGrid As New Grid With {.Enabled = False}
        Public Property LabelStyle As New LabelStyle
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        Public Property TitleForeColor As Color = Color.Black
        Public Property TitleFont As Font
        Public Property LineColor As Color = Color.Black
        Public Property LineWidth As Integer = 1
        Public Property IsLabelAutoFit As Boolean = True
        Public Property LabelAutoFitStyle As LabelAutoFitStyles
    End Class

    Public Class ChartArea
        Public Property Name As String
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
        Public Property BackColor As Color = Color.Empty

        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValue As Double
        Public Property LegendText As String
        Public Property Label As String
        Public Property AxisLabel As String
        Public Property LabelForeColor As Color = Color.Black
        Public Property Color As Color = Color.Empty

        Public Sub New(XValue As Double, YValue As Double)
            Me.XValue = XValue
            Me.YValue = YValue
        End Sub
    End Class

    Public Class Series
        Public Property Name As String
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property XAxisType As AxisType
        Public Property YAxisType As AxisType
        Public Property Color As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property Palette As ChartColorPalette
        Public Property Font As Font
        Public Property ChartArea As String
        Public ReadOnly Property Points As New List(Of DataPoint)

        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    Public Class Legend
        Public Property Name As String
        Public Property Enabled As Boolean = True
        Public Property Docking As Docking = Docking.Right
        Public Property Alignment As StringAlignment
        Public Property LegendStyle As LegendStyle
        Public Property TableStyle As LegendTableStyle
    End Class

    Public Class LegendCollection
        Inherits List(Of Legend)

        Public Overloads Function Add(Name As String) As Legend
            Dim objLegend As New Legend With {.Name = Name}
            Add(objLegend)
            Return objLegend
        End Function
    End Class

    Public Class Chart
        Public Property Width As Unit = Unit.Pixel(300)
        Public Property Height As Unit = Unit.Pixel(300)
        Public Property RenderType As RenderType
        Public Property AntiAliasing As AntiAliasingStyles = AntiAliasingStyles.Graphics
        Public Property Palette As ChartColorPalette = ChartColorPalette.BrightPastel
        Public Property BackColor As Color = Color.White
        Public ReadOnly Property Legends As New LegendCollection
        Public ReadOnly Property ChartAreas As New List(Of ChartArea)
        Public ReadOnly Property Series As New List(Of Series)

        ''' <summary>
        ''' Both Palette settings are ignored here: colours come only from these eight, where the
        ''' library takes them from the named palette.
        ''' </summary>
        Private Shared ReadOnly PaletteColors As Color() = {Color.SteelBlue, Color.Orange, Color.OliveDrab, Color.IndianRed, Color.MediumPurple, Color.Sienna, Color.HotPink, Color.Gray}

        Private Function PointColor(objSeries As Series, intIndex As Integer, blnOwnColor As Boolean) As Color
            Dim objPoint As DataPoint = objSeries.Points(intIndex)
            If Not objPoint.Color.IsEmpty Then Return objPoint.Color
            If blnOwnColor AndAlso Not objSeries.Color.IsEmpty Then Return objSeries.Color
            Return PaletteColors(intIndex Mod PaletteColors.Length)
        End Function

        Public Sub SaveImage(Stream As Stream, Format As ChartImageFormat)
            ' Axes, grids, axis labels and titles are never drawn, whatever the Axis objects hold,
            ' though the library renders them.
            Using objBitmap As New Bitmap(CInt(Width.Value), CInt(Height.Value), PixelFormat.Format32bppArgb)
                Using objGraphics As Graphics = Graphics.FromImage(objBitmap)
                    If AntiAliasing <> AntiAliasingStyles.None Then objGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    objGraphics.Clear(BackColor)
                    ' Each series gets the whole image with its own scale and legend, so several
                    ' series overlap instead of sharing axes or splitting by ChartArea as in the
                    ' library.
                    For Each objSeries As Series In Series
                        Draw(objGraphics, objSeries, New Rectangle(0, 0, objBitmap.Width, objBitmap.Height))
                    Next
                End Using
                Dim objFormat As ImageFormat = ImageFormat.Png
                Select Case Format
                    Case ChartImageFormat.Tiff : objFormat = ImageFormat.Tiff
                    Case ChartImageFormat.Gif : objFormat = ImageFormat.Gif
                End Select
                objBitmap.Save(Stream, objFormat)
            End Using
        End Sub

        Private Sub Draw(objGraphics As Graphics, objSeries As Series, objBounds As Rectangle)
            Dim objArea As ChartArea = ChartAreas.FirstOrDefault(Function(a) a.Name = objSeries.ChartArea)
            Dim objFont As Font = If(objSeries.Font, New Font(FontFamily.GenericSansSerif, 7))
            Dim intCount As Integer = objSeries.Points.Count
            ' Only the first enabled legend is used, always on the right third whatever its
            ' Docking or style, listing each point's LegendText even for columns, where the
            ' library lists one entry per series.
            Dim objLegend As Legend = Legends.FirstOrDefault(Function(l) l.Enabled)
            If objLegend IsNot Nothing Then
                ' The legend takes the right third: a colour box and the text of each point.
                Dim intLegendWidth As Integer = objBounds.Width \ 3
                For intIndex As Integer = 0 To intCount - 1
                    Dim intTop As Integer = 4 + intIndex * (objFont.Height + 4)
                    Using objBrush As New SolidBrush(PointColor(objSeries, intIndex, objSeries.ChartType <> SeriesChartType.Pie))
                        objGraphics.FillRectangle(objBrush, objBounds.Right - intLegendWidth, intTop, objFont.Height, objFont.Height)
                    End Using
                    objGraphics.DrawString(If(objSeries.Points(intIndex).LegendText, ""), objFont, Brushes.Black, objBounds.Right - intLegendWidth + objFont.Height + 3, intTop)
                Next
                objBounds.Width -= intLegendWidth
            End If
            If objArea IsNot Nothing AndAlso Not objArea.BackColor.IsEmpty Then
                Using objBrush As New SolidBrush(objArea.BackColor)
                    objGraphics.FillRectangle(objBrush, objBounds)
                End Using
            End If
            objBounds.Inflate(-4, -4)
            If intCount = 0 OrElse objBounds.Width <= 0 OrElse objBounds.Height <= 0 Then Return
            ' The scale starts at zero and tops out at the largest Y or 1: with Y values 0.2 and
            ' 0.5, the taller column fills half the height. Negatives draw as zero, unlike the
            ' library's axis.
            Dim dblMax As Double = Math.Max(objSeries.Points.Max(Function(p) p.YValue), 1)

            Select Case objSeries.ChartType
                Case SeriesChartType.Pie
                    Dim dblTotal As Double = objSeries.Points.Sum(Function(p) Math.Max(p.YValue, 0))
                    Dim intSize As Integer = Math.Min(objBounds.Width, objBounds.Height)
                    Dim objCircle As New Rectangle(objBounds.Left + (objBounds.Width - intSize) \ 2, objBounds.Top + (objBounds.Height - intSize) \ 2, intSize, intSize)
                    Dim sngStart As Single = -90
                    For intIndex As Integer = 0 To intCount - 1
                        If dblTotal <= 0 Then Exit For
                        Dim sngSweep As Single = CSng(360 * Math.Max(objSeries.Points(intIndex).YValue, 0) / dblTotal)
                        Using objBrush As New SolidBrush(PointColor(objSeries, intIndex, False))
                            objGraphics.FillPie(objBrush, objCircle, sngStart, sngSweep)
                        End Using
                        sngStart += sngSweep
                    Next
                Case SeriesChartType.Bar, SeriesChartType.Column
                    Dim blnBar As Boolean = objSeries.ChartType = SeriesChartType.Bar
                    Dim sngSlot As Single = CSng(If(blnBar, objBounds.Height, objBounds.Width) / intCount)
                    For intIndex As Integer = 0 To intCount - 1
                        Dim objPoint As DataPoint = objSeries.Points(intIndex)
                        Dim sngLength As Single = CSng(Math.Max(objPoint.YValue, 0) / dblMax * If(blnBar, objBounds.Width, objBounds.Height))
                        Dim objRect As RectangleF = If(blnBar,
                            New RectangleF(objBounds.Left, objBounds.Top + intIndex * sngSlot + sngSlot * 0.1F, sngLength, sngSlot * 0.8F),
                            New RectangleF(objBounds.Left + intIndex * sngSlot + sngSlot * 0.1F, objBounds.Bottom - sngLength, sngSlot * 0.8F, sngLength))
                        ' False here gives each column its own list colour and ignores
                        ' Series.Color, where the library paints a whole column series in one
                        ' colour.
                        Using objBrush As New SolidBrush(PointColor(objSeries, intIndex, False))
                            objGraphics.FillRectangle(objBrush, objRect)
                        End Using
                        Dim strLabel As String = If(objPoint.Label, objPoint.AxisLabel)
                        If Not String.IsNullOrEmpty(strLabel) Then
                            Using objBrush As New SolidBrush(objPoint.LabelForeColor)
                                ' Label (else AxisLabel) plus the Y value is drawn, e.g. "North
                                ' 12", where the library shows Label alone and puts AxisLabel on
                                ' the axis.
                                objGraphics.DrawString(strLabel & " " & objPoint.YValue, objFont, objBrush, objRect.Left + 2, objRect.Top + 1)
                            End Using
                        End If
                    Next
                ' Spline, StepLine and both area types are drawn as one unfilled straight line
                ' with points spaced evenly, ignoring XValue, unlike the library's curves, steps
                ' and fills.
                Case Else
                    Dim arrPoints(intCount - 1) As PointF
                    For intIndex As Integer = 0 To intCount - 1
                        arrPoints(intIndex) = New PointF(objBounds.Left + CSng(If(intCount = 1, 0, objBounds.Width * intIndex / (intCount - 1))),
                                                         objBounds.Bottom - CSng(objSeries.Points(intIndex).YValue / dblMax * objBounds.Height))
                    Next
                    Using objPen As New Pen(If(objSeries.Color.IsEmpty, PaletteColors(0), objSeries.Color), objSeries.BorderWidth)
                        If intCount > 1 Then objGraphics.DrawLines(objPen, arrPoints) Else objGraphics.DrawEllipse(objPen, arrPoints(0).X, arrPoints(0).Y - 2, 4, 4)
                    End Using
            End Select
        End Sub
    End Class
End Namespace
