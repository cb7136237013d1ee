Friend Class Tick_Double
    Implements ITick

    Friend ReadOnly Property PosPixel As Integer Implements ITick.PosPixel
    Friend ReadOnly Property Label As String Implements ITick.Label

    ''' <summary>
    ''' A tick of Axis_Double, labelled with its value.
    ''' </summary>
    Friend Sub New(value As Double, pixel As Integer)
        _PosPixel = pixel
        _Label = value.ToString
    End Sub
End Class
