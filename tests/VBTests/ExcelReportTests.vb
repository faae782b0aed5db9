Imports Xunit
Imports ZenleZa
Imports MSExcelExport

''' <summary>
''' Runs the exporter on the Excel stand-in, whose saved workbook is plain text.
''' </summary>
Public Class ExcelReportTests
    ''' <summary>
    ''' The alerted label of the model tests, with PQI, stopped after its last reading.
    ''' </summary>
    Private Shared Function AlertedLabel() As Label
        Dim image = LabelModelTests.AlertedImage()
        image.PQICoefficients = {0, 0, 6}
        image.AddStop()
        Dim label As Label = Nothing
        image.Parse(label)
        Return label
    End Function

    Private Shared Function Report(ByVal label As Label, ByVal displayCelsius As Boolean, ByVal insertZoomTool As Boolean, Optional ByVal statuses As List(Of MSExcelExport.StatusCode) = Nothing) As String
        label.ReceivingInfo.SetReceivingDateTime(New DateTime(2026, 3, 2, 9, 0, 0, DateTimeKind.Utc))
        label.ReceivingInfo.ReceivedLocation = "Dock 4"
        label.Statistics.GenerateStatisticsAndExcursions(label)
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".xls")
        Using exporter As New ExcelExporter()
            AddHandler exporter.UpdateStatus, Sub(sender, e) statuses?.Add(e.StatusCode)
            exporter.ExportLabel(label, TimeZoneInfo.Utc, path, displayCelsius, insertZoomTool, True, "WeldaRio Reader 2.1.0")
        End Using
        Return IO.File.ReadAllText(path)
    End Function

    <Fact>
    Public Sub ReportHoldsSummaryParsedDataAndChart()
        Dim statuses As New List(Of MSExcelExport.StatusCode)
        Dim label = AlertedLabel()
        Dim text = Report(label, True, False, statuses)

        Assert.Equal({"OpeningFile", "GraphingData", "SavingFile"}, statuses.Select(Function(s) s.ToString()))
        ' Summary: serial, dates, alerts, statistics, alert details and the mark.
        For Each row In {"A5 = Label Serial Number", "B5 = AB1234", "B6 = 2026-03-01 08:00:00", "B7 = Dock 4",
                         "B8 = 2026-03-01 08:40:00", "B18 = Over 8.0 ", "B19 = Under 2.0 ", "B23 = 5.0 ",
                         "B29 = 50.0 %  0 Day(s) 0 hour(s) 20 minute(s)", "B37 = 2", "A39 = 2026-03-01 08:15:00",
                         "B39 = 0 Day(s) 0 hour(s) 10 minute(s)  Over", "A40 = 2026-03-01 08:35:00",
                         "A43 = Marked Events", "A44 = 2026-03-01 08:35:00"}
            Assert.Contains(vbLf & "  " & row, text)
        Next
        ' Parsed data: alert timers, notes, the mark and the stop.
        For Each row In {"H2 = End of cool-down period", "F4 =  0:05", "F5 =  0:10", "H5 = Over Temperature",
                         "E7 =  0:05", "E9 =  0:10", "H9 = Under Temperature", "I9 = X", "J9 = 1", "I10 = Stopped", "K10 = 5"}
            Assert.Contains(vbLf & "  " & row, text)
        Next
        Assert.Contains("Sheet ""AB1234 Parsed Data"" visible" & vbLf & "  hidden columns: J K", text)
        ' Every series is left for this label, each on its own column.
        Dim series = text.Split(CChar(vbLf)).Where(Function(line) line.StartsWith("    Series")).ToList()
        Assert.Equal({"AB1234", "Lower Limit (Cumulative)", "Upper Limit (Consecutive)", "PQI Remaining", "Marked Events", "Stopped"},
                     series.Select(Function(s) s.Split(""""c)(1)))
        Assert.Equal({2, 3, 4, 7, 10, 11}, series.Select(Function(s) CInt(s.Substring(s.LastIndexOf("C"c) + 1))))
        ' Raw data: one row a byte, the last one too.
        Assert.Contains(vbLf & "  A" & label.RawData.Length & " = " & label.RawData.Last() & vbLf, text)
    End Sub

    <Fact>
    Public Sub LabelWithoutDataSavesSummaryAndRawDataOnly()
        Dim label As Label = Nothing
        Call New LabelImage().Parse(label)

        Dim text = Report(label, True, True)

        Assert.Contains("Sheet ""AB1234"" very hidden", text)
        Assert.Contains("Sheet ""AB1234 Parsed Data"" very hidden", text)
        Assert.Contains("Sheet ""AB1234 Summary"" visible", text)
        Assert.Contains("Sheet ""AB1234 Raw Data"" hidden", text)
        Assert.Contains("  B6 = Label not activated", text)
        Assert.DoesNotContain("Temperature Information", text)
    End Sub

    <Fact>
    Public Sub FahrenheitReportConvertsTemperaturesAndLimits()
        Dim text = Report(AlertedLabel(), False, True)

        For Each row In {"B4 = 48.2", "C4 = 35.6", "D4 = 46.4", "B18 = Over 46.4 ", "B19 = Under 35.6 ", "B26 = 48.2 "}
            Assert.Contains(vbLf & "  " & row, text)
        Next
        ' The zoom tool points the remaining series at its dynamic ranges.
        Assert.Contains("Values ='AB1234'!DynamicRange3", text)

        ' With the bottom alert off, the top limit's range is still column D.
        Dim image As New LabelImage()
        image.SetAlert(True, 8D, True, True, 10)
        For Each t In {5D, 9D, 9D, 5D}
            image.AddPoint(t)
        Next
        Dim label As Label = Nothing
        image.Parse(label)
        text = Report(label, True, True)
        Assert.Contains("'!$L$2, 3, ", text.Split(CChar(vbLf)).Single(Function(line) line.StartsWith("  name DynamicRange2 ")))
    End Sub
End Class
