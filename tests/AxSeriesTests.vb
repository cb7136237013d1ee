''' <summary>
''' Checks AxSeries after each AddPoint: the X and Y bounds, the NewData event, and how
''' CompressedSeries drops the inner points of runs of equal Y.
''' </summary>
Public Class AxSeriesTests

    <Fact>
    Sub BoundsFollowThePointsAndEachPointRaisesNewData()
        Dim s As New AxSeries
        Dim senders As New List(Of Object)
        AddHandler s.NewData, Sub(sender, e) senders.Add(sender)
        Assert.True({s.XMin, s.XMax, s.YMin, s.YMax}.All(Function(v) Double.IsNaN(v)))
        s.AddPoint(New AxPoint(3, -1))
        s.AddPoint(New AxPoint(1, 4))
        s.AddPoint(New AxPoint(2, 0))
        ' The points arrive out of order (X 3, 1, 2), so the bounds are true minima and maxima,
        ' while Points keeps the order they were added in.
        Assert.Equal({1.0, 3.0, -1.0, 4.0}, {s.XMin, s.XMax, s.YMin, s.YMax})
        Assert.Equal({3.0, 1.0, 2.0}, s.Points.Select(Function(p) p.X))
        Assert.Equal({s, s, s}, senders)
    End Sub

    <Fact>
    Sub CompressedSeriesCutsEachRunOfEqualYToItsEnds()
        Dim s As New AxSeries
        ' X runs from 1 to 7. Adding the third 5 removes point 2 and adding the fourth removes
        ' point 3, so the run keeps only X 1 and 4. The run 6, 6 has just two points and keeps
        ' both.
        For Each y In {5, 5, 5, 5, 6, 6, 5}
            s.AddPoint(New AxPoint(s.Points.Count + 1, y))
        Next
        Assert.Equal({1.0, 4.0, 5.0, 6.0, 7.0}, s.CompressedSeries.Points.Select(Function(p) p.XValue))
        Assert.Equal({5.0, 5.0, 6.0, 6.0, 5.0}, s.CompressedSeries.Points.Select(Function(p) p.YValues(0)))
    End Sub

End Class
