''' <summary>
''' Copies the x and y axes at the start of a mouse drag, with the x limits rounded to whole numbers
''' by CLng, and holds the resulting limits in X1, X2, Y1 and Y2. Each Pan or Zoom call works from
''' that copy and the mouse offset since the start, never from the previous call, so repeated moves
''' do not compound. Pan shifts both limits by the pixel offset times UnitsPerPx. Zoom keeps each
''' centre and divides the span by 10 raised to a fraction between -1 and 1. With span 10, 0.02
''' units per pixel and a 100-pixel rightward drag, the fraction is 2/12 and the new span is about
''' 6.8.
''' </summary>
Friend Class MouseAxis_OADate
    Implements IMouseAxis

    Private XAxStart As Axis_DateTick
    Private YAxStart As Axis_Double
    Private XMouseStart As Integer
    Private YMouseStart As Integer

    Friend ReadOnly Property X1 As Double Implements IMouseAxis.X1
    Friend ReadOnly Property X2 As Double Implements IMouseAxis.X2
    Friend ReadOnly Property Y1 As Double Implements IMouseAxis.Y1
    Friend ReadOnly Property Y2 As Double Implements IMouseAxis.Y2

    Friend Sub New(xAxis As IAxis, yAxis As Axis_Double, mouseX As Integer, mouseY As Integer)
        XAxStart = New Axis_DateTick(CLng(xAxis.Min), CLng(xAxis.Max), xAxis.Inverted, xAxis.PxSize)
        YAxStart = New Axis_Double(yAxis.Min, yAxis.Max, yAxis.Inverted, yAxis.PxSize)
        XMouseStart = mouseX
        YMouseStart = mouseY
        Pan(0, 0)
    End Sub

    Friend Sub Pan(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Pan
        Dim xPxOffset As Integer = XMouseStart - xMouseNow
        Dim yPxOffset As Integer = yMouseNow - YMouseStart
        _X1 = XAxStart.Min + xPxOffset * XAxStart.UnitsPerPx
        _X2 = XAxStart.Max + xPxOffset * XAxStart.UnitsPerPx
        _Y1 = YAxStart.Min + yPxOffset * YAxStart.UnitsPerPx
        _Y2 = YAxStart.Max + yPxOffset * YAxStart.UnitsPerPx
    End Sub

    Friend Sub Zoom(xMouseNow As Integer, yMouseNow As Integer) Implements IMouseAxis.Zoom
        Dim xUnitChange As Double = (xMouseNow - XMouseStart) * XAxStart.UnitsPerPx
        Dim yUnitChange As Double = (YMouseStart - yMouseNow) * YAxStart.UnitsPerPx
        Dim xFrac As Double = xUnitChange / (Math.Abs(xUnitChange) + XAxStart.Span)
        Dim yFrac As Double = yUnitChange / (Math.Abs(yUnitChange) + YAxStart.Span)
        Dim xSpan As Double = XAxStart.Span / (10 ^ xFrac)
        Dim ySpan As Double = YAxStart.Span / (10 ^ yFrac)

        Dim xCenter As Double = XAxStart.Center
        Dim yCenter As Double = YAxStart.Center
        _X1 = xCenter - xSpan / 2
        _X2 = xCenter + xSpan / 2
        _Y1 = yCenter - ySpan / 2
        _Y2 = yCenter + ySpan / 2
    End Sub
End Class
