''' <summary>
''' Derives temperature statistics and alert excursions from a label's soft data points, treating
''' each point as five minutes. GenerateStatisticsAndExcursions skips the warm-up period set by
''' WaitBeforeAlert. It then accumulates sums for mean kinetic temperature, average, deviation and
''' extremes, and hands each point to HandleExcursion once for the bottom alert and once for the
''' top. HandleExcursion opens and flags Excursion records through ByRef state held by the caller,
''' and CheckEndOfExcursion closes them into the shared list. Results are written to the public
''' properties.
''' </summary>
Public Class Statistics
    Private _excursions As LinkedList(Of Excursion)
    ''' <summary>
    ''' Index of the last warm-up point; it stays -1 until some point in a run passes the warm-up.
    ''' </summary>
    Private _softDataCoolDownEndIndex As Integer = -1

    Public ReadOnly Property Excursions() As LinkedList(Of Excursion)
        Get
            Return _excursions
        End Get
    End Property

    ''' <summary>
    ''' Counts excursions flagged as alerts. With a cumulative alert, at most one excursion per side
    ''' is flagged in a run.
    ''' </summary>
    Public ReadOnly Property NumberOfAlerts() As Integer
        Get
            Dim i As Integer = 0
            For Each e In Me.Excursions
                If e.IsAlertEvent = True Then
                    i += 1
                End If
            Next
            Return i
        End Get
    End Property

    Public ReadOnly Property SoftDataCoolDownEndIndex() As Integer
        Get
            Return _softDataCoolDownEndIndex
        End Get
    End Property

    Public Sub GenerateStatisticsAndExcursions(ByVal label As Label)
        ''''''''''''''''''''' DEFINE THE DEFAULTS ''''''''''''''''''''
        Dim topExcursionDuration As Integer = 0
        Dim topExcursion As New Excursion
        Dim isTopCumulativeAlertTriggered As Boolean = False

        Dim bottomExcursionDuration As Integer = 0
        Dim bottomExcursion As New Excursion
        Dim isBottomCumulativeAlertTriggered As Boolean = False

        Dim mkt As Decimal = 0
        Dim timeOutsideSpec As Integer = 0
        Dim mean As Decimal = 0
        Dim variance As Decimal = 0

        Dim count As Integer = 0 'Amount of soft data point objects included in calculations
        Dim totalMinutes As Long = 0 'minutes since start of data

        ''''''''''''''''''''' CALCULATE THE UNKNOWN ''''''''''''''''''''''''
        If label.Header.BottomAlert.IsOverAlertType IsNot Nothing Then
            TimeOutsideLowerAlert = 0
            AlertBottomDegreeMinutes = 0
        End If
        If label.Header.TopAlert.IsOverAlertType IsNot Nothing Then
            TimeOutsideUpperAlert = 0
            AlertTopDegreeMinutes = 0
        End If

        ' Each run starts a new excursion list, so excursions from earlier runs are dropped rather
        ' than appended to.
        _excursions = New LinkedList(Of Excursion)()
        _softDataCoolDownEndIndex = -1
        For i As Integer = 0 To label.SoftDataPoints.Count - 1
            ' Points are skipped until more than WaitBeforeAlert minutes have passed. With a wait
            ' of 10, points 0 to 2 bring the count to 15, point 3 is the first used, and the
            ' cool-down index becomes 2.
            If totalMinutes <= label.Header.WaitBeforeAlert Then
                totalMinutes += 5
            Else
                count += 1
                If _softDataCoolDownEndIndex = -1 Then
                    _softDataCoolDownEndIndex = i - 1
                End If
                ' Counts every post-warm-up minute, whether in or out of limits; the within-spec
                ' time is derived from it after the loop.
                timeOutsideSpec += 5
                Dim point As Label.SoftDataPoint = label.SoftDataPoints(i)
                ' Sums the exponential of the constant over each reading in Kelvin; the mean of
                ' these sums is turned back into a temperature after the loop.
                mkt += CDec(Math.Exp(Decimal.Divide(-9982.68D, (point.Temp + 273.15D))))

                ' An extreme that is Nothing is replaced by the current reading.
                If MinimumTemperature Is Nothing OrElse MinimumTemperature > point.Temp Then
                    MinimumTemperature = point.Temp
                End If
                If MaximumTemperature Is Nothing OrElse MaximumTemperature < point.Temp Then
                    MaximumTemperature = point.Temp
                End If

                mean += point.Temp
                variance += point.Temp * point.Temp
                ' Bottom is handled before top. Each side keeps its own duration, trigger flag and
                ' open excursion, so both sides can have an excursion open at the same point.
                HandleExcursion(label.SoftDataPoints(i), label.Header.BottomAlert, isBottomCumulativeAlertTriggered, bottomExcursionDuration, False, TimeOutsideLowerAlert, AlertBottomDegreeMinutes, bottomExcursion, i)
                HandleExcursion(label.SoftDataPoints(i), label.Header.TopAlert, isTopCumulativeAlertTriggered, topExcursionDuration, True, TimeOutsideUpperAlert, AlertTopDegreeMinutes, topExcursion, i)
            End If
        Next
        ' Closes excursions still open after the last point; passing Count makes their end index
        ' the last point.
        CheckEndOfExcursion(bottomExcursionDuration, bottomExcursion, label.SoftDataPoints.Count)
        CheckEndOfExcursion(topExcursionDuration, topExcursion, label.SoftDataPoints.Count)
        If Not count <= 0 Then
            ' Inverts the sum: the constant divided by the log of the mean term, then shifted back
            ' to Celsius. If every reading is 5, each term is exp(-C/278.15), the log of their
            ' mean is -C/278.15, and the result is 5.
            mkt = Decimal.Divide(-9982.68D, CDec(Math.Log(Convert.ToDouble(Decimal.Divide(mkt, count)))))
            mkt -= 273.15D
            MeanKineticTemperature = mkt
            AverageTemperature = Decimal.Divide(mean, count)
            If count = 1 Then
                StandardDeviation = 0D
            Else
                ' Sample deviation is n/(n-1) times (mean of squares minus square of mean). For 2
                ' and 4 this is 2 × (10 - 9) = 2, giving about 1.414. A count of 1 would divide by
                ' zero. A difference that rounds below zero, as for equal readings, counts as zero.
                StandardDeviation = Math.Sqrt(Convert.ToDouble(count / (count - 1)) * Math.Max(0, Convert.ToDouble(Decimal.Divide(variance, count)) - Math.Pow(Convert.ToDouble(Decimal.Divide(mean, count)), 2)))
            End If
        End If

        '''''''''''''''''''' DETERMINE TIME WITHIN SPEC '''''''''''''''''''
        If (label.Header.TopAlert.IsOverAlertType IsNot Nothing AndAlso label.Header.TopAlert.IsOverAlertType = True And label.Header.BottomAlert.IsOverAlertType IsNot Nothing AndAlso label.Header.BottomAlert.IsOverAlertType = True) Or (label.Header.TopAlert.IsOverAlertType IsNot Nothing AndAlso label.Header.TopAlert.IsOverAlertType = False And label.Header.BottomAlert.IsOverAlertType IsNot Nothing AndAlso label.Header.BottomAlert.IsOverAlertType = False) Then
            ' With both alerts on the same side, a point past the tighter limit is also past the
            ' looser one, so the larger total already holds the smaller and only it is subtracted.
            ' Otherwise the two totals are added, with an unset total counting as zero.
            TimeWithinSpec = timeOutsideSpec - Math.Max(TimeOutsideUpperAlert.Value, TimeOutsideLowerAlert.Value)
        Else
            TimeWithinSpec = timeOutsideSpec - (TimeOutsideUpperAlert.GetValueOrDefault() + TimeOutsideLowerAlert.GetValueOrDefault())
        End If
    End Sub

    ''' <summary>
    ''' Counts one point against one alert. State that must survive between points (trigger flag,
    ''' open length, totals and the excursion) is ByRef. Excursion is a structure, so without ByRef
    ''' the flags set here would land on a copy.
    ''' </summary>
    Private Sub HandleExcursion(ByVal point As Label.SoftDataPoint, ByVal alert As AlertSettings, ByRef isCumulativeAlertTriggered As Boolean, ByRef currentExcursionMinutes As Integer, ByVal isTopAlert As Boolean, ByRef totalTimeOutsideLimit As Integer?, ByRef degreeMinutes As Decimal?, ByRef excursion As Excursion, ByVal softDataIndex As Integer)
        If alert.IsOverAlertType IsNot Nothing AndAlso ((alert.IsOverAlertType = True AndAlso point.Temp > alert.TemperatureLimit) OrElse (alert.IsOverAlertType = False AndAlso point.Temp < alert.TemperatureLimit)) Then
            ' Weighs each out-of-limit point by its distance from the limit: 3 degrees past it for
            ' 5 minutes adds 15.
            degreeMinutes += 5 * Math.Abs(point.Temp - alert.TemperatureLimit)
            If currentExcursionMinutes = 0 Then
                ' A zero length means no excursion is open. The start is set five minutes before
                ' the point, the span that the point stands for.
                excursion = New Excursion With {.IsTopAlertExcursion = isTopAlert, .AlertSettings = alert, .StartDate = point.Time.AddMinutes(-5), .SoftDataStartIndex = softDataIndex}
            End If
            currentExcursionMinutes += 5
            totalTimeOutsideLimit += 5

            ' Cumulative alert: the total over all of this side's excursions reaches the delay.
            ' The flag allows one alert per run, placed on whichever excursion is open at that
            ' moment.
            If (alert.IsConsecutive = False AndAlso (totalTimeOutsideLimit >= alert.DelayBeforeAlert)) Then
                If isCumulativeAlertTriggered = False Then
                    isCumulativeAlertTriggered = True
                    excursion.IsAlertEvent = True
                    excursion.AlertDate = excursion.StartDate.AddMinutes(currentExcursionMinutes)
                    excursion.SoftDataAlertIndex = softDataIndex
                End If
            ElseIf (alert.IsConsecutive = True AndAlso (currentExcursionMinutes >= alert.DelayBeforeAlert)) Then
                ' Consecutive alert: the open excursion alone must last the delay. With a delay of
                ' 15, the third point in a row flags it, and the alert date is start plus 15,
                ' which is the third point's time when points are five minutes apart.
                If excursion.IsAlertEvent = False Then
                    excursion.IsAlertEvent = True
                    excursion.AlertDate = excursion.StartDate.AddMinutes(currentExcursionMinutes)
                    excursion.SoftDataAlertIndex = softDataIndex
                End If
            End If
        Else
            ' An in-limit point, or a point checked against an alert whose type is Nothing, closes
            ' any open excursion at the previous point.
            CheckEndOfExcursion(currentExcursionMinutes, excursion, softDataIndex)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no excursion is open. The excursion arrives ByVal, so the list holds a
    ''' copy; resetting the ByRef length makes the next out-of-limit point start a new record rather
    ''' than change this one.
    ''' </summary>
    Private Sub CheckEndOfExcursion(ByRef excursionMinutes As Integer, ByVal excursion As Excursion, ByVal softDataIndex As Integer)
        If excursionMinutes > 0 Then
            excursion.Duration = excursionMinutes
            excursion.SoftDataEndIndex = softDataIndex - 1
            Me._excursions.AddLast(excursion)
            excursionMinutes = 0
        End If
    End Sub

    ''' <summary>
    ''' Value type whose fields are set through the ByRef parameters of HandleExcursion before
    ''' CheckEndOfExcursion stores a copy. Duration is in minutes, and the indexes point into the
    ''' label's SoftDataPoints.
    ''' </summary>
    Public Structure Excursion
        Public Property IsTopAlertExcursion As Boolean
        Public Property AlertSettings As AlertSettings
        Public Property StartDate As DateTime
        Public Property AlertDate As DateTime
        Public Property Duration As Integer
        Public Property SoftDataStartIndex As Integer
        Public Property SoftDataAlertIndex As Integer
        Public Property SoftDataEndIndex As Integer
        Public Property IsAlertEvent As Boolean
    End Structure

    Public Property AverageTemperature As Decimal
    Public Property AlertTopDegreeMinutes As Decimal?
    Public Property AlertBottomDegreeMinutes As Decimal?
    Public Property StandardDeviation As Decimal
    Public Property TimeWithinSpec As Integer
    Public Property TimeOutsideUpperAlert As Integer?
    Public Property TimeOutsideLowerAlert As Integer?
    Public Property MeanKineticTemperature As Decimal?
    Public Property MaximumTemperature As Decimal?
    Public Property MinimumTemperature As Decimal?
End Class
