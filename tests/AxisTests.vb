''' <summary>
''' Checks the axis classes on their own: where main and secondary ticks fall and how they are
''' labelled, the inverted mapping, and the time labels of a date axis built through AxFigure.
''' </summary>
Public Class AxisTests

    <Fact>
    Sub TicksFallOnRoundStepsAtTheirPixels()
        Dim ax As New Axis_Double(0, 10, False, 100)
        ' A range of 10 over 100 pixels gives main ticks every 2.5, which is 25 pixels apart.
        Assert.Equal({"0", "2.5", "5", "7.5", "10"}, ax.TicksMain.Select(Function(t) t.Label))
        Assert.Equal({0, 25, 50, 75, 100}, ax.TicksMain.Select(Function(t) t.PosPixel))
        ' Secondary ticks step by 1 from 0 to 10 inclusive, which makes eleven.
        Assert.Equal(11, ax.TicksSec.Length)
        ' The OADate axis also adds each step once, though ten pixels snap to it.
        Dim oa As New Axis_OADate(0, 1000, False, 100)
        ' The result is nine ticks at pixels 10 to 90, with neither end of the axis among them.
        Assert.Equal(Enumerable.Range(1, 9).Select(Function(i) i * 10), oa.TicksSec.Select(Function(t) t.PosPixel))
    End Sub

    <Fact>
    Sub InvertedAxisPutsMinAtTheFarEnd()
        Dim ax As New Axis_Double(0, 10, True, 100)
        ' An inverted axis maps Min to the last pixel and Max to pixel 0, which is how Y grows
        ' upward on screen.
        Assert.Equal(100, ax.GetPixel(0))
        Assert.Equal(0, ax.GetPixel(10))
        Assert.Equal({100, 75, 50, 25, 0}, ax.TicksMain.Select(Function(t) t.PosPixel))
    End Sub

    <Fact>
    Sub DateAxisLabelsItsTicksAsTimes()
        Dim fig As New AxFigure(False)
        fig.Resize(400, 300, True)
        Dim t0 As Long = New Date(2026, 1, 1, 12, 0, 0).Ticks
        fig.AxisSet(t0, t0 + TimeSpan.TicksPerHour, Double.NaN, Double.NaN)
        Assert.NotEmpty(fig.XAxis.TicksMain)
        ' Over one hour, every main tick label is a bare time of day.
        Assert.All(fig.XAxis.TicksMain, Sub(t) Assert.Matches("^1[23]:\d\d:\d\d$", t.Label))
        ' Over a day the month and day come first.
        fig.AxisSet(t0, t0 + TimeSpan.TicksPerDay * 3, Double.NaN, Double.NaN)
        Assert.All(fig.XAxis.TicksMain, Sub(t) Assert.Matches("^01/0[1-4] \d\d:\d\d:\d\d$", t.Label))
        ' A Tick_OADate takes an OADate value, and its label shows the time of that value.
        Assert.Equal("12:00:00", New Tick_OADate(New Date(t0).ToOADate, 0, 1).Label)
    End Sub

End Class
