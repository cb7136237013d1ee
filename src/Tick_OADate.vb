Friend Class Tick_OADate
    Implements ITick

    Friend ReadOnly Property PosPixel As Integer Implements ITick.PosPixel
    Friend ReadOnly Property Label As String Implements ITick.Label
    Friend Sub New(oadate As Double, pixel As Integer, axisSpan As Double)
        ' Set outside the Try, so a tick whose label fails still keeps its position.
        _PosPixel = pixel

        Try
            ' FromOADate throws for values outside the supported OADate range; the Catch below
            ' then leaves an empty label.
            Dim tickdate As Date = Date.FromOADate(oadate)

            ' OADate spans are counted in days.
            Dim sixdays As Double = 6

            If axisSpan < sixdays Then
                'less than a few days, just show hh:mm:ss
                _Label = tickdate.ToString("HH:mm:ss")
            Else
                'more than a few days, show the date as well
                _Label = tickdate.ToString("MM/dd HH:mm:ss")
            End If
        Catch ex As Exception
            _Label = ""
        End Try
    End Sub
End Class
