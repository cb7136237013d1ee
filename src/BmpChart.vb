Imports System.Drawing.Imaging

''' <summary>
''' Call Render() to (re)draw the chart to the ChartImage.
''' Set AxisLocked False or True to pause rendering while making changes.
''' This also prevents AxisLocked while manually changing a mouse bound via the mouse drag events. 
''' Set Default* prior to unlocking the Axis to set the desired axis view of the config.
''' </summary>
Public Class BmpChart
    Implements IAxChart

    ''' <summary>
    ''' When set, ChartImage is created and given its source only through Invoke on this dispatcher,
    ''' since WPF objects belong to the thread that made them.
    ''' </summary>
    Dim uidispatcher As Windows.Threading.Dispatcher

    ''' <summary>
    ''' THe main bitmap on top of the canvas
    ''' </summary>
    Dim fig As AxFigure

    ''' <summary>
    ''' Skips MouseMove events that arrive while a drag frame is still being drawn, including ones
    ''' pumped during the nested Invoke in chart_MouseMove.
    ''' </summary>
    Dim busyDrawingPlot As Boolean = False

#Region "Properties"

    Dim displayedserieslist As New List(Of AxSeries)
    Dim isdate As Boolean

    Private _serieslist As New List(Of AxSeries)
    ''' <summary>
    ''' Read-only view; series are added and removed only through the methods below.
    ''' </summary>
    Public ReadOnly Property SeriesList As ObjectModel.ReadOnlyCollection(Of AxSeries) Implements IAxChart.SeriesList
        Get
            Return _serieslist.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Where the chart is pasted to the UI. 
    ''' </summary>
    Private _ChartImage As Windows.Controls.Image
    Public ReadOnly Property ChartImage As Windows.Controls.Image
        Get
            Return _ChartImage
        End Get
    End Property

    ''' <summary>
    ''' These apply when AxisLocked is set and in ZoomCustom; NaN leaves an X limit to the data.
    ''' </summary>
    Public Property DefaultXminValue As Double = Double.NaN Implements IAxChart.DefaultXminValue
    Public Property DefaultXmaxValue As Double = Double.NaN Implements IAxChart.DefaultXmaxValue
    Public Property DefaultYminValue As Double = -1 Implements IAxChart.DefaultYminValue
    Public Property DefaultYmaxValue As Double = +1 Implements IAxChart.DefaultYmaxValue
    Public Property DefaultXminAuto As Boolean = False Implements IAxChart.DefaultXminAuto
    Public Property DefaultXmaxAuto As Boolean = False Implements IAxChart.DefaultXmaxAuto
    Public Property DefaultYminAuto As Boolean = False Implements IAxChart.DefaultYminAuto
    Public Property DefaultYmaxAuto As Boolean = False Implements IAxChart.DefaultYmaxAuto

    ''' <summary>
    ''' Blocks only the mouse handlers and switches AxisAuto to the Default* limits; Render never
    ''' checks it.
    ''' </summary>
    Public Property AxisLocked As Boolean = False Implements IAxChart.AxisLocked

    ''' <summary>
    ''' Stored on fig; SaveToFile draws with a separate figure that never receives the labels.
    ''' </summary>
    Public Property LabelY As String Implements IAxChart.LabelY
        Set(value As String)
            fig.LabelY = value
        End Set
        Get
            Return fig.LabelY
        End Get
    End Property
    Public Property LabelX As String Implements IAxChart.LabelX
        Set(value As String)
            fig.LabelX = value
        End Set
        Get
            Return fig.LabelX
        End Get
    End Property
    Public Property LabelTitle As String Implements IAxChart.LabelTitle
        Set(value As String)
            fig.LabelTitle = value
        End Set
        Get
            Return fig.LabelTitle
        End Get
    End Property

#End Region

    ''' <summary>
    ''' </summary>
    ''' <param name="ui_dispatcher">The dispatcher to use for rendering new images to the chart. Set Nothing if calling from the UI thread.</param>
    ''' <param name="blackchart">Switch colors in the chart generated from White-Black to Black-White</param>
    Public Sub New(ui_dispatcher As Windows.Threading.Dispatcher, timechart As Boolean, Optional blackchart As Boolean = False)

        uidispatcher = ui_dispatcher
        If uidispatcher IsNot Nothing Then
            uidispatcher.Invoke(
                Sub()
                    _ChartImage = New Windows.Controls.Image()
                End Sub
            )
        Else
            _ChartImage = New Windows.Controls.Image()
        End If
        isdate = timechart

        fig = New AxFigure(blackchart)

        ' Placeholder size so ChartImage has a source before layout; SizeChanged then resizes to
        ' the real size.
        Call fig.Resize(150, 150, isdate)
        Call Render(True)

        'connect events
        AddHandler ChartImage.MouseLeftButtonDown, AddressOf chart_MouseLeftButtonDown
        AddHandler ChartImage.MouseLeftButtonUp, AddressOf chart_MouseLeftButtonUp
        AddHandler ChartImage.MouseRightButtonDown, AddressOf chart_MouseRightButtonDown
        AddHandler ChartImage.MouseRightButtonUp, AddressOf chart_MouseRightButtonUp
        AddHandler ChartImage.MouseMove, AddressOf chart_MouseMove
        AddHandler ChartImage.MouseDown, AddressOf chart_MouseDown
        AddHandler ChartImage.SizeChanged, AddressOf chart_SizeChanged
    End Sub

#Region "Manipulate render image with events"

    Private Sub chart_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If AxisLocked Then Exit Sub

        Dim mousepos As Windows.Point
        ' Position relative to the image, in device-independent units.
        mousepos = e.GetPosition(sender)

        fig.MousePanStart(mousepos.X, mousepos.Y)

    End Sub

    Private Sub chart_MouseLeftButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If AxisLocked Then Exit Sub

        fig.MousePanEnd()

    End Sub

    Private Sub chart_MouseRightButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If AxisLocked Then Exit Sub

        Dim mousepos As Windows.Point
        mousepos = e.GetPosition(sender)

        fig.MouseZoomStart(mousepos.X, mousepos.Y)

    End Sub

    Private Sub chart_MouseRightButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If AxisLocked Then Exit Sub

        fig.MouseZoomEnd()

    End Sub

    Private Sub chart_MouseMove(sender As Object, e As Windows.Input.MouseEventArgs)
        If AxisLocked Then Exit Sub
        If fig.MouseIsDragging = False Then Exit Sub
        If busyDrawingPlot Then Exit Sub

        ' Set before rendering so any MouseMove delivered during the nested dispatcher wait below
        ' is skipped.
        busyDrawingPlot = True

        Dim mousepos As Windows.Point
        mousepos = e.GetPosition(sender)

        fig.MouseMove(mousepos.X, mousepos.Y)

        Render(True)

        'the image actually freezes with a Renderthread on in the middle if moving uninterrupted
        'this makes it seem as though the chart is sticky when moved, even though the thread seems as it should be running at idle(low) priority and only doing actual work if it has any ;-)
        'maybe the DoNothing is the problem, it should be fine as it just is a thread that Invokes to uithread once done with the actual rendering stuff

        System.Windows.Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                          End Sub))

        ' Cleared only after the Background-priority Invoke returns, which lets queued
        ' higher-priority work such as the image repaint run first.
        busyDrawingPlot = False
    End Sub

    Private Sub chart_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If AxisLocked Then Exit Sub

        ' AxisLocked is False here, so AxisAuto always fits all four limits to the data.
        If e.MiddleButton = Windows.Input.MouseButtonState.Pressed Then
            AxisAuto()
            Call Render(True)
        End If
    End Sub

    Private Sub chart_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs)
        ' CInt rounds the fractional WPF size to whole pixels.
        Call fig.Resize(CInt(ChartImage.ActualWidth), CInt(ChartImage.ActualHeight), isdate)
        Call Render(True)
    End Sub

#End Region

#Region "Add and remove series"

    ''' <summary>
    ''' Appends a new series to the iReplotChart
    ''' </summary>
    Public Sub AddSeries(series As AxSeries, main As Boolean, displayseries As Boolean) Implements IAxChart.AddSeries
        ' Nothing and duplicates are ignored, so each series is kept once.
        If series Is Nothing OrElse SeriesList.Contains(series) Then Exit Sub

        Call _serieslist.Add(series)

        ' Showing refits the axes and redraws; adding a hidden series does neither.
        If displayseries Then ShowSeries(series, main)
    End Sub

    ''' <summary>
    ''' Removes an series from the iReplotChart
    ''' </summary>
    Public Sub RemoveSeries(series As AxSeries) Implements IAxChart.RemoveSeries
        If series Is Nothing OrElse SeriesList.Contains(series) = False Then Exit Sub
        ' Hide first: HideSeries does nothing for a series no longer in SeriesList.
        HideSeries(series)
        _serieslist.Remove(series)
    End Sub

    ''' <summary>
    ''' Remove all available series
    ''' </summary>
    Public Sub ClearSeries() Implements IAxChart.ClearSeries
        displayedserieslist.Clear()
        _serieslist.Clear()
        ' With no displayed series, AxisAuto passes NaN for every limit not taken from the
        ' defaults.
        AxisAuto()
        Render(True)
    End Sub

    ''' <summary>
    ''' Draw certain series to the screen (augment the main chart)
    ''' </summary>
    Public Sub ShowSeries(series As AxSeries, main As Boolean) Implements IAxChart.ShowSeries
        If series Is Nothing OrElse SeriesList.Contains(series) = False OrElse displayedserieslist.Contains(series) Then Exit Sub

        ' Main series are drawn after the others.
        If main Then
            Call displayedserieslist.Add(series)
        Else
            displayedserieslist.Insert(0, series)
        End If
        ' Showing refits the axes; HideSeries leaves them as they are and redraws without the
        ' frame.
        AxisAuto()
        Call Render(True)
    End Sub

    ''' <summary>
    ''' Stop drawing certain series to the screen (remove part of main chart)
    ''' </summary>
    Public Sub HideSeries(series As AxSeries) Implements IAxChart.HideSeries
        If series Is Nothing OrElse SeriesList.Contains(series) = False OrElse displayedserieslist.Contains(series) = False Then Exit Sub
        displayedserieslist.Remove(series)
        Call Render(False)
    End Sub

