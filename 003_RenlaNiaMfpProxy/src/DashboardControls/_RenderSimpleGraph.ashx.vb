Imports System
Imports System.Web
Imports System.IO
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace DashboardControls
    ''' <summary>
    ''' HTTP handler that turns a comma-separated list of counts from the request into a small chart
    ''' image. ProcessRequest reads and converts the parameters, RenderGraph builds labelled points
    ''' with Localize and GetValue, and the image bytes go straight to the response. Per-request
    ''' state lives in locals, as the class declares no instance fields.
    ''' </summary>
    Public Class RenderSimpleGraph
        Inherits HandlerBase
        Implements System.Web.IHttpHandler


        ''' <summary>
        ''' Selects which fixed set of labels RenderGraph pairs with the positional Values.
        ''' Enum.Parse also accepts the numeric form, so datatype=2 gives JobCounterSummary. A
        ''' number outside 0 to 3 also parses, matches no case in RenderGraph and yields the blank
        ''' image.
        ''' </summary>
        Public Enum DataTypes
            ReportingTypeSummary = 0
            DeviceCountSummary = 1
            JobCounterSummary = 2
            PagesSummary = 3
        End Enum


        ''' <summary>
        ''' One labelled value for the chart; RenderGraph reads Name, Value and Color from it.
        ''' </summary>
        Public Class GraphNameValuePair
            Public Property ID As System.Guid
            Public Property Name As String
            Public Property Value As Integer
            Public Property ValuePercent As Double
            Public Property DateTimeValue As System.DateTime
            ''' <summary>
            ''' Transparent serves as the marker for no colour chosen. RenderGraph overrides a
            ''' point's colour only when this differs from Transparent; otherwise the chart palette
            ''' decides.
            ''' </summary>
            Public Property Color As System.Drawing.Color = System.Drawing.Color.Transparent

            Public Sub New()
            End Sub

            Public Sub New(ByVal Name As String, ByVal Value As Integer)
                Me.Name = Name
                Me.Value = Value
            End Sub

            Public Sub New(ByVal Name As String, ByVal Value As Integer, ByVal Color As System.Drawing.Color)
                Me.Name = Name
                Me.Value = Value
                Me.Color = Color
            End Sub

        End Class


        ''' <summary>
        ''' Reads every option from the request, falling back to a default for each, then hands them
        ''' all to RenderGraph. All parsing happens before any drawing, so a bad value throws from
        ''' Enum.Parse or Convert before anything is written. Bad values include an unknown chart
        ''' type name, a non-numeric height, or a boolean other than true or false.
        ''' </summary>
        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim ChartType As DataVisualization.Charting.SeriesChartType = SeriesChartType.Spline
            Dim Height As Integer = 100
            Dim Width As Integer = 100
            Dim ShowDataPointLabels As Boolean = True
            Dim ShowXAxisLabels As Boolean = True
            Dim ShowLegend As Boolean = True
            Dim Format As String = "png"
            Dim DataType = DataTypes.ReportingTypeSummary

            ' Start time for the total-time debug line at the end of the method.
            Dim s As DateTime = Now

            ' The permission check, for the dashboard page's View permission type, runs before any
            ' query value is read.
            CheckPermission("dashboard.aspx", RenlaNia.MICASAgent.Lib.Data.AuthorizationRolePermission.PermissionTypes.View)

            ' Each image is built from the request's own values, so the response is marked
            ' non-cacheable.
            context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
            ' Enum.Parse with this overload is case-sensitive: "pagessummary" throws, while
            ' "PagesSummary" or "3" parse.
            DataType = [Enum].Parse(GetType(DataTypes), GetQueryValue(context, "datatype", DataType.ToString()))
            ' Any SeriesChartType name is accepted. Only the line-like types, Bar, Column and Pie
            ' get specific styling in RenderGraph; the rest keep the common defaults.
            ChartType = [Enum].Parse(GetType(SeriesChartType), GetQueryValue(context, "charttype", ChartType.ToString()))
            Height = Convert.ToInt32(GetQueryValue(context, "height", Height.ToString()))
            Width = Convert.ToInt32(GetQueryValue(context, "width", Width.ToString()))
            ShowDataPointLabels = Convert.ToBoolean(GetQueryValue(context, "ShowDataPointLabels", ShowDataPointLabels.ToString()))
            ShowXAxisLabels = Convert.ToBoolean(GetQueryValue(context, "ShowXAxisLabels", ShowXAxisLabels.ToString()))
            ShowLegend = Convert.ToBoolean(GetQueryValue(context, "ShowLegend", ShowLegend.ToString()))
            ' Lower-cased so RenderGraph can match "jpg", "tif" and "gif" exactly. Anything else,
            ' such as "jpeg", is rendered as PNG.
            Format = GetQueryValue(context, "format", Format).ToLower()

            ' Positional counts, e.g. "12,5,3"; what each position means depends on datatype.
            Dim Values As String = GetQueryValue(context, "Values", "")
            Me.RenderGraph(context, DataType, ChartType, Format, Height, Width, ShowDataPointLabels, ShowXAxisLabels, ShowLegend, Values)

            ' A tick is 100 ns, so dividing by 10000 gives milliseconds: 2,500,000 ticks prints
            ' 250.
            Diagnostics.Debug.WriteLine("[" & DataType.ToString() & "] Total time: " & ((Now.Ticks - s.Ticks) / 10000).ToString() & " ms")

        End Sub

        ''' <summary>
        ''' Request(Name) searches the combined request collections: query string, form, cookies and
        ''' server variables. A missing or empty value returns DefaultValue, so "height=" behaves
        ''' like no height at all.
        ''' </summary>
        Function GetQueryValue(ByVal context As HttpContext, ByVal Name As String, ByVal DefaultValue As String) As String
            If (context.Request(Name) IsNot Nothing AndAlso context.Request(Name) <> String.Empty) Then
                Return context.Request(Name)
            End If

            Return DefaultValue
        End Function

        ''' <summary>
        ''' Returns the integer at a zero-based position in the comma list, or 0 when the list is
        ''' too short: with "7,4", index 1 gives 4 and index 2 gives 0. Each item reached must be an
        ''' integer string, because Convert.ToInt32 throws on text or an empty item. An empty Values
        ''' string splits into one empty item, so it throws too.
        ''' </summary>
        Function GetValue(ByVal Values As String, ByVal index As Integer) As Integer
            Dim Items As String() = Values.Split(",")
            If (Items.Length > index) Then
                Return Convert.ToInt32(Items(index))
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Application-wide cache shared by all requests; here it holds localized strings.
        ''' </summary>
        Function Cache() As System.Web.Caching.Cache
            Return HttpContext.Current.Cache
        End Function

        ''' <summary>
        ''' Uses the first language the browser sends, or the server's UI culture when the request
        ''' sends none. Returns DefaultValue when the lookup yields an empty string.
        ''' </summary>
        Function Localize(ByVal Key As String, ByVal DefaultValue As String) As String
            Dim Language As String = ""
            If (HttpContext.Current.Request.UserLanguages IsNot Nothing AndAlso HttpContext.Current.Request.UserLanguages.Length > 0) Then
                Language = HttpContext.Current.Request.UserLanguages(0)
            Else
                Language = Globalization.CultureInfo.CurrentUICulture.Name
            End If
            Dim ret As String = GetDashboardLocalizationString(Key, Language)
            Return IIf(ret = String.Empty, DefaultValue, ret).ToString()
        End Function


        ''' <summary>
        ''' Looks up one resource value for the base language, caching every entry of the resource
        ''' file on a miss. Example: language "de-DE" and key "PrintLabel" become language "de",
        ''' file Dashboard.aspx.de.resx and resource name "PrintLabel.Text". Returns an empty string
        ''' when neither the cache nor the file has the key.
        ''' </summary>
        Private Function GetDashboardLocalizationString(ByVal key As String, ByVal language As String) As String
            Dim ret As String = String.Empty

            Dim firstOne As Boolean = False

            ' Keeps only the part before the first hyphen, so region variants share one file.
            If (language.IndexOf("-"c) >= 0) Then
                language = Split(language, "-")(0)
            End If
            Dim dashboardResourceFilePath As String = System.IO.Path.Combine(HttpContext.Current.Server.MapPath("~\App_LocalResources"), "Dashboard.aspx." & language & ".resx")

            ' Falls back to English when no file exists for the language; the cache key below then
            ' uses "en" as well.
            If (Not System.IO.File.Exists(dashboardResourceFilePath)) Then
                language = "en"
                dashboardResourceFilePath = System.IO.Path.Combine(HttpContext.Current.Server.MapPath("~\App_LocalResources"), "Dashboard.aspx." & language & ".resx")
            End If

            ' A key with no dot, or only a leading dot, gets ".Text" appended: "ScanLabel" becomes
            ' "ScanLabel.Text", while "Foo.Tooltip" is left alone.
            If (key.IndexOf(".", StringComparison.Ordinal) < 1) Then
                key = key & ".Text"
            End If

            ' The key is the request path with slashes removed, then ".", the language, ":" and
            ' the key. For example, "/DashboardControls/_RenderSimpleGraph.ashx" with "de" gives
            ' "DashboardControls_RenderSimpleGraph.ashx.de:ScanLabel.Text". The fill loop below
            ' must build keys the same way or lookups never hit.
            Dim CacheKey As String = HttpContext.Current.Request.CurrentExecutionFilePath.Replace("/", "") & "." & language & ":" & key

            ' Entries carry no expiration and normal priority, so they can still be evicted under
            ' memory pressure; the file is then read again.
            Dim CachedValue As Object = Cache().Get(CacheKey)

            If (CachedValue IsNot Nothing) Then
                ret = CachedValue.ToString()
                firstOne = True
            ElseIf (System.IO.File.Exists(dashboardResourceFilePath)) Then

                Dim Document As New System.Xml.XmlDocument()
                ' Turns off resolution of external resources while the XML loads.
                Document.XmlResolver = Nothing
                Document.Load(dashboardResourceFilePath)

                ' Every data element with a value child is cached, not just the requested key, so
                ' later lookups for other keys in that language come from the cache. A key absent
                ' from the file is never cached, so the file is loaded again on each call for it.
                For Each Node As System.Xml.XmlNode In Document.SelectNodes("//root/data")
                    Dim Element As System.Xml.XmlElement = Node
                    Dim ValueNode As System.Xml.XmlNode = Element.SelectSingleNode("value")

                    If (ValueNode IsNot Nothing) Then
                        ' Cache.Add keeps an existing entry rather than replacing it, so a reload
                        ' leaves values that are already cached in place.
                        Cache().Add(HttpContext.Current.Request.CurrentExecutionFilePath.Replace("/", "") & "." & language & ":" & Element.GetAttribute("name"), ValueNode.InnerText, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Web.Caching.Cache.NoSlidingExpiration, Web.Caching.CacheItemPriority.Normal, Nothing)

                        ' Compared after the ".Text" normalisation; the resource name must match
                        ' exactly, case included.
                        If (Element.GetAttribute("name") = key) Then
                            ret = ValueNode.InnerText
                            firstOne = True
                        End If
                    End If
                    Element = Nothing
                Next
            End If

            Return ret
        End Function


        ''' <summary>
        ''' Builds the data list, styles the chart for the requested type and format, then writes
        ''' the chart image. When there are no points, it writes a plain grey image of the same size
        ''' instead. Points take x values 0, 1, 2 and so on, in list order.
        ''' </summary>
        Private Sub RenderGraph(ByVal context As HttpContext, ByVal DataType As DataTypes, ByVal ChartType As SeriesChartType, ByVal Format As String, ByVal Height As Integer, ByVal Width As Integer, ByVal ShowDataPointLabels As Boolean, ByVal ShowXAxisLabels As Boolean, ByVal ShowLegend As Boolean, ByVal Values As String)
            Dim chart As DataVisualization.Charting.Chart = New DataVisualization.Charting.Chart()
            Dim chartarea As DataVisualization.Charting.ChartArea = New DataVisualization.Charting.ChartArea("default")
            Dim series As DataVisualization.Charting.Series = New DataVisualization.Charting.Series("data")
            Dim max As Integer
            Dim dataPoint As DataVisualization.Charting.DataPoint
            Dim memoryStream As MemoryStream
            Dim data As New List(Of GraphNameValuePair)
            Dim Now As DateTime = DateAndTime.Now

            ' Each case fixes how many positions of Values are read and in which order: two for
            ' devices and pages, five for job counters, three for reporting types. Labels come
            ' from Localize, with the given fallback text.
            Select Case DataType
                Case DataTypes.DeviceCountSummary
                    ' Only this case sets explicit point colours; the other cases keep Transparent
                    ' and take palette colours.
                    data.Add(New GraphNameValuePair(Me.Localize("SharpHeading", "Sharp"), GetValue(Values, 0), System.Drawing.Color.Tomato))
                    data.Add(New GraphNameValuePair(Me.Localize("OEMHeading", "OEM"), GetValue(Values, 1), System.Drawing.Color.Gold))
                Case DataTypes.PagesSummary
                    data.Add(New GraphNameValuePair(Me.Localize("MonochomeHeading", "Mono"), GetValue(Values, 0)))
                    data.Add(New GraphNameValuePair(Me.Localize("ColorHeading", "Color"), GetValue(Values, 1)))
                Case DataTypes.JobCounterSummary
                    data.Add(New GraphNameValuePair(Me.Localize("PrintLabel", "Print"), GetValue(Values, 0)))
                    data.Add(New GraphNameValuePair(Me.Localize("CopyLabel", "Copy"), GetValue(Values, 1)))
                    data.Add(New GraphNameValuePair(Me.Localize("ScanLabel", "Scan"), GetValue(Values, 2)))
                    data.Add(New GraphNameValuePair(Me.Localize("DocFileLabel", "DocFile"), GetValue(Values, 3)))
                    data.Add(New GraphNameValuePair(Me.Localize("OtherLabel", "Other"), GetValue(Values, 4)))
                Case DataTypes.ReportingTypeSummary
                    data.Add(New GraphNameValuePair(Me.Localize("REDHeading", "RED"), GetValue(Values, 0)))
                    data.Add(New GraphNameValuePair(Me.Localize("AgentHeading", "Agent"), GetValue(Values, 1)))
                    data.Add(New GraphNameValuePair(Me.Localize("BothHeading", "RED + Agent"), GetValue(Values, 2)))
            End Select

            Diagnostics.Debug.WriteLine("[" & DataType.ToString() & "] Reading time: " & ((DateAndTime.Now.Ticks - Now.Ticks) / 10000).ToString() & " ms")
            ' Restarts the timer so the rendering time logged later excludes reading time.
            Now = DateAndTime.Now

            ' Unit(Integer) is a pixel measure, so width and height give the image size in pixels.
            chart.Width = New System.Web.UI.WebControls.Unit(Width)
            chart.Height = New System.Web.UI.WebControls.Unit(Height)
            chart.RenderType = Web.UI.DataVisualization.Charting.RenderType.BinaryStreaming
            chart.AntiAliasing = Web.UI.DataVisualization.Charting.AntiAliasingStyles.Graphics
            chartarea.AxisY.MajorGrid.Enabled = True
            chartarea.AxisX.MajorGrid.LineColor = Drawing.Color.FromArgb(100, 200, 200, 200)
            chartarea.AxisY.MajorGrid.LineColor = Drawing.Color.FromArgb(100, 200, 200, 200)
            chartarea.AxisY.MinorGrid.Enabled = True
            chartarea.AxisX.MinorGrid.LineColor = Drawing.Color.FromArgb(20, 200, 200, 200)
            chartarea.AxisY.MinorGrid.LineColor = Drawing.Color.FromArgb(20, 200, 200, 200)
            chart.Palette = ChartColorPalette.BrightPastel
            ' JPEG has no alpha channel, so jpg and tif get a white background while gif and png
            ' stay transparent.
            If (Format = "jpg") OrElse (Format = "tif") Then
                chart.BackColor = Drawing.Color.White
            Else
                chart.BackColor = Drawing.Color.Transparent
            End If

            chartarea.AxisX.TitleForeColor = Drawing.Color.White
            chartarea.AxisX.Enabled = DataVisualization.Charting.AxisEnabled.True
            chartarea.AxisX.LabelStyle.ForeColor = Drawing.Color.Black

            chartarea.AxisY.Enabled = DataVisualization.Charting.AxisEnabled.True
            chartarea.AxisY.TitleForeColor = Drawing.Color.White
            chartarea.AxisY.LabelStyle.ForeColor = Drawing.Color.Black
            series.ChartType = ChartType
            series.XAxisType = DataVisualization.Charting.AxisType.Primary
            series.YAxisType = DataVisualization.Charting.AxisType.Primary
            chartarea.AxisX.LineColor = Drawing.Color.Gray
            chartarea.AxisX.LineWidth = 4
            chartarea.AxisY.LineColor = Drawing.Color.Gray
            chartarea.AxisY.LineWidth = 4
            chartarea.AxisX.LabelStyle.Enabled = ShowXAxisLabels
            ' Value labels on the Y axis are off by default; only the Bar case turns them back on.
            chartarea.AxisY.LabelStyle.Enabled = False
            If (Format = "jpg") OrElse (Format = "tif") Then
                chartarea.BackColor = Drawing.Color.White
            Else
                chartarea.BackColor = Drawing.Color.Transparent
            End If

            Select Case ChartType
                Case Web.UI.DataVisualization.Charting.SeriesChartType.Line,
                    Web.UI.DataVisualization.Charting.SeriesChartType.Spline,
                    Web.UI.DataVisualization.Charting.SeriesChartType.StepLine,
                    Web.UI.DataVisualization.Charting.SeriesChartType.FastLine,
                    Web.UI.DataVisualization.Charting.SeriesChartType.Area,
                    Web.UI.DataVisualization.Charting.SeriesChartType.SplineArea
                    series.Color = Drawing.Color.FromArgb(220, 255, 234, 0)
                    series.BorderWidth = 2
                Case Web.UI.DataVisualization.Charting.SeriesChartType.Bar
                    ' In a Bar chart the categories run along the vertical axis. The category
                    ' labels are hidden here, and ShowXAxisLabels controls the value-axis labels
                    ' instead.
                    chartarea.AxisX.LabelStyle.Enabled = False
                    chartarea.AxisY.LabelStyle.Enabled = ShowXAxisLabels
                    chartarea.AxisX.LineWidth = 1
                    chartarea.AxisY.LineWidth = 1
                    series.Color = Drawing.Color.FromArgb(220, 255, 234, 0)
                    series.Palette = DataVisualization.Charting.ChartColorPalette.BrightPastel
                    If (ShowLegend) Then
                        ' Legends(0) is the legend just added, since the new chart starts with
                        ' none and each request adds at most one.
                        chart.Legends.Add("ColumnLegend")
                        chart.Legends(0).Enabled = True
                        chart.Legends(0).Docking = Docking.Right
                        chart.Legends(0).Alignment = Drawing.StringAlignment.Center
                        chart.Legends(0).LegendStyle = DataVisualization.Charting.LegendStyle.Column
                        chart.Legends(0).TableStyle = DataVisualization.Charting.LegendTableStyle.Tall
                    Else
                        ' Without a legend the names appear only as axis labels, so auto-fit is on
                        ' with no fit styles for bars; the Column case below word-wraps them
                        ' instead.
                        chartarea.AxisX.IsLabelAutoFit = True
                        chartarea.AxisX.TitleFont = New Drawing.Font("Arial", 6, Drawing.FontStyle.Regular, GraphicsUnit.Point)
                        chartarea.AxisX.LabelAutoFitStyle = DataVisualization.Charting.LabelAutoFitStyles.None
                    End If
                Case Web.UI.DataVisualization.Charting.SeriesChartType.Column
                    chartarea.AxisX.LineWidth = 1
                    chartarea.AxisY.LineWidth = 1
                    series.Color = Drawing.Color.FromArgb(220, 255, 234, 0)
                    series.Palette = DataVisualization.Charting.ChartColorPalette.BrightPastel
                    If (ShowLegend) Then
                        chart.Legends.Add("ColumnLegend")
                        chart.Legends(0).Enabled = True
                        chart.Legends(0).Docking = Docking.Right
                        chart.Legends(0).Alignment = Drawing.StringAlignment.Center
                        chart.Legends(0).LegendStyle = DataVisualization.Charting.LegendStyle.Column
                        chart.Legends(0).TableStyle = DataVisualization.Charting.LegendTableStyle.Tall
                    Else
                        chartarea.AxisX.IsLabelAutoFit = True
                        chartarea.AxisX.TitleFont = New Drawing.Font("Arial", 6, Drawing.FontStyle.Regular, GraphicsUnit.Point)
                        chartarea.AxisX.LabelAutoFitStyle = DataVisualization.Charting.LabelAutoFitStyles.WordWrap
                    End If
                Case Web.UI.DataVisualization.Charting.SeriesChartType.Pie
                    series.Font = New System.Drawing.Font("Arial", 8, Drawing.FontStyle.Regular, GraphicsUnit.Point)
                    If (ShowLegend) Then
                        chart.Legends.Add("PieLegend")
                        chart.Legends(0).Enabled = True
                        chart.Legends(0).Docking = Docking.Right
                        chart.Legends(0).Alignment = Drawing.StringAlignment.Center
                        chart.Legends(0).LegendStyle = DataVisualization.Charting.LegendStyle.Column
                        chart.Legends(0).TableStyle = DataVisualization.Charting.LegendTableStyle.Tall
                    End If
            End Select

            ' Turns each pair into a point: x is its index, y is its value, and its name is the
            ' legend text.
            For Each item As GraphNameValuePair In data
                dataPoint = New DataVisualization.Charting.DataPoint(series.Points.Count, item.Value)
                dataPoint.LegendText = item.Name
                dataPoint.LabelForeColor = Drawing.Color.Black
                ' Any colour other than the Transparent marker overrides the palette for this
                ' point only.
                If (item.Color <> System.Drawing.Color.Transparent) Then
                    dataPoint.Color = item.Color

                End If

                If (item.Value > max) Then
                    max = item.Value
                End If

                ' The name becomes the category label only when ShowXAxisLabels is set.
                If (ShowXAxisLabels) Then
                    dataPoint.AxisLabel = item.Name
                End If

                ' This flag sets label text only for Bar and Column; the empty Pie case and all
                ' other types leave the label unset.
                If (ShowDataPointLabels) Then
                    Select Case ChartType
                        Case DataVisualization.Charting.SeriesChartType.Pie
                        Case DataVisualization.Charting.SeriesChartType.Bar, DataVisualization.Charting.SeriesChartType.Column
                            dataPoint.Label = item.Name
                    End Select

                End If
                series.Points.Add(dataPoint)
            Next

            ' Every DataTypes case adds points, so this branch runs only when datatype parsed to a
            ' number outside 0 to 3 and no case matched.
            If (series.Points.Count = 0) Then
                ' The image matches the requested size, is filled light grey, and is encoded in
                ' the requested format with the same content types as the chart path.
                Dim bitmap As New Drawing.Bitmap(Width, Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
                Dim grafx As Drawing.Graphics = Drawing.Graphics.FromImage(bitmap)
                Dim brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(240, 240, 240))
                grafx.FillRectangle(brush, bitmap.GetBounds(Drawing.GraphicsUnit.Pixel))

                Select Case Format.ToLower()
                    Case "jpg"
                        context.Response.ContentType = "image/jpg"
                        bitmap.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Jpeg)
                    Case "tif"
                        context.Response.ContentType = "image/tiff"
                        bitmap.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Tiff)
                    Case "gif"
                        context.Response.ContentType = "image/gif"
                        bitmap.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Gif)
                    Case Else
                        context.Response.ContentType = "image/png"
                        bitmap.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Png)
                End Select

            Else
                ' The area and series are attached only here, after all styling and points are
                ' set.
                chart.ChartAreas.Add(chartarea)
                series.ChartArea = chartarea.Name
                chart.Series.Add(series)
                ' The chart is saved into this buffer first, then copied to the response in a
                ' single write.
                memoryStream = New MemoryStream()

                Select Case Format.ToLower()
                    Case "tif"
                        context.Response.ContentType = "image/tiff"
                        chart.SaveImage(memoryStream, Web.UI.DataVisualization.Charting.ChartImageFormat.Tiff)
                    Case "jpg"
                        ' Quality 100 with compression 0 asks the JPEG encoder for its
                        ' highest-quality output.
                        Dim qualityParam As New Imaging.EncoderParameter(Drawing.Imaging.Encoder.Quality, 100L)
                        Dim compressionParam As New Imaging.EncoderParameter(Drawing.Imaging.Encoder.Compression, 0L)
                        Dim jpgEncoderParams As Drawing.Imaging.EncoderParameters = New Drawing.Imaging.EncoderParameters(2)
                        Dim pngStream As New IO.MemoryStream()

                        jpgEncoderParams.Param(0) = qualityParam
                        jpgEncoderParams.Param(1) = compressionParam

                        Dim jpgCodec As Imaging.ImageCodecInfo = GetEncoder(Imaging.ImageFormat.Jpeg)

                        context.Response.ContentType = "image/jpg"
                        ' SaveImage takes no encoder settings. The chart is therefore saved as PNG
                        ' first, then re-encoded through Bitmap.Save with the parameters above.
                        chart.SaveImage(pngStream, Web.UI.DataVisualization.Charting.ChartImageFormat.Png)
                        Dim bmp As New Bitmap(pngStream)

                        bmp.Save(memoryStream, jpgCodec, jpgEncoderParams)

                        ' The bitmap and the intermediate stream are released here, since only
                        ' memoryStream is needed afterwards.
                        bmp.Dispose()
                        bmp = Nothing
                        pngStream.Close()
                    Case "gif"
                        context.Response.ContentType = "image/gif"
                        chart.SaveImage(memoryStream, Web.UI.DataVisualization.Charting.ChartImageFormat.Gif)
                    Case Else
                        context.Response.ContentType = "image/png"
                        chart.SaveImage(memoryStream, Web.UI.DataVisualization.Charting.ChartImageFormat.Png)
                End Select

                context.Response.OutputStream.Write(memoryStream.ToArray(), 0, Convert.ToInt32(memoryStream.Length))

                ' Measured from the restart after reading, so this covers styling, encoding and
                ' writing.
                Diagnostics.Debug.WriteLine("[" & DataType.ToString() & "] Rendering time: " & ((DateAndTime.Now.Ticks - Now.Ticks) / 10000).ToString() & " ms")
            End If
        End Sub

        ''' <summary>
        ''' Returns the first codec in the list whose FormatID equals the format's Guid, or Nothing
        ''' when none matches. RenderGraph passes the result straight to Bitmap.Save for JPEG
        ''' output.
        ''' </summary>
        Private Function GetEncoder(ByVal format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
            Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageDecoders()
            Dim codec As Imaging.ImageCodecInfo

            For Each codec In codecs
                If codec.FormatID = format.Guid Then
                    Return codec
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' True lets ASP.NET reuse one instance across requests. The class keeps no instance
        ''' fields, so requests share nothing through it.
        ''' </summary>
        Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

    End Class
End Namespace
