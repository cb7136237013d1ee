''' <summary>
''' Checks AxFigure by reading pixels back from its bitmap. RedLineFigure builds a 300 by 200 figure
''' on 0 to 10 with one red segment, and RedBounds finds the box of all pure red pixels. The tests
''' compare that box with pixels worked out from the figure's own axes, then repeat the check after
''' drags, AxisSet, Zoom and Save. Each test starts from a new figure because drags and AxisSet
''' change the axis ranges that the figure keeps.
''' </summary>
Public Class AxFigureTests

    ''' <summary>A 300 by 200 figure on 0..10 both ways, with a red line along y = 5 from x = 2 to 8.</summary>
    Private Shared Function RedLineFigure() As AxFigure
        Dim fig As New AxFigure(False)
        ' Resize has to come before AxisSet because it is the call that creates the axes. False
        ' makes X an Axis_Double.
        fig.Resize(300, 200, False)
        fig.AxisSet(0, 10, 0, 10)
        Redraw(fig)
        Return fig
    End Function

    Private Shared Sub Redraw(fig As AxFigure)
        ' FrameRedraw repaints the plot zone and wipes any lines already drawn. So this helper
        ' must run again after each change to the axes, and the lines are drawn after it.
        fig.FrameRedraw()
        fig.DrawLines({New AxPoint(2, 5), New AxPoint(8, 5, Color.Red)})
    End Sub

    Private Shared Function RedBounds(bmp As Bitmap) As Rectangle
        Dim xs As New List(Of Integer), ys As New List(Of Integer)
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                ' The colours are compared with ToArgb because a pixel read back from the bitmap
                ' never equals the named Color.Red under Color equality.
                If bmp.GetPixel(x, y).ToArgb = Color.Red.ToArgb Then xs.Add(x) : ys.Add(y)
            Next
        Next
        ' If the bitmap has no red pixel, Min on the empty list throws, which fails the test.
        Return Rectangle.FromLTRB(xs.Min, ys.Min, xs.Max, ys.Max)
    End Function

    <Fact>
    Sub LinesLandWhereTheAxesPutThemClippedToThePlotZone()
        Dim fig = RedLineFigure()
        ' This line is black from x 0 to 5 at y 2, then blue out to x 20. The blue part passes X
        ' Max 10, so the clip cuts it off at the plot border.
        fig.DrawLines({New AxPoint(0, 2), New AxPoint(5, 2), New AxPoint(20, 2, Color.Blue)})
        Dim bmp = fig.Render
        ' These lambdas use the same mapping as PixelOf, so the expected pixels come from the axes
        ' and are not fixed numbers.
        Dim x As Func(Of Double, Integer) = Function(u) fig.Plot.Left + fig.XAxis.GetPixel(u)
        Dim y As Func(Of Double, Integer) = Function(u) fig.Plot.Top + fig.YAxis.GetPixel(u)
        ' Both ends sit at y(5), so the red box is a single pixel tall.
        Assert.Equal(Rectangle.FromLTRB(x(2), y(5), x(8), y(5)), RedBounds(bmp))
        ' An empty Color draws in the foreground colour; the segment past Max stops at the border.
        Assert.Equal(Color.Black.ToArgb, bmp.GetPixel(x(2), y(2)).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(x(9), y(2)).ToArgb)
        ' Plot.Right + 3 falls in the right padding, outside the clip, so the pixel stays the
        ' white background.
        Assert.Equal(Color.White.ToArgb, bmp.GetPixel(fig.Plot.Right + 3, y(2)).ToArgb)
    End Sub

    <Fact>
    Sub PanDragMovesTheLinesAndZoomDragScalesThem()
        Dim fig = RedLineFigure()
        Dim before = RedBounds(fig.Render)
        ' MouseIsDragging is True only between the start call and the end call.
        fig.MousePanStart(100, 100)
        Assert.True(fig.MouseIsDragging)
        fig.MouseMove(130, 120)
        fig.MousePanEnd()
        Assert.False(fig.MouseIsDragging)
        Redraw(fig)
        Dim panned = RedBounds(fig.Render)
        ' A drag of (30, 20) pixels moves the lines by the same amount. The one pixel of slack
        ' allows for rounding.
        Assert.InRange(panned.X - before.X, 29, 31)
        Assert.InRange(panned.Y - before.Y, 19, 21)

        fig = RedLineFigure()
        fig.MouseZoomStart(100, 100)
        ' This is a zoom drag 40 pixels to the left with no vertical move.
        fig.MouseMove(60, 100)
        fig.MouseZoomEnd()
        Redraw(fig)
        ' Dragging left widens X about its centre, so the line shrinks in place.
        Dim zoomed = RedBounds(fig.Render)
        Assert.True(zoomed.Width < before.Width - 10)
        Assert.InRange(zoomed.X + zoomed.Width / 2 - (before.X + before.Width / 2), -1, 1)
        ' The drag had no Y movement, so the Y range is unchanged and the line stays on the same
        ' row.
        Assert.Equal(before.Y, zoomed.Y)
    End Sub

    <Fact>
    Sub AxisSetKeepsEachNaNLimitAndZoomScalesBothAxesAboutTheirCentres()
        Dim fig = RedLineFigure()
        fig.AxisSet(Double.NaN, 20, Double.NaN, Double.NaN)
        Assert.Equal({0.0, 20.0, 0.0, 10.0}, {fig.XAxis.Min, fig.XAxis.Max, fig.YAxis.Min, fig.YAxis.Max})
        fig.Zoom(Nothing, 0.5)
        ' Factor 0.5 doubles each span about its centre. X 0 to 20 (centre 10, span 20) becomes
        ' -10 to 30, and Y 0 to 10 becomes -5 to 15.
        Assert.Equal({-10.0, 30.0, -5.0, 15.0}, {fig.XAxis.Min, fig.XAxis.Max, fig.YAxis.Min, fig.YAxis.Max})
    End Sub

    <Fact>
    Sub SaveWritesAnImageThatReadsBack()
        Dim fig = RedLineFigure()
        Dim file = IO.Path.GetTempFileName
        fig.Save(file)
        ' The Using block releases the loaded image before the file is deleted, because GDI+ keeps
        ' the file locked while the Bitmap is alive.
        Using img As New Bitmap(file)
            Assert.Equal(New Size(300, 200), img.Size)
            Assert.Equal(RedBounds(fig.Render), RedBounds(img))
        End Using
        IO.File.Delete(file)
    End Sub

End Class