#End Region

#Region "Axis zoom control"

    Public Sub ZoomTargetSeries(series As AxSeries) Implements IAxChart.ZoomTargetSeries
        ' Only a displayed series can be targeted; any other is ignored.
        If Not series Is Nothing AndAlso displayedserieslist.Contains(series) Then

            Dim x1 As Double = Double.NaN
            Dim x2 As Double = Double.NaN
            Dim y1 As Double = Double.NaN
            Dim y2 As Double = Double.NaN
            ' NaN seeds make this series alone define the bounds.
            GetMinMax(series, x1, x2, y1, y2)

            fig.AxisSet(x1, x2, y1, y2)
            fig.Zoom(Nothing, 0.9)
            Render(False)
        End If
    End Sub

    ''' <summary>
    ''' Unlike AxisAuto, this ignores AxisLocked and the Default* limits.
    ''' </summary>
    Public Sub ZoomAuto() Implements IAxChart.ZoomAuto

        Dim x1 As Double = Double.NaN
        Dim x2 As Double = Double.NaN
        Dim y1 As Double = Double.NaN
        Dim y2 As Double = Double.NaN
        For Each ser As AxSeries In displayedserieslist
            GetMinMax(ser, x1, x2, y1, y2)
        Next

        fig.AxisSet(x1, x2, y1, y2)
        fig.Zoom(Nothing, 0.9)

        Render(False)

    End Sub

    ''' <summary>
    ''' Shows the Default* limits as AxisAuto does while the axis is locked, whatever AxisLocked is.
    ''' </summary>
    Public Sub ZoomCustom() Implements IAxChart.ZoomCustom
        AxisAuto(Nothing, True)
        Render(False)
    End Sub

