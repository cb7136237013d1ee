' Wraps a WinForms DataVisualization Chart so that AxSeries objects can be added, shown, hidden
' and zoomed through IAxChart. Each shown AxSeries puts its CompressedSeries on the chart, and its
' NewData event drives re-zooming and redrawing. A placeholder "default" series with one point is
' kept on the chart whenever no other series holds points. All axis changes go through the private
' Zoom method, which remembers the last requested limits and skips repeats. The zoomedseries and
' customzoom fields record which zoom mode later data and visibility changes must keep.
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports System.IO

Public Class WinChart
    Implements IAxChart
    ''' <summary>
    ''' True after ZoomCustom; while set, showing or hiding a series does not reset the axes to
    ''' automatic limits. ZoomAuto and ZoomTargetSeries clear it; ClearSeries leaves it as is.
    ''' </summary>
    Private customzoom As Boolean = False
    ''' <summary>
    ''' Placeholder series with one point that keeps the chart drawable when no real series has
    ''' data; it is never added to _serieslist.
    ''' </summary>
    Private defaultseries As Series
    ''' <summary>
    ''' Series whose bounds the axes follow. ZoomTargetSeries sets it, and it is cleared when that
    ''' series is hidden and on ZoomAuto, ZoomCustom and ClearSeries.
    ''' </summary>
    Private zoomedseries As AxSeries
    Private _serieslist As New List(Of AxSeries)
    Public ReadOnly Property SeriesList As ReadOnlyCollection(Of AxSeries) Implements IAxChart.SeriesList
        Get
            ' Read-only wrapper over the live list, so callers see later additions but cannot
            ' change the list through it.
            Return _serieslist.AsReadOnly
        End Get
    End Property
    Private _Chart As Chart
    Public ReadOnly Property Chart As Chart
        Get
            Return _Chart
        End Get
    End Property
    ''' <summary>
    ''' Reference time, as an OLE Automation date, for ZoomCustom; the Default X values below are
    ''' minute offsets from it, taken when the instance is created.
    ''' </summary>
    Public Property DefaultXValue As Double = Now.ToOADate
    ''' <summary>
    ''' With these defaults and no Auto flags, ZoomCustom shows from 5 minutes before to 25 minutes
    ''' after DefaultXValue, with Y from -10 to 0.
    ''' </summary>
    Public Property DefaultXminValue As Double = -5 Implements IAxChart.DefaultXminValue
    Public Property DefaultXmaxValue As Double = 25 Implements IAxChart.DefaultXmaxValue
    Public Property DefaultYminValue As Double = -10 Implements IAxChart.DefaultYminValue
    Public Property DefaultYmaxValue As Double = 0 Implements IAxChart.DefaultYmaxValue
    Public Property DefaultXminAuto As Boolean = False Implements IAxChart.DefaultXminAuto
    Public Property DefaultXmaxAuto As Boolean = False Implements IAxChart.DefaultXmaxAuto
    Public Property DefaultYminAuto As Boolean = False Implements IAxChart.DefaultYminAuto
    Public Property DefaultYmaxAuto As Boolean = False Implements IAxChart.DefaultYmaxAuto
    Public Property AxisLocked As Boolean = False Implements IAxChart.AxisLocked
    Public Property LabelY As String Implements IAxChart.LabelY
        Get
            Return Chart.ChartAreas(0).AxisY.Title
        End Get
        Set(value As String)
            Chart.ChartAreas(0).AxisY.Title = value
        End Set
    End Property
    Public Property LabelX As String Implements IAxChart.LabelX
        Get
            Return Chart.ChartAreas(0).AxisX.Title
        End Get
        Set(value As String)
            Chart.ChartAreas(0).AxisX.Title = value
        End Set
    End Property
    Public Property LabelTitle As String Implements IAxChart.LabelTitle
        Get
            ' Returns an empty string when no title has been set.
            If Chart.Titles.Count = 0 Then Return ""
            Return Chart.Titles(0).Text
        End Get
        Set(value As String)
            ' Replaces any existing titles so the chart ends with exactly one title.
            Chart.Titles.Clear()
            Dim nt As New Title
            nt.Text = value
            Chart.Titles.Add(nt)
        End Set
    End Property
    Public Sub New(ui_dispatcher As System.Windows.Threading.Dispatcher, CapYMaxAt0 As Boolean)
        ' When a dispatcher is given, the Chart and default series are created synchronously on
        ' its thread through Invoke at Send priority; the rest of the setup then runs on the
        ' calling thread.
        If ui_dispatcher IsNot Nothing Then
            ui_dispatcher.Invoke(DispatcherPriority.Send, New System.Action(
                Sub()
                    defaultseries = New Series
                    _Chart = New Chart()
                End Sub))
        Else
            defaultseries = New Series
            _Chart = New Chart()
        End If

        'set default chart
        Me.capymax = CapYMaxAt0
        ' The single point at the current time lets the otherwise empty chart lay out its time
        ' axis.
        defaultseries.Points.AddXY(Now.ToOADate, 10)
        defaultseries.ChartType = SeriesChartType.Line
        defaultseries.XValueType = ChartValueType.Time
        defaultseries.BorderWidth = 4
        defaultseries.Name = "default"
        ' Every other member addresses the chart area by index 0, so this must be the first area
        ' added.
        Chart.ChartAreas.Add("ChartArea0")
        Chart.ChartAreas(0).AxisX.LabelStyle.Format = "HH:mm:ss"

        Chart.ChartAreas(0).AxisX.IntervalType = DateTimeIntervalType.Minutes
        ' NaN limits and interval let the chart compute them from the data.
        Chart.ChartAreas(0).AxisX.Minimum = Double.NaN
        Chart.ChartAreas(0).AxisX.Maximum = Double.NaN
        Chart.ChartAreas(0).AxisX.Interval = Double.NaN
        Chart.ChartAreas(0).AxisY.LabelStyle.Format = "0.0"
        ' With CapYMaxAt0 the Y axis tops out at 0 from the start; Zoom keeps that cap whenever
        ' the Y maximum is left automatic.
        If capymax Then
            Chart.ChartAreas(0).AxisY.Maximum = 0
        Else
            Chart.ChartAreas(0).AxisY.Maximum = Double.NaN
        End If
        Chart.ChartAreas(0).AxisY.Minimum = Double.NaN
        Chart.ChartAreas(0).AxisY.Interval = Double.NaN
        Chart.Series.Add(defaultseries)
    End Sub
    ''' <summary>
    ''' Handles NewData from every added AxSeries. Only the series followed through ZoomTargetSeries
    ''' triggers a re-zoom to its current bounds. If that series has no points, the chart falls back
    ''' to the blank layout when no series holds data. The chart is redrawn for every AxSeries
    ''' sender.
    ''' </summary>
    Private Sub SeriesNewData(sender As Object, e As EventArgs)
        If TypeOf sender Is AxSeries Then
            Dim input As AxSeries = sender
            If input Is zoomedseries Then
                If input.CompressedSeries.Points.Count > 0 Then
                    Me.Zoom(input.XMin, input.XMax, input.YMin, input.YMax, True)
                ElseIf Not TestIfBlankChart = 0 Then
                    Me.ApplyBlankChart()
                End If
            End If
            Chart.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Null, the default series and duplicates are ignored, so the NewData handler is attached at
    ''' most once per series. The series is tracked even when displayseries is False and can be
    ''' shown later with ShowSeries.
    ''' </summary>
    Public Sub AddSeries(series As AxSeries, main As Boolean, displayseries As Boolean) Implements IAxChart.AddSeries
        If series IsNot Nothing Then
            If series IsNot defaultseries Then
                If Not SeriesList.Contains(series) Then
                    AddHandler series.NewData, AddressOf SeriesNewData
                    _serieslist.Add(series)
                    If displayseries Then
                        ShowSeries(series, main)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hides before detaching so that the chart and zoom state are updated while the series is
    ''' still in the list, which HideSeries checks for.
    ''' </summary>
    Public Sub RemoveSeries(series As AxSeries) Implements IAxChart.RemoveSeries
        If series IsNot Nothing Then
            If series IsNot defaultseries Then
                If SeriesList.Contains(series) Then
                    HideSeries(series)
                    RemoveHandler series.NewData, AddressOf SeriesNewData
                    _serieslist.Remove(series)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only series already added through AddSeries are placed on the chart. A main series is
    ''' appended and drawn last, on top; otherwise it is inserted at index 0 and drawn beneath the
    ''' others. The blank-chart check runs for any non-null argument.
    ''' </summary>
    Public Sub ShowSeries(series As AxSeries, main As Boolean) Implements IAxChart.ShowSeries
        If series IsNot Nothing Then
            If SeriesList.Contains(series) Then
                If Not Chart.Series.Contains(series.CompressedSeries) Then
                    If main Then
                        Chart.Series.Add(series.CompressedSeries)
                    Else
                        Chart.Series.Insert(0, series.CompressedSeries)
                    End If
                End If
            End If
            If Not TestIfBlankChart() = 0 Then
                'BlankChart, add default point
                ApplyBlankChart()
            Else
                'Not blank chart, remove default point
                If Chart.Series.Contains(defaultseries) Then Chart.Series.Remove(defaultseries)

                'rezoom if the chart did not originally had a defined series (need to do this after the default series is removed
                If zoomedseries Is Nothing And Not customzoom Then
                    ' Reached only when no series is targeted and ZoomCustom is not active.
                    ZoomAuto()
                End If
            End If
        End If
    End Sub
    Public Sub HideSeries(series As AxSeries) Implements IAxChart.HideSeries
        If series IsNot Nothing Then
            If SeriesList.Contains(series) Then
                If Chart.Series.Contains(series.CompressedSeries) Then
                    Chart.Series.Remove(series.CompressedSeries)
                End If
            End If
            ' Hiding the targeted series ends target zoom, which lets the automatic re-zoom below
            ' run.
            If series Is zoomedseries Then zoomedseries = Nothing
            If Not TestIfBlankChart() = 0 Then
                'BlankChart, add default point
                ApplyBlankChart()
            Else
                'Not blank chart, remove default point
                If Chart.Series.Contains(defaultseries) Then Chart.Series.Remove(defaultseries)

                'rezoom if the chart did not originally had a defined series (need to do this after the default series is removed
                If zoomedseries Is Nothing And Not customzoom Then
                    ZoomAuto()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes every series, including the default one; ApplyBlankChart then adds the default
    ''' series back and resets the axes to automatic limits. customzoom is not changed.
    ''' </summary>
    Public Sub ClearSeries() Implements IAxChart.ClearSeries
        For Each series In SeriesList
            If series IsNot defaultseries Then
                RemoveHandler series.NewData, AddressOf SeriesNewData
            End If
        Next
        Chart.Series.Clear()
        _serieslist.Clear()
        zoomedseries = Nothing
        ApplyBlankChart()
    End Sub
    ''' <summary>
    ''' Returns 0 as soon as any chart series other than the default one has a point. Otherwise it
    ''' returns -1, including when the chart holds no series.
    ''' </summary>
    Private Function TestIfBlankChart() As Double
        For Each series In Chart.Series
            If series IsNot defaultseries Then
                If series.Points.Count > 0 Then Return 0
            End If
        Next
        Return -1
    End Function
    Private Sub ApplyBlankChart()
        If Not Chart.Series.Contains(defaultseries) Then Chart.Series.Add(defaultseries)
        ' All-NaN limits always pass Zoom's change check, because NaN never equals itself, so the
        ' axes are reset to automatic on every call.
        Me.Zoom(Double.NaN, Double.NaN, Double.NaN, Double.NaN, True)
    End Sub
    ''' <summary>
    ''' Limits from the last Zoom call; Zoom skips the axis updates when all four arguments equal
    ''' these.
    ''' </summary>
    Private last_x1 As Double = Double.NaN
    Private last_x2 As Double = Double.NaN
    Private last_y1 As Double = Double.NaN
    Private last_y2 As Double = Double.NaN
    ''' <summary>
    ''' Set from the constructor's CapYMaxAt0.
    ''' </summary>
    Private capymax As Boolean
    Public Sub ZoomTargetSeries(series As AxSeries) Implements IAxChart.ZoomTargetSeries
        If series IsNot Nothing Then
            If SeriesList.Contains(series) Then
                If Chart.Series.Contains(series.CompressedSeries) Then
                    zoomedseries = series
                    customzoom = False
                    ' An empty target still gets a fixed view. Zoom widens the equal X limits to
                    ' one minute starting now, and Y from -1 to 1 with automatic intervals becomes
                    ' -2 to 2 in steps of 1.
                    If zoomedseries.CompressedSeries.Points.Count > 0 Then
                        Zoom(zoomedseries.XMin, zoomedseries.XMax, zoomedseries.YMin, zoomedseries.YMax, True)
                    Else
                        Dim nowdate As Double = Now.ToOADate
                        Zoom(nowdate, nowdate, -1, 1, True)
                    End If
                End If
            End If
        End If
    End Sub
    Public Sub ZoomAuto() Implements IAxChart.ZoomAuto
        zoomedseries = Nothing
        customzoom = False
        Zoom(Double.NaN, Double.NaN, Double.NaN, Double.NaN, True)
    End Sub

    Public Sub ZoomCustom() Implements IAxChart.ZoomCustom
        zoomedseries = Nothing
        customzoom = True
        ' Each limit whose Auto flag is set stays NaN and is left to the chart; X limits are
        ' converted from minute offsets to OLE Automation dates.
        Dim defaultdate As DateTime = Date.FromOADate(DefaultXValue)
        Dim xmin As Double = Double.NaN
        Dim xmax As Double = Double.NaN
        Dim ymin As Double = Double.NaN
        Dim ymax As Double = Double.NaN
        If Not DefaultXminAuto Then xmin = defaultdate.AddMinutes(DefaultXminValue).ToOADate
        If Not DefaultXmaxAuto Then xmax = defaultdate.AddMinutes(DefaultXmaxValue).ToOADate
        If Not DefaultYminAuto Then ymin = DefaultYminValue
        If Not DefaultYmaxAuto Then ymax = DefaultYmaxValue
        ' With intervalauto False, fixed Y limits are used without padding. If either Y limit is
        ' NaN, Zoom takes its automatic branch instead.
        Zoom(xmin, xmax, ymin, ymax, False)
    End Sub
    ''' <summary>
    ''' Sets both axes from the given limits, where NaN means automatic. When intervalauto is True
    ''' and both Y limits are set, the Y range is padded and given a whole-number label step.
    ''' </summary>
    Private Sub Zoom(x1 As Double, x2 As Double, y1 As Double, y2 As Double, intervalauto As Boolean)
        Dim dozoom As Boolean = False
        If last_x1 <> x1 Then last_x1 = x1 : dozoom = True
        If last_x2 <> x2 Then last_x2 = x2 : dozoom = True
        If last_y1 <> y1 Then last_y1 = y1 : dozoom = True
        If last_y2 <> y2 Then last_y2 = y2 : dozoom = True
        If dozoom Then
            ' If only one Y limit is NaN, the other is still applied as given.
            If Double.IsNaN(y1) Or Double.IsNaN(y2) Then
                'no min max set, auto scaling
                If (capymax And Double.IsNaN(y2)) Then
                    Chart.ChartAreas(0).AxisY.Maximum = 0
                Else
                    Chart.ChartAreas(0).AxisY.Maximum = y2
                End If
                Chart.ChartAreas(0).AxisY.Minimum = y1
                Chart.ChartAreas(0).AxisY.Interval = Double.NaN
            Else
                If intervalauto Then
                    Dim deltaY As Double = y2 - y1
                    ' Ranges under 1 are padded by 0.5 on each side; for example, 2 to 2.4 becomes
                    ' 1.5 to 2.9.
                    If deltaY < 1 Then
                        Chart.ChartAreas(0).AxisY.Minimum = y1 - 0.5
                        Chart.ChartAreas(0).AxisY.Maximum = y2 + 0.5
                        Chart.ChartAreas(0).AxisY.Interval = Double.NaN
                    Else
                        ' Example: y1 = 3 and y2 = 40 give deltaY 37, labelstep 5 and labelint 8.
                        ' Maximum is then 45 and Minimum is 45 - 10 * 5 = -5, so the data fits
                        ' with room at both ends, labelled every 5.
                        Dim labelstep As Double = Math.Ceiling(deltaY / 8)
                        Dim labelint As Double = Math.Ceiling(deltaY / labelstep)

                        Chart.ChartAreas(0).AxisY.Maximum = Math.Ceiling(y2 + labelstep)
                        Chart.ChartAreas(0).AxisY.Minimum = Chart.ChartAreas(0).AxisY.Maximum - (labelint + 2) * labelstep
                        Chart.ChartAreas(0).AxisY.Interval = labelstep
                    End If
                Else
                    Chart.ChartAreas(0).AxisY.Minimum = y1
                    ' An empty or inverted fixed range is replaced by a span of 0.1 above the
                    ' minimum.
                    If y2 <= y1 Then
                        Chart.ChartAreas(0).AxisY.Maximum = y1 + 0.1
                    Else
                        Chart.ChartAreas(0).AxisY.Maximum = y2
                    End If
                    Chart.ChartAreas(0).AxisY.Interval = Double.NaN
                End If
            End If
            Chart.ChartAreas(0).AxisX.Minimum = x1
            ' Equal or inverted X limits become a one-minute span starting at x1.
            If x2 <= x1 Then
                If Double.IsNaN(x1) Then
                    Chart.ChartAreas(0).AxisX.Maximum = Now.AddMinutes(1).ToOADate
                Else
                    Chart.ChartAreas(0).AxisX.Maximum = System.DateTime.FromOADate(x1).AddMinutes(1).ToOADate
                End If
            Else
                Chart.ChartAreas(0).AxisX.Maximum = x2
            End If
            Chart.ChartAreas(0).AxisX.Interval = Double.NaN
        End If
    End Sub
    Public Sub SaveToFile(filename As String) Implements IAxChart.SaveToFile
        ' Always written as JPEG, whatever extension the file name has.
        Chart.SaveImage(filename, Drawing.Imaging.ImageFormat.Jpeg)
    End Sub
    Public Function CreateBitmapImage(Optional width As Double = 1200, Optional height As Double = 600) As System.Windows.Media.Imaging.BitmapImage
        Dim bmi As New System.Windows.Media.Imaging.BitmapImage
        Using ms As New MemoryStream
            ' Resizes the chart itself, so the new size stays in effect after the call.
            Chart.Width = width
            Chart.Height = height
            Chart.SaveImage(ms, ChartImageFormat.Bmp)
            ms.Position = 0
            bmi.BeginInit()
            ' OnLoad makes the bitmap read the whole stream during EndInit, so the bitmap stays
            ' usable after the Using block disposes the stream.
            bmi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bmi.StreamSource = ms
            bmi.EndInit()
        End Using
        Return bmi
    End Function
    Public Sub Dispose() Implements IAxChart.Dispose
        ' Detaches the NewData handlers and empties the chart through ClearSeries.
        ClearSeries()
    End Sub
End Class
