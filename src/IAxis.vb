''' <summary>
''' This is an axis that maps model or percent units to pixel positions along its length.
''' </summary>
Public Interface IAxis

    ''' <summary>Resize the axis (and plotzones) to the given value</summary>
    Sub Resize(sizePx As Integer)

    Sub RecalculateScale()

    ''' <summary>Returns pixel value (from start) giving the proper unit</summary>
    ''' <param name="unit">The unit to transform in pixel (can be model or percent unit, based on axis coordinate)</param>
    Function GetPixel(unit As Double) As Integer

    ''' <summary>zoom using unit fraction</summary>
    Sub Zoom(zoomFrac As Double)

    Property Min As Double
    Property Max As Double
    ReadOnly Property Inverted As Boolean
    ReadOnly Property PxSize As Integer
    ReadOnly Property TicksMain As ITick()
    ReadOnly Property TicksSec As ITick()
End Interface


''' <summary>
''' Pan and Zoom receive the current mouse position in pixels.
''' </summary>
Public Interface IMouseAxis

    Sub Pan(xMouseNow As Integer, yMouseNow As Integer)
    Sub Zoom(xMouseNow As Integer, yMouseNow As Integer)

    ''' <summary>The axis limits that the drag gives</summary>
    ReadOnly Property X1 As Double
    ReadOnly Property X2 As Double
    ReadOnly Property Y1 As Double
    ReadOnly Property Y2 As Double

End Interface

''' <summary>
''' A tick mark of an axis: its pixel position along the axis and its label.
''' </summary>
Public Interface ITick
    ReadOnly Property PosPixel As Integer
    ReadOnly Property Label As String
End Interface
