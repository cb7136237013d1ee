''' <summary>
''' BmpChart's figure, drawn with System.Drawing into a Bitmap: the title and axis labels round
''' a plot zone with its border, ticks and tick labels, and the lines inside it. Y is an inverted
''' Axis_Double; X is an Axis_DateTick over Date ticks for a time chart, else an Axis_Double.
''' </summary>
Friend Class AxFigure

    ' Margins round the plot zone, in pixels.
    Private Const TitleH As Integer = 18
    Private Const LabelH As Integer = 16
    Private Const TickLabelW As Integer = 42
    Private Const TickLabelH As Integer = 16
    Private Const PadTop As Integer = 6
    Private Const PadRight As Integer = 24
    Private Const TickMainLen As Integer = 5
    Private Const TickSecLen As Integer = 2

    Private ReadOnly fore, back As Color
    Private ReadOnly font As Font = SystemFonts.DefaultFont
    Private bmp As Bitmap
    Friend Plot As Rectangle
    Friend XAxis As IAxis
    Friend YAxis As Axis_Double

    ''' <summary>The drag in progress, Nothing when there is none.</summary>
    Private drag As IMouseAxis
    Private dragZoom As Boolean

    Friend Property LabelX As String = ""
    Friend Property LabelY As String = ""
    Friend Property LabelTitle As String = ""

    Friend ReadOnly Property MouseIsDragging As Boolean
        Get
            Return drag IsNot Nothing
        End Get
    End Property

    ''' <param name="blackchart">White on black instead of black on white</param>
    Friend Sub New(blackchart As Boolean)
        fore = If(blackchart, Color.White, Color.Black)
        back = If(blackchart, Color.Black, Color.White)
    End Sub

    ''' <summary>
    ''' The axes are made on the first call; later calls only resize them, keeping their ranges.
    ''' </summary>
    Friend Sub Resize(width As Integer, height As Integer, isdate As Boolean)
        bmp?.Dispose()
        bmp = New Bitmap(Math.Max(1, width), Math.Max(1, height))
        Plot = Rectangle.FromLTRB(LabelH + TickLabelW, TitleH + PadTop, width - PadRight, height - LabelH - TickLabelH)
        If XAxis Is Nothing Then
            If isdate Then
                XAxis = New Axis_DateTick(Now.Ticks, Now.AddMinutes(1).Ticks, False, Plot.Width)
            Else
                XAxis = New Axis_Double(-1, 1, False, Plot.Width)
            End If
            YAxis = New Axis_Double(-1, 1, True, Plot.Height)
        Else
            XAxis.Resize(Plot.Width)
            YAxis.Resize(Plot.Height)
        End If
    End Sub

    ''' <summary>
    ''' Sets the axes' limits; a NaN leaves that limit as it is.
    ''' </summary>
    Friend Sub AxisSet(x1 As Double, x2 As Double, y1 As Double, y2 As Double)
        If Not Double.IsNaN(x1) Then XAxis.Min = x1
        If Not Double.IsNaN(x2) Then XAxis.Max = x2
        If Not Double.IsNaN(y1) Then YAxis.Min = y1
        If Not Double.IsNaN(y2) Then YAxis.Max = y2
        XAxis.RecalculateScale()
        YAxis.RecalculateScale()
    End Sub

    ''' <summary>
    ''' Zooms the given axis about its centre, or both axes when axis is Nothing.
    ''' </summary>
    Friend Sub Zoom(axis As IAxis, zoomFrac As Double)
        If axis Is Nothing Then
            XAxis.Zoom(zoomFrac)
            YAxis.Zoom(zoomFrac)
        Else
            axis.Zoom(zoomFrac)
        End If
    End Sub

    ''' <summary>
    ''' The whole image: background, title and axis labels, then all that GraphClear draws.
    ''' </summary>
    Friend Sub FrameRedraw()
        Using g = Graphics.FromImage(bmp), br As New SolidBrush(fore)
            g.Clear(back)
            Dim centre As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.DrawString(LabelTitle, font, br, New RectangleF(0, 0, bmp.Width, TitleH), centre)
            g.DrawString(LabelX, font, br, New RectangleF(Plot.Left, bmp.Height - LabelH, Plot.Width, LabelH), centre)
            ' The Y label reads upward beside the plot zone.
            g.TranslateTransform(0, Plot.Bottom)
            g.RotateTransform(-90)
            g.DrawString(LabelY, font, br, New RectangleF(0, 0, Plot.Height, LabelH), centre)
        End Using
        GraphClear()
    End Sub

    ''' <summary>
    ''' Repaints all that depends on the axis ranges: the plot zone, its border, the ticks and the
    ''' tick labels.
    ''' </summary>
    Friend Sub GraphClear()
        Using g = Graphics.FromImage(bmp), br As New SolidBrush(back), pen As New Pen(fore)
            g.FillRectangle(br, Rectangle.FromLTRB(LabelH, TitleH, bmp.Width, bmp.Height - LabelH))
            g.DrawRectangle(pen, Plot)
            br.Color = fore
            Dim below As New StringFormat With {.Alignment = StringAlignment.Center}
            Dim leftOf As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
            For Each t In XAxis.TicksSec
                g.DrawLine(pen, Plot.Left + t.PosPixel, Plot.Bottom, Plot.Left + t.PosPixel, Plot.Bottom + TickSecLen)
            Next
            For Each t In XAxis.TicksMain
                g.DrawLine(pen, Plot.Left + t.PosPixel, Plot.Bottom, Plot.Left + t.PosPixel, Plot.Bottom + TickMainLen)
                g.DrawString(t.Label, font, br, Plot.Left + t.PosPixel, Plot.Bottom + TickMainLen, below)
            Next
            For Each t In YAxis.TicksSec
                g.DrawLine(pen, Plot.Left - TickSecLen, Plot.Top + t.PosPixel, Plot.Left, Plot.Top + t.PosPixel)
            Next
            For Each t In YAxis.TicksMain
                g.DrawLine(pen, Plot.Left - TickMainLen, Plot.Top + t.PosPixel, Plot.Left, Plot.Top + t.PosPixel)
                g.DrawString(t.Label, font, br, Plot.Left - TickMainLen, Plot.Top + t.PosPixel, leftOf)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A line through the points in order, clipped to the plot zone. Each segment takes its end
    ''' point's Color, or the foreground colour where that is empty.
    ''' </summary>
    Friend Sub DrawLines(points As IList(Of AxPoint))
        Using g = Graphics.FromImage(bmp), pen As New Pen(fore)
            g.SetClip(Plot)
            For i As Integer = 1 To points.Count - 1
                pen.Color = If(points(i).Color.IsEmpty, fore, points(i).Color)
                g.DrawLine(pen, PixelOf(points(i - 1)), PixelOf(points(i)))
            Next
        End Using
    End Sub

    Private Function PixelOf(p As AxPoint) As Point
        Return New Point(Plot.Left + XAxis.GetPixel(p.X), Plot.Top + YAxis.GetPixel(p.Y))
    End Function

    Friend Function Render() As Bitmap
        Return bmp
    End Function

    Friend Sub Save(filename As String)
        bmp.Save(filename)
    End Sub

#Region "Mouse drag: positions in image pixels"

    Friend Sub MousePanStart(x As Integer, y As Integer)
        DragStart(x, y, False)
    End Sub

    Friend Sub MouseZoomStart(x As Integer, y As Integer)
        DragStart(x, y, True)
    End Sub

    Private Sub DragStart(x As Integer, y As Integer, zoom As Boolean)
        If TypeOf XAxis Is Axis_DateTick Then
            drag = New MouseAxis_DateTick(XAxis, YAxis, x, y)
        Else
            drag = New MouseAxis_Double(XAxis, YAxis, x, y)
        End If
        dragZoom = zoom
    End Sub

    ''' <summary>
    ''' Applies the drag's Pan or Zoom and sets the axes to the limits it gives.
    ''' </summary>
    Friend Sub MouseMove(x As Integer, y As Integer)
        If dragZoom Then
            drag.Zoom(x, y)
        Else
            drag.Pan(x, y)
        End If
        AxisSet(drag.X1, drag.X2, drag.Y1, drag.Y2)
    End Sub

    Friend Sub MousePanEnd()
        drag = Nothing
    End Sub

    Friend Sub MouseZoomEnd()
        drag = Nothing
    End Sub

#End Region

End Class
