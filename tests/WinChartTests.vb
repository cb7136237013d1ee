Imports System.Drawing.Imaging
Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' Checks WinChart through the state of its chart control: the order of Chart.Series, the
''' placeholder series named "default", and the limits that zoom modes and the zoom target set on
''' ChartAreas(0). The helpers build series with points one minute apart from t0 and show and target
''' them. AssertNotFollowed adds a point and checks that AxisX.Minimum stays NaN, meaning no target
''' zoom picked the point up.
''' </summary>
Public Class WinChartTests

    Private Shared ReadOnly t0 As Date = New Date(2026, 3, 1, 12, 0, 0)

    ''' <summary>A series with the given Y values, one a minute from t0.</summary>
    Private Shared Function NewSeries(ParamArray ys As Double()) As AxSeries
        Dim s As New AxSeries
        For Each y In ys
            ' X is an OADate, so the index of each point is its offset in minutes from t0.
            s.AddPoint(New AxPoint(t0.AddMinutes(s.Points.Count).ToOADate, y))
        Next
        Return s
    End Function

    ''' <summary>A new series shown on the chart and targeted by its zoom.</summary>
    Private Shared Function ShowTargeted(wc As WinChart, ParamArray ys As Double()) As AxSeries
        Dim s = NewSeries(ys)
        wc.AddSeries(s, True, True)
        wc.ZoomTargetSeries(s)
        Return s
    End Function

    ''' <summary>A point ten minutes after t0 in a series the chart must not follow.</summary>
    Private Shared Sub AssertNotFollowed(wc As WinChart, s As AxSeries)
        ' This only proves anything if the X limits are NaN beforehand, because a followed target
        ' would set them.
        s.AddPoint(New AxPoint(t0.AddMinutes(10).ToOADate, 30))
        Assert.True(Double.IsNaN(wc.Chart.ChartAreas(0).AxisX.Minimum))
    End Sub

    Private Shared Function Names(wc As WinChart) As String()
        Return wc.Chart.Series.Select(Function(s) s.Name).ToArray
    End Function

    Private Shared Function Limits(ax As Axis) As Double()
        Return {ax.Minimum, ax.Maximum, ax.Interval}
    End Function

    <Fact>
    Sub ShownMainSeriesIsDrawnLastAndThePlaceholderGoesOnceAShownSeriesHasPoints()
        Dim wc As New WinChart(Nothing, False)
        Dim empty As New AxSeries, main = NewSeries(1, 2), other = NewSeries(3, 4)
        wc.AddSeries(empty, True, True)
        ' Showing a series with no points leaves the placeholder first, with the empty series
        ' drawn after it.
        Assert.Equal("default", wc.Chart.Series(0).Name)
        Assert.Same(empty.CompressedSeries, wc.Chart.Series(1))
        wc.AddSeries(main, True, True)
        wc.AddSeries(other, False, True)
        ' Once a shown series has points, the placeholder is gone. A series added with the second
        ' flag False is drawn before the others, and the True one goes last.
        Assert.Equal({other.CompressedSeries, empty.CompressedSeries, main.CompressedSeries}, wc.Chart.Series)
        ' SeriesList keeps the order of adding, whatever the drawing order is.
        Assert.Equal({empty, main, other}, wc.SeriesList)
    End Sub

    <Fact>
    Sub ThePlaceholderComesBackWhenNothingWithPointsIsShown()
        Dim wc As New WinChart(Nothing, False)
        Dim a = NewSeries(1, 2), b = NewSeries(3, 4)
        wc.AddSeries(a, True, True)
        wc.AddSeries(b, True, True)
        wc.ZoomTargetSeries(b)
        wc.HideSeries(a)
        ' A hidden series leaves Chart.Series but stays in SeriesList.
        Assert.Equal({b.CompressedSeries}, wc.Chart.Series)
        ' Hiding the target drops it, so its new points no longer zoom the chart.
        wc.HideSeries(b)
        AssertNotFollowed(wc, b)
        wc.RemoveSeries(b)
        ' Neither remaining series is shown, so the placeholder returns. RemoveSeries also drops b
        ' from SeriesList.
        Assert.Equal({"default"}, Names(wc))
        Assert.Equal({a}, wc.SeriesList)
    End Sub

    <Fact>
    Sub ClearSeriesAndDisposeLeaveOnlyThePlaceholder()
        Dim wc As New WinChart(Nothing, False)
        Dim target = ShowTargeted(wc, 1, 2)
        wc.ClearSeries()
        ' ClearSeries empties SeriesList and also forgets the zoom target.
        Assert.Empty(wc.SeriesList)
        Assert.Equal({"default"}, Names(wc))
        ' Added again, the cleared target no longer zooms the chart.
        wc.AddSeries(target, True, True)
        AssertNotFollowed(wc, target)
        wc.Dispose()
        ' Dispose leaves the same state as ClearSeries.
        Assert.Empty(wc.SeriesList)
        Assert.Equal({"default"}, Names(wc))
    End Sub

    <Fact>
    Sub ZoomTargetSeriesFitsThatSeriesAndFollowsItsNewPoints()
        Dim wc As New WinChart(Nothing, False)
        wc.AddSeries(NewSeries(-50, 50, 0), True, True)
        Dim target = ShowTargeted(wc, 2, 20)
        Dim area = wc.Chart.ChartAreas(0)
        ' X fits the target exactly, ignoring the other series' -50 to 50, and Interval stays NaN.
        Assert.Equal({target.XMin, target.XMax, Double.NaN}, Limits(area.AxisX))
        ' Span 18: a label step of 3 from ceil(20 + 3) = 23 down eight steps.
        Assert.Equal({-1.0, 23.0, 3.0}, Limits(area.AxisY))
        target.AddPoint(New AxPoint(t0.AddMinutes(10).ToOADate, 30))
        ' A point added to the target moves X Max to it and refits Y, here with a step of 4.
        Assert.Equal(t0.AddMinutes(10).ToOADate, area.AxisX.Maximum)
        Assert.Equal({-2.0, 34.0, 4.0}, Limits(area.AxisY))
    End Sub

    <Fact>
    Sub AFlatTargetIsPaddedToASpanOfOneAndAMinute()
        Dim wc As New WinChart(Nothing, False)
        ShowTargeted(wc, 1, 1.25)
        ' Y 1 to 1.25 becomes 0.5 to 1.75, with no Interval.
        Assert.Equal({0.5, 1.75, Double.NaN}, Limits(wc.Chart.ChartAreas(0).AxisY))
        ShowTargeted(wc, 7)
        ' A single point has no X span, so X runs from t0 to one minute after it.
        Assert.Equal({t0.ToOADate, t0.AddMinutes(1).ToOADate, Double.NaN}, Limits(wc.Chart.ChartAreas(0).AxisX))
    End Sub

    <Fact>
    Sub ZoomAutoLeavesEveryLimitToTheChartAndStopsFollowingTheTarget()
        Dim wc As New WinChart(Nothing, False)
        Dim target = ShowTargeted(wc, 2, 20)
        wc.ZoomAuto()
        AssertNotFollowed(wc, target)
        Dim area = wc.Chart.ChartAreas(0)
        ' ZoomAuto sets every Minimum, Maximum and Interval to NaN.
        Assert.All(Limits(area.AxisX).Concat(Limits(area.AxisY)), Sub(v) Assert.True(Double.IsNaN(v)))
        ' With CapYMaxAt0 the top of Y stays at 0.
        Dim capped As New WinChart(Nothing, True)
        capped.ZoomAuto()
        Assert.Equal({Double.NaN, 0.0, Double.NaN}, Limits(capped.Chart.ChartAreas(0).AxisY))
    End Sub

    <Fact>
    Sub ZoomCustomShowsTheDefaultLimitsAsMinutesFromDefaultXValue()
        Dim wc As New WinChart(Nothing, False) With {.DefaultXValue = t0.ToOADate, .DefaultYminValue = -7, .DefaultYmaxValue = 1.3}
        wc.ZoomCustom()
        Dim area = wc.Chart.ChartAreas(0)
        ' ZoomCustom sets X from 5 minutes before DefaultXValue to 25 minutes after it.
        Assert.Equal({t0.AddMinutes(-5).ToOADate, t0.AddMinutes(25).ToOADate, Double.NaN}, Limits(area.AxisX))
        Assert.Equal({-7.0, 1.3, Double.NaN}, Limits(area.AxisY))
        ' Showing a series keeps the custom view.
        wc.AddSeries(NewSeries(100, 200), True, True)
        Assert.Equal(-7.0, area.AxisY.Minimum)
        ' Equal Y limits get 0.1 between them; an Auto flag leaves its limit to the chart.
        wc.DefaultYmaxValue = -7
        wc.ZoomCustom()
        ' The maximum is rounded because -7 + 0.1 is not exact in floating point.
        Assert.Equal({-7.0, -6.9}, {area.AxisY.Minimum, Math.Round(area.AxisY.Maximum, 9)})
        wc.DefaultXmaxAuto = True
        wc.DefaultYminAuto = True
        wc.ZoomCustom()
        Assert.Equal({t0.AddMinutes(-5).ToOADate, Double.NaN}, {area.AxisX.Minimum, area.AxisX.Maximum})
        Assert.Equal({Double.NaN, -7.0}, {area.AxisY.Minimum, area.AxisY.Maximum})
    End Sub

    <Fact>
    Sub LabelsGoToTheAxesAndASingleTitle()
        Dim wc As New WinChart(Nothing, False)
        Assert.Equal("", wc.LabelTitle)
        wc.LabelX = "time"
        wc.LabelY = "volts"
        wc.LabelTitle = "first"
        wc.LabelTitle = "second"
        Assert.Equal({"time", "volts", "second"}, {wc.LabelX, wc.LabelY, wc.LabelTitle})
        Assert.Equal("time", wc.Chart.ChartAreas(0).AxisX.Title)
        ' Setting LabelTitle again replaces the one title instead of adding another.
        Assert.Equal(1, wc.Chart.Titles.Count)
    End Sub

    <Fact>
    Sub SaveToFileWritesAJpegShowingTheLines()
        Dim wc As New WinChart(Nothing, False)
        wc.AddSeries(NewSeries(1, 5, 2, 8), True, True)
        Dim file = IO.Path.GetTempFileName
        wc.SaveToFile(file)
        Using img As New Bitmap(file)
            Assert.Equal(ImageFormat.Jpeg, img.RawFormat)
            ' The control was never sized, so the image has the control's default 300 by 300.
            Assert.Equal(New Size(300, 300), img.Size)
            ' The first line is red.
            Dim red = 0
            For x As Integer = 0 To img.Width - 1
                For y As Integer = 0 To img.Height - 1
                    Dim c = img.GetPixel(x, y)
                    ' The loose thresholds and the wide range allow for JPEG blurring the line's
                    ' colour.
                    If c.R > 150 AndAlso c.G < 100 AndAlso c.B < 100 Then red += 1
                Next
            Next
            Assert.InRange(red, 100, 5000)
        End Using
        IO.File.Delete(file)
    End Sub

End Class
