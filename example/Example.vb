''' <summary>
''' A Form holding a WinChart with two series of OADate times. Given a file name, it saves the
''' chart there and exits; without one it shows the form.
''' </summary>
Module Example

    Sub Main(args As String())
        Dim chart As New WinChart(Nothing, False)
        Dim form As New Form With {.Text = "ZalviRio example", .ClientSize = New Size(640, 400)}
        chart.Chart.Dock = DockStyle.Fill
        form.Controls.Add(chart.Chart)

        Dim rising As New AxSeries, falling As New AxSeries
        Dim t0 As Date = Now
        For i As Integer = 0 To 5
            rising.AddPoint(New AxPoint(t0.AddMinutes(i).ToOADate, i * i / 5))
            falling.AddPoint(New AxPoint(t0.AddMinutes(i).ToOADate, 5 - i))
        Next
        chart.AddSeries(rising, True, True)
        chart.AddSeries(falling, False, True)
        chart.LabelTitle = "Two series"
        chart.LabelX = "Time"
        chart.LabelY = "Value"

        If args.Length > 0 Then
            chart.SaveToFile(args(0))
        Else
            Application.Run(form)
        End If
    End Sub

End Module
