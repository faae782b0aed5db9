Partial Public Class Label
    ''' <summary>
    ''' Minutes between two soft data points.
    ''' </summary>
    Public Const HistorySampleRate As Integer = 5

    ''' <summary>
    ''' Expands each data point into one soft point per count, HistorySampleRate minutes apart, and
    ''' maps each mark onto the last soft point of the data point it marks. PQI remaining starts at
    ''' 100% and loses (A*T^2 + B*T + C) percent per hour at each point's temperature T.
    ''' </summary>
    Private Sub GenerateSoftData()
        Dim points As New List(Of SoftDataPoint)
        Dim lastSoftIndex As New List(Of Integer)
        Dim pqiRemaining As Single = 1

        For Each dataPoint In DataPoints
            For c As Integer = 0 To dataPoint.Count - 1
                Dim t As Single = dataPoint.Temperature
                pqiRemaining = Math.Max(0, pqiRemaining - (Header.PQICoefficientA * t * t + Header.PQICoefficientB * t + Header.PQICoefficientC) / 100 * HistorySampleRate / 60)
                points.Add(New SoftDataPoint With {.Time = dataPoint.Time.AddMinutes(c * HistorySampleRate),
                                                   .Temp = dataPoint.Temperature,
                                                   .PQIPercent = pqiRemaining})
            Next
            lastSoftIndex.Add(points.Count - 1)
        Next

        _softDataPoints = points
        _softDataMarkIndices = (From mark In Marks Select lastSoftIndex(mark.Index)).ToList()
    End Sub
End Class
