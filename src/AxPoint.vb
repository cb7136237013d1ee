''' <summary>
''' Holds one point's X and Y values and a colour, default unless given.
''' </summary>
Public Class AxPoint
    Public Property X As Double
    Public Property Y As Double
    Public Property Color As Color
    Public Sub New(x As Double, y As Double, Optional clr As Color = Nothing)
        Me.X = x
        Me.Y = y
        Me.Color = clr
    End Sub
End Class
