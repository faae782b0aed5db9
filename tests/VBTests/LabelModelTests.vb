Imports Xunit
Imports ZenleZa

Public Class LabelModelTests

    ''' <summary>
    ''' Entries in order: 4.5 counted twice, -1.2 once, a mark, 3.0 counted three times, then a
    ''' stop.
    ''' </summary>
    Private Shared Function KnownLabel() As LabelImage
        Dim image As New LabelImage With {.PQICoefficients = {0, 0, 12}}
        image.SetAlert(True, 8D, True, True, 30)
        image.SetAlert(False, -2.5D, False, False, 15)
        image.AddPoint(4.5D, 2)
        image.AddPoint(-1.2D)
        image.AddMark()
        image.AddPoint(3D, 3)
        image.AddStop()
        Return image
    End Function

    <Fact>
    Public Sub LabelMemoryParsesToItsValues()
        Dim image = KnownLabel()
        Dim label As Label = Nothing

        ' A code of 0 means the label parsed without an error or a warning.
        Assert.Equal(0UI, image.Parse(label))

        Assert.Equal("AB1234", label.SerialNumber)
        Assert.Equal(image.Activated, label.Header.ActivationDate.Value)
        Assert.Equal("PN1234", label.Header.PartNumber)
        Dim points = label.DataPoints.ToList()
        Assert.Equal({4.5D, -1.2D, 3D}, points.Select(Function(p) p.Temperature))
        Assert.Equal({2, 1, 3}, points.Select(Function(p) CInt(p.Count)))
        ' Each point starts 5 minutes per count after the one before, so 4.5 with count 2 pushes
        ' -1.2 to minute 10, and -1.2 with count 1 puts 3.0 at 15.
        Assert.Equal({0R, 10R, 15R}, points.Select(Function(p) (p.Time - image.Activated).TotalMinutes))
        Assert.Equal({1S}, label.Marks.Select(Function(m) m.Index))
        Assert.True(label.IsStopped)
        With label.Header.TopAlert
            Assert.Equal({8D, 30D}, {.TemperatureLimit, .DelayBeforeAlert})
            Assert.True(.IsOverAlertType And .IsConsecutive)
        End With
        With label.Header.BottomAlert
            Assert.Equal({-2.5D, 15D}, {.TemperatureLimit, .DelayBeforeAlert})
            Assert.False(.IsOverAlertType Or .IsConsecutive)
        End With

        ' One soft point per 5-minute count; the mark lands on the last soft point of point 1.
        Assert.Equal({0R, 5R, 10R, 15R, 20R, 25R}, label.SoftDataPoints.Select(Function(p) (p.Time - image.Activated).TotalMinutes))
        ' Each point's temperature repeats once per count: 2 + 1 + 3 gives six soft points.
        Assert.Equal({4.5D, 4.5D, -1.2D, 3D, 3D, 3D}, label.SoftDataPoints.Select(Function(p) p.Temp))
        Assert.Equal({2}, label.SoftDataMarkIndices)
        ' 12 % an hour costs 1 % every 5 minutes.
        Assert.Equal(0.94, label.SoftDataPoints.Last().PQIPercent.Value, 4)
    End Sub

    <Fact>
    Public Sub PQIStaysFullWithoutCoefficients()
        Dim image As New LabelImage()
        image.AddPoint(30D, 4)
        Dim label As Label = Nothing
        image.Parse(label)

        Assert.False(label.IsPQIEnabled())
        ' With all coefficients zero, each of the four soft points of the single reading stays at
        ' 100 %.
        Assert.All(label.SoftDataPoints, Sub(p) Assert.Equal(1.0F, p.PQIPercent))
    End Sub

    <Fact>
    Public Sub BadMemoryGivesItsCode()
        Dim label As Label = Nothing
        Dim memory = KnownLabel().Build()
        ' Block 2 is the only data block of this three-block image, and the error code carries
        ' that block number in its low bits.
        memory(2 * 64 + 5) = memory(2 * 64 + 5) Xor CByte(1)
        Assert.Equal(PDIError.LABELCHECKSUMINVALID Or 2UI, LabelImage.ToRawLabel(memory).Parse(label))

        ' Each of the next lines breaks one header rule on an otherwise valid image; HeaderSize
        ' 130 is not a whole number of blocks.
        Assert.Equal(PDIError.LABELVERSIONNOTSUPPORTED, New LabelImage With {.FirmwareMajor = 2}.Parse(label))
        Assert.Equal(PDIError.SIZEOFHEADERINVALID, New LabelImage With {.HeaderSize = 130}.Parse(label))
        ' The header's first block alone is not enough to parse.
        Assert.Equal(PDIError.LABELDATAINSUFFICIENT, LabelImage.ToRawLabel(memory.Take(64).ToArray()).Parse(label))
        Assert.Equal(PDIError.SIZEOFEEPROMINVALID, New LabelImage With {.MemorySize = 128}.Parse(label))
    End Sub

    <Fact>
    Public Sub CorruptPointerEndsAtTheBlocksRead()
        ' One full data block of a larger memory, its pointer past the blocks read.
        Dim image As New LabelImage With {.NextAddress = &H7000}
        ' 31 entries fill exactly one data block, so the image ends there, well short of the
        ' pointer.
        For i As Integer = 1 To 31
            image.AddPoint(i)
        Next
        Dim label As Label = Nothing

        image.Parse(label)

        ' Reading stops at the blocks present, so every reading in the block is still returned, up
        ' to 31.
        Assert.Equal(31, label.DataPoints.Count)
        Assert.Equal(31D, label.DataPoints.Last().Temperature)
    End Sub

    <Fact>
    Public Sub WarningsKeepTheLabel()
        Dim label As Label = Nothing
        ' Lowercase letters and # make the serial invalid; the label still parses, with "000000"
        ' as its serial.
        Dim image As New LabelImage With {.Serial = "ab12#4", .MaxTimeBetweenWrites = 2}
        image.AddPoint(5D)
        Assert.Equal(PDIError.SERIALNUMBERINVALID, image.Parse(label))
        Assert.Equal("000000", label.SerialNumber)

        image = New LabelImage With {.MaxTimeBetweenWrites = 2}
        image.AddPoint(5D)
        ' A count of 3 exceeds the allowed 2, so parsing returns a warning and keeps only the
        ' reading before it.
        image.AddPoint(6D, 3)
        image.AddPoint(7D)
        Assert.Equal(PDIError.HARDDATAPOINTCOUNTINVALID, image.Parse(label))
        Assert.Equal(1, label.DataPoints.Count)

        image = New LabelImage()
        ' The top limit of 120 is out of range, and even the bottom alert, which is valid, comes
        ' back with no settings.
        image.SetAlert(True, 120D, True, True, 5)
        image.SetAlert(False, 2D, False, True, 5)
        image.AddPoint(5D)
        Assert.Equal(PDIError.ALERTTEMPERATUREINVALID, image.Parse(label))
        Assert.Null(label.Header.BottomAlert.IsOverAlertType)
    End Sub

    ''' <summary>
    ''' Over 8 consecutive for 10 minutes, under 2 cumulative for 10 minutes; reading 0 is the
    ''' cool-down, and the mark is on reading 7.
    ''' </summary>
    Friend Shared Function AlertedImage() As LabelImage
        ' Readings are 5 minutes apart, at soft indices 0 to 8. The 9s at 2 and 3 are over 8, and
        ' the 1s at 5 and 7 are under 2. The mark follows index 7.
        Dim image As New LabelImage()
        image.SetAlert(True, 8D, True, True, 10)
        image.SetAlert(False, 2D, False, False, 10)
        For Each t In {5D, 5D, 9D, 9D, 5D, 1D, 5D, 1D}
            image.AddPoint(t)
        Next
        image.AddMark()
        image.AddPoint(5D)
        Return image
    End Function

    Private Shared Function AlertedLabel() As Label
        Dim image = AlertedImage()
        Dim label As Label = Nothing
        image.Parse(label)
        ' Receiving is set a day after activation before the statistics are generated from the
        ' label.
        label.ReceivingInfo.SetReceivingDateTime(image.Activated.AddDays(1))
        label.Statistics.GenerateStatisticsAndExcursions(label)
        Return label
    End Function

    <Fact>
    Public Sub StatisticsOfAKnownSeries()
        Dim stats = AlertedLabel().Statistics

        ' The mean of the nine readings is 45 / 9 = 5.
        Assert.Equal({1D, 9D, 5D}, {stats.MinimumTemperature.Value, stats.MaximumTemperature.Value, stats.AverageTemperature})
        Assert.Equal(0, stats.SoftDataCoolDownEndIndex)
        Dim excursions = stats.Excursions.ToList()
        Assert.Equal({True, False, False}, excursions.Select(Function(e) e.IsTopAlertExcursion))
        Assert.Equal({2, 5, 7}, excursions.Select(Function(e) e.SoftDataStartIndex))
        Assert.Equal({3, 5, 7}, excursions.Select(Function(e) e.SoftDataEndIndex))
        ' The consecutive alert fires on its own excursion; the cumulative one once the total is 10.
        Assert.Equal({True, False, True}, excursions.Select(Function(e) e.IsAlertEvent))
        Assert.Equal(3, excursions(0).SoftDataAlertIndex)
        Assert.Equal(7, excursions(2).SoftDataAlertIndex)
        Assert.Equal(2, stats.NumberOfAlerts)
        ' Two 5-minute readings fall outside each limit, each 1 degree past it, which gives 10
        ' minutes and 10 degree-minutes per alert.
        Assert.Equal({10, 10}, {stats.TimeOutsideUpperAlert.Value, stats.TimeOutsideLowerAlert.Value})
        Assert.Equal({10D, 10D}, {stats.AlertTopDegreeMinutes.Value, stats.AlertBottomDegreeMinutes.Value})
        Assert.Equal(20, stats.TimeWithinSpec)

        ' Identical readings deviate by nothing, though their squares round in floating point.
        Dim image As New LabelImage()
        ' A single reading of count 4 gives four equal soft points.
        image.AddPoint(0.1D, 4)
        Dim label As Label = Nothing
        image.Parse(label)
        label.Statistics.GenerateStatisticsAndExcursions(label)
        Assert.Equal(0D, label.Statistics.StandardDeviation)
    End Sub

    <Fact>
    Public Sub XmlReportHoldsTheLabel()
        Dim label = AlertedLabel()
        Dim xml = XDocument.Parse(label.ToXml()).Root

        Assert.Equal("AB1234", xml.Element("Label").@SerialNumber)
        Assert.Equal("PN123-40042", xml.Element("Label").@ProductNumber)
        Assert.Equal({"1 B M", "2 A X"}, xml.Element("Alerts").Elements().Select(Function(a) a.@name & " " & a.@setting & " " & a.@type))
        ' The top alert is named 2 and fires first, at index 3; the bottom alert, named 1, fires
        ' at index 7.
        Assert.Equal({"2", "1"}, xml.Element("AlertEvents").Elements().Select(Function(a) a.@parent))
        Assert.Equal({"7"}, xml.Element("Marks").Elements().Select(Function(m) m.Value))
        Dim stats = xml.Element("Statistics")
        Assert.Equal({"1", "9", "PT20M"}, {stats.@MinimumTemperature, stats.@MaximumTemperature, stats.@TimeWithinSpec})
        ' One Point per soft reading, nine in all.
        Assert.Equal(9, xml.Element("TemperatureLog").Elements("Point").Count())

        ' A point that carries no PQI value exports an empty one.
        label.SoftDataPoints(0) = New Label.SoftDataPoint With {.Time = label.SoftDataPoints(0).Time, .Temp = 5D}
        xml = XDocument.Parse(label.ToXml()).Root
        Assert.Equal("", xml.Element("TemperatureLog").Element("Point").@PQIPct)

        ' A label with no counted reading has no extremes.
        Call New LabelImage().Parse(label)
        label.ReceivingInfo.SetReceivingDateTime(Date.UtcNow)
        label.Statistics.GenerateStatisticsAndExcursions(label)
        Assert.Equal("", XDocument.Parse(label.ToXml()).Root.Element("Statistics").@MinimumTemperature)
    End Sub
End Class
