''' <summary>
''' Turns a mouse drag into new axis limits for a plot with date-tick x values. The constructor
''' snapshots both axes and the press position. Each Pan or Zoom call then recomputes X1, X2, Y1 and
''' Y2 from that snapshot, not from earlier results, so calls can repeat in any order. X limits are
''' rounded to Long.
''' </summary>
Friend Class MouseAxis_DateTick
    Implements IMouseAxis

    Private XAxStart As Axis_DateTick
    Private YAxStart As Axis_Double
    Private XMouseStart, YMouseStart As Integer
    Friend ReadOnly Property X1 As Double Implements IMouseAxis.X1
    Friend ReadOnly Property X2 As Double Implements IMouseAxis.X2
    Friend ReadOnly Property Y1 As Double Implements IMouseAxis.Y1
    Friend ReadOnly Property Y2 As Double Implements IMouseAxis.Y2

    Friend Sub New(xAxis As IAxis, yAxis As Axis_Double, mouseX As Integer, mouseY As Integer)
        XAxStart = New Axis_DateTick(CLng(xAxis.Min), CLng(xAxis.Max), xAxis.Inverted, xAxis.PxSize)
        YAxStart = New Axis_Double(yAxis.Min, yAxis.Max, yAxis.Inverted, yAxis.PxSize)
        XMouseStart = mouseX
        YMouseStart = mouseY
        ' Gives the four limits values before any mouse move.
        Pan(0, 0)
    End Sub
    Friend Sub Pan(xMouseNow As Integer, yMouseNow As Integer)
        ' Dragging right lowers the x limits, and dragging down raises the y limits.
        Dim dx = XMouseStart - xMouseNow
        Dim dy = yMouseNow - YMouseStart
        _X1 = CLng(XAxStart.Min + dx * XAxStart.UnitsPerPx)
        _X2 = CLng(XAxStart.Max + dx * XAxStart.UnitsPerPx)
        _Y1 = YAxStart.Min + dy * YAxStart.UnitsPerPx
        _Y2 = YAxStart.Max + dy * YAxStart.UnitsPerPx
    End Sub
    Private Sub Pan1(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Pan
        Pan(xMouseNow, yMouseNow)
    End Sub
    Friend Sub Zoom(xMouseNow As Integer, yMouseNow As Integer)
        Dim dx = (xMouseNow - XMouseStart) * XAxStart.UnitsPerPx
        Dim dy = (YMouseStart - yMouseNow) * YAxStart.UnitsPerPx
        ' Position lies between -1 and 1, so the span is divided by a factor from 0.1 to 10. For
        ' example, Span 1000 and a drag worth 1000 units give 0.5 and a span near 316, kept around
        ' the starting center.
        Dim PositionX = dx / (Math.Abs(dx) + XAxStart.Span)
        Dim PositionY = dy / (Math.Abs(dy) + YAxStart.Span)
        Dim xSpanZoomed = CLng(XAxStart.Span / (10 ^ PositionX))
        Dim ySpanZoomed = YAxStart.Span / (10 ^ PositionY)
        Dim xCenter As Long = XAxStart.Center
        Dim yCenter = YAxStart.Center
        _X1 = CLng(xCenter - xSpanZoomed / 2)
        _X2 = CLng(xCenter + xSpanZoomed / 2)
        _Y1 = yCenter - ySpanZoomed / 2
        _Y2 = yCenter + ySpanZoomed / 2
    End Sub
    Private Sub Zoom1(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Zoom
        Zoom(xMouseNow, yMouseNow)
    End Sub
End Class
