''' <summary>
''' Turns a mouse drag into new Double axis limits. The constructor copies both axes and the press
''' position, and Pan or Zoom recompute X1, X2, Y1 and Y2 from that fixed copy each time, so
''' repeated calls during one drag never compound. The private Pan1 and Zoom1 only expose the same
''' methods through IMouseAxis.
''' </summary>
Friend Class MouseAxis_Double
    Implements IMouseAxis

    Private XAxStart, YAxStart As Axis_Double
    Private XMouseStart, YMouseStart As Integer
    Friend ReadOnly Property X1 As Double Implements IMouseAxis.X1
    Friend ReadOnly Property X2 As Double Implements IMouseAxis.X2
    Friend ReadOnly Property Y1 As Double Implements IMouseAxis.Y1
    Friend ReadOnly Property Y2 As Double Implements IMouseAxis.Y2

    Friend Sub New(xAxis As IAxis, yAxis As Axis_Double, mouseX As Integer, mouseY As Integer)
        XAxStart = New Axis_Double(xAxis.Min, xAxis.Max, xAxis.Inverted, xAxis.PxSize)
        YAxStart = New Axis_Double(yAxis.Min, yAxis.Max, yAxis.Inverted, yAxis.PxSize)
        XMouseStart = mouseX
        YMouseStart = mouseY
        ' Gives the four limits values before any mouse move.
        Pan(0, 0)
    End Sub
    Friend Sub Pan(xMouseNow As Integer, yMouseNow As Integer)
        Dim dx = XMouseStart - xMouseNow
        Dim dy = yMouseNow - YMouseStart
        ' For example, UnitsPerPx 2 and a 10-pixel drag to the left (dx 10) shift both x limits up
        ' by 20 and keep the span.
        _X1 = XAxStart.Min + dx * XAxStart.UnitsPerPx
        _X2 = XAxStart.Max + dx * XAxStart.UnitsPerPx
        _Y1 = YAxStart.Min + dy * YAxStart.UnitsPerPx
        _Y2 = YAxStart.Max + dy * YAxStart.UnitsPerPx
    End Sub
    Private Sub Pan1(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Pan
        Pan(xMouseNow, yMouseNow)
    End Sub
    Friend Sub Zoom(xMouseNow As Integer, yMouseNow As Integer)
        Dim dx = (xMouseNow - XMouseStart) * XAxStart.UnitsPerPx
        ' An upward drag gives a positive dy, which divides the y span by more than 1 and so zooms
        ' in.
        Dim dy = (YMouseStart - yMouseNow) * YAxStart.UnitsPerPx
        Dim PositionX = dx / (Math.Abs(dx) + XAxStart.Span)
        Dim PositionY = dy / (Math.Abs(dy) + YAxStart.Span)
        Dim xSpanZoomed = XAxStart.Span / (10 ^ PositionX)
        Dim ySpanZoomed = YAxStart.Span / (10 ^ PositionY)
        Dim xCenter As Double = XAxStart.Center
        Dim yCenter = YAxStart.Center
        _X1 = xCenter - xSpanZoomed / 2
        _X2 = xCenter + xSpanZoomed / 2
        _Y1 = yCenter - ySpanZoomed / 2
        _Y2 = yCenter + ySpanZoomed / 2
    End Sub
    Private Sub Zoom1(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Zoom
        Zoom(xMouseNow, yMouseNow)
    End Sub
End Class
