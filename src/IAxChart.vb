''' <summary>
''' Contract for a chart that holds a list of AxSeries, shows or hides them, and zooms in one of
''' three ways: to one series, to automatic limits, or to custom limits built from the Default
''' values and their Auto flags. It also exposes the axis and title labels and image export.
''' </summary>
Public Interface IAxChart
    ReadOnly Property SeriesList As Collections.ObjectModel.ReadOnlyCollection(Of AxSeries)
    Property DefaultXminValue As Double
    Property DefaultXmaxValue As Double
    Property DefaultYminValue As Double
    Property DefaultYmaxValue As Double
    Property DefaultXminAuto As Boolean
    Property DefaultXmaxAuto As Boolean
    Property DefaultYminAuto As Boolean
    Property DefaultYmaxAuto As Boolean
    Property AxisLocked As Boolean
    Property LabelY As String
    Property LabelX As String
    Property LabelTitle As String
    Sub AddSeries(series As AxSeries, main As Boolean, showseries As Boolean)
    Sub RemoveSeries(series As AxSeries)
    Sub ClearSeries()
    Sub ShowSeries(series As AxSeries, main As Boolean)
    Sub HideSeries(series As AxSeries)
    Sub ZoomTargetSeries(series As AxSeries)
    Sub ZoomAuto()
    Sub ZoomCustom()
    Sub SaveToFile(filename As String)
    Sub Dispose()
End Interface
