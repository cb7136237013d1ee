' Stand-in for the Windows Forms chart control (System.Windows.Forms.DataVisualization.Charting),
' which Mono ships only as an empty shell. It holds just the members that ZalviRio's WinChart and
' AxSeries call, and hands the drawing to ZedGraph.

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports ZedGraph

''' <summary>
''' A Control that draws its chart area, titles and series, on screen and in SaveImage.
''' </summary>
Public Class Chart
    Inherits Control

    Public ReadOnly Property ChartAreas As New ChartAreaCollection
    Public ReadOnly Property Series As New List(Of Series)
    Public ReadOnly Property Titles As New List(Of Title)

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    ''' <summary>Until it is sized, the chart is 300 by 300 pixels.</summary>
    Protected Overrides ReadOnly Property DefaultSize As Size
        Get
            Return New Size(300, 300)
        End Get
    End Property

    ''' <summary>Draws the chart at its Width and Height into the file.</summary>
    Public Sub SaveImage(filename As String, format As ImageFormat)
        Using bmp = DrawImage()
            bmp.Save(filename, format)
        End Using
    End Sub

    Public Sub SaveImage(stream As Stream, format As ChartImageFormat)
        Using bmp = DrawImage()
            bmp.Save(stream, New ImageFormatConverter().ConvertFromString(format.ToString))
        End Using
    End Sub

    Private Function DrawImage() As Bitmap
        Dim pane = MakePane()
        pane.AxisChange()
        Return pane.GetImage()
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim pane = MakePane()
        pane.AxisChange(e.Graphics)
        pane.Draw(e.Graphics)
    End Sub

    ''' <summary>
    ''' The first chart area's axes, the titles, and a line per series in Series order. X is a
    ''' time axis (OADate values) when a series has Time X values.
    ''' </summary>
    Private Function MakePane() As GraphPane
        Dim pane As New GraphPane(ClientRectangle, String.Join(vbLf, Titles.Select(Function(t) t.Text)), "", "")
        pane.Legend.IsVisible = False
        If Series.Any(Function(s) s.XValueType = ChartValueType.Time) Then pane.XAxis.Type = AxisType.Date
        ChartAreas(0).AxisX.ApplyTo(pane.XAxis)
        ChartAreas(0).AxisY.ApplyTo(pane.YAxis)
        Dim colors As New ColorSymbolRotator
        For Each s In Series
            Dim curve = pane.AddCurve(s.Name, s.Points.Select(Function(p) p.XValue).ToArray, s.Points.Select(Function(p) p.YValues(0)).ToArray, colors.NextColor, SymbolType.None)
            curve.Line.Width = s.BorderWidth
        Next
        Return pane
    End Function
End Class

Public Class ChartAreaCollection
    Inherits List(Of ChartArea)

    ''' <summary>The name is not kept: nothing here looks an area up by name.</summary>
    Public Overloads Sub Add(name As String)
        Add(New ChartArea)
    End Sub
End Class

Public Class ChartArea
    Public ReadOnly Property AxisX As New Axis
    Public ReadOnly Property AxisY As New Axis
End Class

''' <summary>NaN in Minimum, Maximum or Interval leaves it automatic.</summary>
Public Class Axis
    Public Property Title As String = ""
    Public ReadOnly Property LabelStyle As New LabelStyle
    Public Property IntervalType As DateTimeIntervalType
    Public Property Minimum As Double = Double.NaN
    Public Property Maximum As Double = Double.NaN
    Public Property Interval As Double = Double.NaN

    Friend Sub ApplyTo(axis As ZedGraph.Axis)
        axis.Title.Text = Title
        If LabelStyle.Format <> "" Then axis.Scale.Format = LabelStyle.Format
        If Not Double.IsNaN(Minimum) Then axis.Scale.Min = Minimum
        If Not Double.IsNaN(Maximum) Then axis.Scale.Max = Maximum
        If Not Double.IsNaN(Interval) Then
            axis.Scale.MajorStep = Interval
            ' On a time axis the interval counts IntervalType units: Minutes gives DateUnit.Minute.
            If axis.Type = AxisType.Date Then axis.Scale.MajorUnit = [Enum].Parse(GetType(DateUnit), IntervalType.ToString.TrimEnd("s"c))
        End If
    End Sub
End Class

Public Class LabelStyle
    Public Property Format As String = ""
End Class

Public Class Title
    Public Property Text As String = ""
End Class

Public Class Series
    Public Property Name As String = ""
    Public Property ChartType As SeriesChartType
    Public Property XValueType As ChartValueType
    Public Property BorderWidth As Integer = 1
    Public ReadOnly Property Points As New DataPointCollection
End Class

Public Class DataPointCollection
    Inherits List(Of DataPoint)

    Public Sub AddXY(xValue As Double, yValue As Double)
        Add(New DataPoint With {.XValue = xValue, .YValues = {yValue}})
    End Sub
End Class

Public Class DataPoint
    Public Property XValue As Double
    Public Property YValues As Double()
End Class

Public Enum SeriesChartType
    Line
End Enum

Public Enum ChartValueType
    Auto
    Time
End Enum

Public Enum DateTimeIntervalType
    Minutes
End Enum

Public Enum ChartImageFormat
    Bmp
End Enum
