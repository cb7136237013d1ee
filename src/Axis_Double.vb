''' <summary>
''' Maps the numeric range Min to Max onto PxSize pixels, mirrored when Inverted, and builds main
''' and secondary tick arrays for that range. Resize and Zoom both end in RecalculateScale, which
''' sets the cached scale factors and regenerates the ticks. Min or Max set directly take effect
''' only after that call. GetPixel and GenerateTicks read the cached scale, and tick spacing comes
''' from RoundNumberNear.
''' </summary>
Friend Class Axis_Double
    Implements IAxis

    ''' <summary>
    ''' Pixels per unit, the inverse of UnitsPerPx, read only by GetPixel.
    ''' </summary>
    Private pxperunit As Double

#Region "Properties"

    Friend Property Inverted As Boolean Implements IAxis.Inverted
    Friend Property Min As Double Implements IAxis.Min
    Friend Property Max As Double Implements IAxis.Max
    Private _pxsize As Integer
    Friend ReadOnly Property PxSize As Integer Implements IAxis.PxSize
        Get
            Return _pxsize
        End Get
    End Property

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

#End Region

    Friend Sub New(min As Double, max As Double, inverted As Boolean, Optional sizePx As Integer = 500)
        Me.Min = min
        Me.Max = max
        Me.Inverted = inverted
        Resize(sizePx)
    End Sub

    Friend Sub Resize(sizePx As Integer) Implements IAxis.Resize
        _pxsize = sizePx
        RecalculateScale()
    End Sub

    Friend Sub RecalculateScale() Implements IAxis.RecalculateScale


        ' With Span 0 both factors become infinite or NaN, and the Span check below then leaves
        ' the previous tick arrays in place.
        pxperunit = PxSize / Span
        _unitsperpx = Span / PxSize

        If Span > 0 Then
            TicksSec = GenerateTicks(10, False)
            TicksMain = GenerateTicks(5, True)
        End If

    End Sub

    Private Function GenerateTicks(targetTickCount As Integer, major As Boolean) As Tick_Double()
        Dim ticks As New List(Of Tick_Double)
        If targetTickCount <= 0 Then
            Return ticks.ToArray
        End If
        ' Span 10 gives a main target of 2, rounded up to 2.5, and a secondary target of about 1.
        Dim tickSpacing As Double = RoundNumberNear(Span / targetTickCount, major)
        ' Start value so the first pixel is not skipped as a repeat.
        Dim lastTickPosition As Integer = 123456789
        For i As Integer = 0 To PxSize - 1
            Dim pointValue As Double = (i * UnitsPerPx) + Min
            ' Assigning to Integer rounds to the nearest tick index, and a run of pixels sharing
            ' an index adds at most one tick. With Min 0, spacing 2.5 and 0.02 units per pixel,
            ' index 1 first appears just past value 1.25 and adds tick 2.5.
            Dim thisTickPosition As Integer = pointValue / tickSpacing
            If thisTickPosition = lastTickPosition Then Continue For
            lastTickPosition = thisTickPosition
            Dim tickValue As Double = (CLng(pointValue / tickSpacing)) * tickSpacing
            ' Rounding can land a tick just outside the range, so such ticks are dropped.
            If tickValue < Min OrElse tickValue > Max Then Continue For
            ticks.Add(New Tick_Double(tickValue, GetPixel(tickValue)))
        Next

        Return ticks.ToArray
    End Function

    ''' <summary>
    ''' Return the position on the img for a position on the axis
    ''' </summary>
    ''' <param name="unit"></param>
    ''' <returns></returns>
    Friend Function GetPixel(unit As Double) As Integer Implements IAxis.GetPixel
        Dim ret As Integer
        Try
            ' Integer conversion rounds, and NaN or out-of-range values throw OverflowException,
            ' which the Catch turns into pixel 0. With Min 0, Max 10 and 500 pixels, 2.5 maps to
            ' 125, or to 375 when inverted.
            ret = (unit - Min) * pxperunit
            If Inverted Then
                ret = PxSize - ret
            End If
        Catch ex As Exception
            'fairly common with IsNaN or such things
            ret = 0 'lets just pretend like nothing happened...
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Input a target range and get output the closest <paramref name="major"/> number with factor 1, 2, 2.5, 5, 10, and power.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    Private Function RoundNumberNear(target As Double, major As Boolean) As Double

        target = Math.Abs(target)
        ' Candidates run down from 1e12 as 1, 0.75, 0.5 and 0.25 times each power of ten.
        Dim factor As Double = 4 / 3
        Dim number As Double = 1000000000000
        Dim nextNumber As Double

        Do While number > 0.00000000001
            nextNumber = number / factor
            ' Major returns the smallest candidate above target, and minor returns the largest
            ' candidate at or below it, so target 2 gives 2.5 and 1.
            If major Then
                If nextNumber <= target Then
                    Return number
                End If
            Else
                If number <= target Then
                    Return number
                End If
            End If

            'many a step after another
            'lets try them all!
            number = nextNumber
            If factor = 4 / 3 Then
                factor = 1.5
            ElseIf factor = 1.5 Then
                factor = 2
            ElseIf factor = 2 Then
                factor = 2.5
            Else
                factor = 4 / 3
            End If

        Loop
        ' Reached only when target is below about 1e-11.
        Return 0.00000000001
    End Function

    ''' <summary>
    ''' Keeps the centre and divides the span by zoomFrac, so 0 to 10 zoomed by 2 becomes 2.5 to
    ''' 7.5.
    ''' </summary>
    Friend Sub Zoom(zoomFrac As Double) Implements IAxis.Zoom
        Dim newSpan As Double = Span / zoomFrac
        Dim newCenter As Double = Center
        Min = newCenter - newSpan / 2
        Max = newCenter + newSpan / 2
        RecalculateScale()
    End Sub

End Class
