Public Class AxisTests

    <Fact>
    Sub TicksFallOnRoundStepsAtTheirPixels()
        Dim ax As New Axis_Double(0, 10, False, 100)
        Assert.Equal({"0", "2.5", "5", "7.5", "10"}, ax.TicksMain.Select(Function(t) t.Label))
        Assert.Equal({0, 25, 50, 75, 100}, ax.TicksMain.Select(Function(t) t.PosPixel))
        Assert.Equal(11, ax.TicksSec.Length)
    End Sub

    <Fact>
    Sub InvertedAxisPutsMinAtTheFarEnd()
        Dim ax As New Axis_Double(0, 10, True, 100)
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
        Assert.All(fig.XAxis.TicksMain, Sub(t) Assert.Matches("^1[23]:\d\d:\d\d$", t.Label))
        ' Over a day the month and day come first.
        fig.AxisSet(t0, t0 + TimeSpan.TicksPerDay * 3, Double.NaN, Double.NaN)
        Assert.All(fig.XAxis.TicksMain, Sub(t) Assert.Matches("^01/0[1-4] \d\d:\d\d:\d\d$", t.Label))
    End Sub

End Class
