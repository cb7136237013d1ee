''' <summary>
''' Two axis classes map a value range onto a pixel length and build tick arrays for it, the second
''' repeating the first in Long arithmetic. Construction, Resize and Zoom all end in
''' RecalculateScale, which refreshes the pixel scale and then the minor and major ticks. Setting
''' Min or Max directly changes nothing else until RecalculateScale runs. RoundDateNear picks the
''' tick spacing, GenerateTicks places a tick at each multiple of it met while scanning the pixels,
''' and GetPixel positions each tick. Ticks are built as Tick_DateTick, so values are read as date
''' ticks.
''' </summary>
Friend Class Axis_OADate
    Implements IAxis

    Friend Property Inverted As Boolean Implements IAxis.Inverted
    Friend Property Min As Double Implements IAxis.Min
    Friend Property Max As Double Implements IAxis.Max
    Friend ReadOnly Property PxSize As Integer Implements IAxis.PxSize
        Get
            Return _pxsize
        End Get
    End Property
    Private pxperunit As Double
    Private _pxsize As Integer
    Private _unitsperpx As Double
    Friend ReadOnly Property UnitsPerPx As Double
        Get
            Return _unitsperpx
        End Get
    End Property
    Friend ReadOnly Property Span As Double
        Get
            Return Max - Min
        End Get
    End Property
    Friend ReadOnly Property Center As Double
        Get
            Return (Max + Min) / 2
        End Get
    End Property

    Friend Property TicksMain As ITick() Implements IAxis.TicksMain
    Friend Property TicksSec As ITick() Implements IAxis.TicksSec

    Friend Sub New(min As Double, max As Double, inverted As Boolean, Optional sizePx As Integer = 500)
        Me.Min = min
        Me.Max = max
        Me.Inverted = inverted
        Resize(sizePx)
    End Sub
    Friend Sub Resize(sizePx As Integer)
        _pxsize = sizePx
        RecalculateScale()
    End Sub
    Private Sub Resize1(sizePx As Integer) Implements IAxis.Resize
        Resize(sizePx)
    End Sub
    Friend Sub RecalculateScale()
        ' A zero span makes pxperunit infinite. Ticks are rebuilt only when Span is positive;
        ' otherwise the previous arrays, or Nothing, stay in place.
        pxperunit = PxSize / Span
        _unitsperpx = Span / PxSize
        If Span > 0 Then
            TicksSec = GenerateTicks(10, False)
            TicksMain = GenerateTicks(5, True)
        End If
    End Sub
    Private Sub RecalculateScale1() Implements IAxis.RecalculateScale
        RecalculateScale()
    End Sub
    Private Function GenerateTicks(targetTickCount As Integer, major As Boolean) As Tick_DateTick()
        Dim ticks As New List(Of Tick_DateTick)
        If targetTickCount > 0 Then
            ' For example, Min 0, Max 1000 and 500 pixels give a minor spacing of
            ' RoundDateNear(100) = 100 and a major spacing of RoundDateNear(200) = 500.
            Dim roundNumber As Double = RoundDateNear(Span / targetTickCount, major)
            Dim previousWhole As Double = -1
            ' Each pixel's value is rounded to a count of spacings, and only a change in that
            ' count yields a tick, so each multiple is emitted once.
            For i As Integer = 0 To PxSize - 1
                Dim pixelUnitValue As Double = i * UnitsPerPx + Min
                Dim unitCount As Double = CLng(pixelUnitValue / roundNumber)
                If unitCount = previousWhole Then
                    Continue For
                Else
                    previousWhole = unitCount
                End If
                ' The tick sits at the nearest multiple, which can lie ahead of the current pixel,
                ' so its position comes from GetPixel and not from i. With spacing 100 and 2 units
                ' per pixel, pixel 26 (value 52) yields a tick at 100, drawn at pixel 50.
                Dim tickValue = CLng(pixelUnitValue / roundNumber) * roundNumber
                ' Ticks on or beyond either end are dropped.
                If tickValue > Min AndAlso tickValue < Max Then
                    ticks.Add(New Tick_DateTick(CLng(tickValue), GetPixel(tickValue), CLng(Span)))
                End If
            Next
        End If
        Return ticks.ToArray
    End Function
    Friend Function GetPixel(unit As Double) As Integer
        Try
            ' For example, Min 0 and 0.5 pixels per unit put 100 at pixel 50, or at 450 of 500
            ' when inverted. Any conversion failure, such as from an infinite scale, returns 0.
            GetPixel = CInt((unit - Min) * pxperunit)
            If Inverted Then GetPixel = PxSize - GetPixel
        Catch ex As Exception
            GetPixel = 0
        End Try
    End Function
    Private Function GetPixel1(unit As Double) As Integer Implements IAxis.GetPixel
        Return GetPixel(unit)
    End Function
    ''' <summary>
    ''' Walks the candidates 10^18, 5×10^17, 10^17 and so on, alternately halving and dividing by 5,
    ''' so every candidate is 1 or 5 times a power of ten and never below 1. Minor spacing is the
    ''' largest candidate not above the target. Major spacing is the candidate just before the first
    ''' one not above it, so target 200 gives 100 for minor and 500 for major.
    ''' </summary>
    Private Function RoundDateNear(target As Double, major As Boolean) As Double
        Dim divisor As Double = 2
        Dim candidate As Double = 10 ^ 18
        Dim nextCandidate As Double
        Do While candidate > 1
            nextCandidate = candidate / divisor
            If major Then
                If nextCandidate <= target Then
                    Exit Do
                End If
            Else
                If candidate <= target Then
                    Exit Do
                End If
            End If
            candidate = nextCandidate
            divisor = If(divisor = 2, 5, 2)
        Loop
        Return candidate
    End Function
    Friend Sub Zoom(zoomFrac As Double)
        ' A zoomFrac above 1 narrows the span about the unchanged center and one below 1 widens
        ' it; Span 1000 with zoomFrac 2 leaves 500 units.
        Dim zoomedSpan = Span / zoomFrac
        Dim zoomCenter = Me.Center
        Min = zoomCenter - zoomedSpan / 2
        Max = zoomCenter + zoomedSpan / 2
        RecalculateScale()
    End Sub
    Private Sub Zoom1(zoomFrac As Double) Implements IAxis.Zoom
        Zoom(zoomFrac)
    End Sub
End Class
''' <summary>
''' Works like Axis_OADate, but Span, Center and UnitsPerPx are rounded to Long, so the scale and
''' the tick spacing are whole numbers of ticks.
''' </summary>
Friend Class Axis_DateTick
    Implements IAxis

    Friend Property Inverted As Boolean Implements IAxis.Inverted
    Friend Property Min As Double Implements IAxis.Min
    Friend Property Max As Double Implements IAxis.Max
    Friend ReadOnly Property PxSize As Integer Implements IAxis.PxSize
        Get
            Return _pxsize
        End Get
    End Property
    Private pxperunit As Double
    Private _pxsize As Integer
    Private _unitsperpx As Long
    Friend ReadOnly Property UnitsPerPx As Long
        Get
            Return _unitsperpx
        End Get
    End Property
    Friend ReadOnly Property Span As Long
        Get
            Return CLng(Max - Min)
        End Get
    End Property
    Friend ReadOnly Property Center As Long
        Get
            Return CLng((Max + Min) / 2)
        End Get
    End Property

    Friend Property TicksMain As ITick() Implements IAxis.TicksMain
    Friend Property TicksSec As ITick() Implements IAxis.TicksSec

    Friend Sub New(min As Long, max As Long, inverted As Boolean, Optional sizePx As Integer = 500)
        Me.Min = min
        Me.Max = max
        Me.Inverted = inverted
        Resize(sizePx)
    End Sub
    Friend Sub Resize(sizePx As Integer)
        _pxsize = sizePx
        RecalculateScale()
    End Sub
    Private Sub Resize1(sizePx As Integer) Implements IAxis.Resize
        Resize(sizePx)
    End Sub
    Friend Sub RecalculateScale()
        pxperunit = PxSize / Span
        _unitsperpx = CLng(Span / PxSize)
        If Span > 0 Then
            TicksSec = GenerateTicks(10, False)
            TicksMain = GenerateTicks(5, True)
        End If
    End Sub
    Private Sub RecalculateScale1() Implements IAxis.RecalculateScale
        RecalculateScale()
    End Sub
    Private Function GenerateTicks(targetTickCount As Integer, major As Boolean) As Tick_DateTick()
        Dim ticks As New List(Of Tick_DateTick)
        If targetTickCount > 0 Then
            Dim roundNumber As Long = CLng(RoundDateNear(CLng(Span / targetTickCount), major))
            Dim previousWhole As Long = -1
            For i As Integer = 0 To PxSize - 1
                Dim pixelUnitValue As Long = CLng(i * UnitsPerPx + Min)
                Dim unitCount As Long = CLng(pixelUnitValue / roundNumber)
                If unitCount = previousWhole Then
                    Continue For
                Else
                    previousWhole = unitCount
                End If
                Dim tickValue = CLng(pixelUnitValue / roundNumber) * roundNumber
                If tickValue > Min AndAlso tickValue < Max Then
                    ticks.Add(New Tick_DateTick(tickValue, GetPixel(tickValue), Span))
                End If
            Next
        End If
        Return ticks.ToArray
    End Function
    Friend Function GetPixel(unit As Double) As Integer
        Try
            GetPixel = CInt((unit - Min) * pxperunit)
            If Inverted Then GetPixel = PxSize - GetPixel
        Catch ex As Exception
            GetPixel = 0
        End Try
    End Function
    Private Function GetPixel1(unit As Double) As Integer Implements IAxis.GetPixel
        Return GetPixel(unit)
    End Function
    Private Function RoundDateNear(target As Long, major As Boolean) As Double
        Dim divisor As Long = 2
        ' 10^18 is computed as a Double and converted to Long, and each division by 2 or 5 stays a
        ' whole number.
        Dim candidate As Long = 10 ^ 18
        Dim nextCandidate As Long
        Do While candidate > 1
            nextCandidate = CLng(candidate / divisor)
            If major Then
                If nextCandidate <= target Then
                    Exit Do
                End If
            Else
                If candidate <= target Then
                    Exit Do
                End If
            End If
            candidate = nextCandidate
            divisor = If(divisor = 2, 5, 2)
        Loop
        Return candidate
    End Function
    Friend Sub Zoom(zoomFrac As Double)
        Dim zoomedSpan = CLng(Span / zoomFrac)
        Dim zoomCenter = Me.Center
        ' Min and Max come from a Long center and half a Long span, so an odd span leaves a half
        ' unit on each limit.
        Min = zoomCenter - zoomedSpan / 2
        Max = zoomCenter + zoomedSpan / 2
        RecalculateScale()
    End Sub
    Private Sub Zoom1(zoomFrac As Double) Implements IAxis.Zoom
        Zoom(zoomFrac)
    End Sub
End Class