#End Region

#Region "Save to file"

    Public Sub SaveToFile(filename As String) Implements IAxChart.SaveToFile
        ' A separate figure, so the on-screen chart, its size and labels are untouched.
        Dim fig As AxFigure = New AxFigure(False)

        Call fig.Resize(123, 123, isdate)
        Call AxisAuto(fig)
        Call fig.FrameRedraw()

        For Each ser As AxSeries In displayedserieslist
            ' Fewer than two points cannot form a line, so such series are skipped.
            If ser Is Nothing OrElse ser.Points.Count <= 1 Then Continue For
            Call fig.DrawLines(ser.Points)
        Next

        Call fig.Save(filename)
    End Sub

#End Region

#Region "System functions: Automatic axis scaling, gathering bounds of data series and rendering everything to the chart image"

    ''' <summary>
    ''' Autofit the axis to the data.
    ''' </summary>
    ''' <param name="fig">The figure to fit; Nothing fits the on-screen one.</param>
    ''' <param name="locked">Take the Default* limits as when AxisLocked is set.</param>
    Private Sub AxisAuto(Optional fig As AxFigure = Nothing, Optional locked As Boolean = False)
        If fig Is Nothing Then fig = Me.fig
        Dim x1 As Double = Double.NaN
        Dim x2 As Double = Double.NaN
        Dim y1 As Double = Double.NaN
        Dim y2 As Double = Double.NaN
        For Each ser As AxSeries In displayedserieslist
            GetMinMax(ser, x1, x2, y1, y2)
        Next

        ' When locked, Y always takes DefaultYminValue and DefaultYmaxValue; DefaultYminAuto and
        ' DefaultYmaxAuto are never read here.
        If AxisLocked = False AndAlso Not locked Then
            'Autofit
            fig.AxisSet(x1, x2, y1, y2)
        Else 'lock axis to defaults wherever not set to auto-fit
            ' Or evaluates both sides; an Auto flag has the same effect as a NaN default.
            If Double.IsNaN(DefaultXminValue) = True Or DefaultXminAuto = True Then
                If Double.IsNaN(DefaultXmaxValue) = True Or DefaultXmaxAuto = True Then
                    'Fit to data, neither limit has been set or have default auto-fit
                    fig.AxisSet(x1, x2, DefaultYminValue, DefaultYmaxValue)
                Else
                    'Fit to data minimum, maximum is either default value or auto-fit default
                    fig.AxisSet(x1, DefaultXmaxValue, DefaultYminValue, DefaultYmaxValue)
                End If
            Else
                If Double.IsNaN(DefaultXmaxValue) = True Or DefaultXmaxAuto = True Then
                    'Fit to data maximum, minimum is either default value or auto-fit default
                    fig.AxisSet(DefaultXminValue, x2, DefaultYminValue, DefaultYmaxValue)
                Else
                    fig.AxisSet(DefaultXminValue, DefaultXmaxValue, DefaultYminValue, DefaultYmaxValue)
                End If
            End If
        End If
        ' Applied after every fit, including fixed defaults.
        fig.Zoom(Nothing, 0.9)
    End Sub

    ''' <summary>
    ''' Loop through each point in each series and find the minimum/maximum
    ''' </summary>
    Private Sub GetMinMax(series As AxSeries, ByRef x1 As Double, ByRef x2 As Double, ByRef y1 As Double, ByRef y2 As Double)
        ' NaN in an accumulator means unset: the first series with points seeds it, and later NaN
        ' values from a series never replace a number.
        If series Is Nothing Then Exit Sub

        ' Empty series leave the bounds unchanged.
        If series.Points.Count > 0 Then

            If Double.IsNaN(x1) Then
                x1 = series.XMin
            ElseIf Double.IsNaN(series.XMin) = False AndAlso series.XMin < x1 Then
                x1 = series.XMin
            End If

            If Double.IsNaN(x2) Then
                x2 = series.XMax
            ElseIf Double.IsNaN(series.XMax) = False AndAlso series.XMax > x2 Then
                x2 = series.XMax
            End If

            If Double.IsNaN(y1) Then
                y1 = series.YMin
            ElseIf Double.IsNaN(series.YMin) = False AndAlso series.YMin < y1 Then
                y1 = series.YMin
            End If

            If Double.IsNaN(y2) Then
                y2 = series.YMax
            ElseIf Double.IsNaN(series.YMax) = False AndAlso series.YMax > y2 Then
                y2 = series.YMax
            End If

        End If

    End Sub

    ''' <summary>
    ''' Represent all currently displayed data to the fixed iReplotChart.
    ''' </summary>
    ''' <remarks>requires an active iReplotChart and the displayed data only</remarks>
    Private Sub Render(redrawframe As Boolean)

        'Draw Frame
        If redrawframe Then
            ' True redraws the whole frame; False only clears the graph area before the series are
            ' drawn again.
            fig.FrameRedraw()
        Else
            fig.GraphClear()
        End If

        'Add on the graph data for each series
        For Each ser As AxSeries In displayedserieslist
            If ser Is Nothing OrElse ser.Points.Count <= 1 Then Continue For
            Call fig.DrawLines(ser.Points)
        Next

        'call render to chart
        Dim bmp = fig.Render
        ' Invoke waits for the UI thread to finish, so Render does not return before the image is
        ' shown.
        If uidispatcher IsNot Nothing Then
            'render bmp into window image on the uidispatcher thread
            uidispatcher.Invoke(
                Sub()
                    ' Convert the bitmap to a BitmapImage
                    Dim renderimage As Windows.Media.Imaging.BitmapImage = New Windows.Media.Imaging.BitmapImage()
                    Using memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
                        bmp.Save(memoryStream, ImageFormat.Bmp)
                        ' Save leaves the stream at its end, so rewind before decoding.
                        memoryStream.Position = 0

                        renderimage.BeginInit()
                        renderimage.StreamSource = memoryStream
                        ' OnLoad decodes during EndInit, so the stream can be disposed when Using
                        ' ends.
                        renderimage.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
                        renderimage.EndInit()
                    End Using

                    ' Freeze the BitmapImage To Make It Cross-Thread Accessible

                    renderimage.Freeze()

                    ' Display the BitmapImage in the WPF Image Control
                    ChartImage.Source = renderimage
                End Sub
            )
        Else
            ' If Nothing is chosen as dispatcher, don't call anything
            ' Convert the bitmap to a BitmapImage
            Dim renderimage As Windows.Media.Imaging.BitmapImage = New Windows.Media.Imaging.BitmapImage()
            Using memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
                bmp.Save(memoryStream, ImageFormat.Bmp)
                memoryStream.Position = 0

                renderimage.BeginInit()
                renderimage.StreamSource = memoryStream
                renderimage.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
                renderimage.EndInit()
            End Using

            ' Freeze the BitmapImage To Make It Cross-Thread Accessible

            renderimage.Freeze()

            ' Display the BitmapImage in the WPF Image Control
            ChartImage.Source = renderimage
        End If
    End Sub

#End Region

#Region "Dispose"
    ''' <summary>
    ''' Only detaches the handlers; fig and ChartImage.Source are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IAxChart.Dispose
        'disconnect events
        RemoveHandler ChartImage.MouseLeftButtonDown, AddressOf chart_MouseLeftButtonDown
        RemoveHandler ChartImage.MouseLeftButtonUp, AddressOf chart_MouseLeftButtonUp
        RemoveHandler ChartImage.MouseRightButtonDown, AddressOf chart_MouseRightButtonDown
        RemoveHandler ChartImage.MouseRightButtonUp, AddressOf chart_MouseRightButtonUp
        RemoveHandler ChartImage.MouseMove, AddressOf chart_MouseMove
        RemoveHandler ChartImage.MouseDown, AddressOf chart_MouseDown
        RemoveHandler ChartImage.SizeChanged, AddressOf chart_SizeChanged
    End Sub
#End Region

End Class
