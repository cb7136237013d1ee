''' <summary>
''' Builds one labelled tick whose value is read as .NET Date ticks of 100 nanoseconds.
''' </summary>
Friend Class Tick_DateTick
    Implements ITick

    Friend ReadOnly Property PosPixel As Integer Implements ITick.PosPixel
    Friend ReadOnly Property Label As String Implements ITick.Label

    Friend Sub New(dateticks As Long, pixel As Integer, axisSpan As Long)
        _PosPixel = pixel
        Try
            Dim d As Date = New Date(dateticks)
            ' Spans under one day show the time only, and values outside the Date range give an
            ' empty label.
            If axisSpan < TimeSpan.TicksPerDay Then
                Label = d.ToString("HH:mm:ss")
            Else
                Label = d.ToString("MM/dd HH:mm:ss")
            End If
        Catch ex As Exception
            Label = ""
        End Try
    End Sub
End Class
