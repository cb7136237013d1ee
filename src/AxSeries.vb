Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' A line of points, shown by either chart. XMin, XMax, YMin and YMax are NaN while it has no
''' points. CompressedSeries draws the same line on the chart control, with each run of equal Y
''' values cut to its first and last point.
''' </summary>
Public Class AxSeries

    ''' <summary>Raised after each point is added.</summary>
    Public Event NewData As EventHandler

    Private ReadOnly pointlist As New List(Of AxPoint)
    Public ReadOnly Property Points As New ObjectModel.ReadOnlyCollection(Of AxPoint)(pointlist)
    Public ReadOnly Property XMin As Double = Double.NaN
    Public ReadOnly Property XMax As Double = Double.NaN
    Public ReadOnly Property YMin As Double = Double.NaN
    Public ReadOnly Property YMax As Double = Double.NaN
    Public ReadOnly Property CompressedSeries As New Series With {.ChartType = SeriesChartType.Line, .XValueType = ChartValueType.Time}

    Public Sub AddPoint(point As AxPoint)
        Dim n As Integer = pointlist.Count
        ' A last point with the same Y as the two before it lies inside a run: the new point
        ' takes its place on the compressed line.
        If n >= 2 AndAlso pointlist(n - 1).Y = point.Y AndAlso pointlist(n - 2).Y = point.Y Then
            CompressedSeries.Points.RemoveAt(CompressedSeries.Points.Count - 1)
        End If
        CompressedSeries.Points.AddXY(point.X, point.Y)
        pointlist.Add(point)
        If n = 0 OrElse point.X < XMin Then _XMin = point.X
        If n = 0 OrElse point.X > XMax Then _XMax = point.X
        If n = 0 OrElse point.Y < YMin Then _YMin = point.Y
        If n = 0 OrElse point.Y > YMax Then _YMax = point.Y
        RaiseEvent NewData(Me, EventArgs.Empty)
    End Sub

End Class
