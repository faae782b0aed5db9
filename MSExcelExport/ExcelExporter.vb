' Builds an Excel workbook report for one label through late-bound COM automation: it opens a
' template with chart, summary, parsed-data and raw-data sheets, fills them and saves the result
' to a file. ExportLabel drives the run. SetupTag opens the template and binds the four sheets.
' GetAryData and CopyAryData build and write the data table and queue one range and one name per
' candidate chart series, and a graphing loop then dequeues them onto the chart. CopyRawData and
' CopySummaryData fill the other two sheets, and SaveExcelFile protects, saves and closes the
' workbook. The Excel application object lives across exports and is quit on Dispose, and nearly
' every method switches the thread culture to Excel's language culture around its Excel calls,
' then restores the application culture.
Imports ZenleZa
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Class ExcelExporter
    Implements IDisposable

    ''' <summary>
    ''' Column positions within each parsed-data row, counted from 0; adding 1 gives the Excel
    ''' column number, so 0 to 10 map to columns A to K, the span CopyAryData writes. Columns J and
    ''' K (9 and 10) hold the values for the mark and stop series and are always hidden.
    ''' </summary>
    Private Const _timeColumn As Integer = 0
    Private Const _tempColumn As Integer = 1
    Private Const _bottomAlertLimitColumn As Integer = 2
    Private Const _topAlertLimitColumn As Integer = 3
    Private Const _bottomAlertTimerColumn As Integer = 4
    Private Const _topAlertTimerColumn As Integer = 5
    Private Const _pqiColumn As Integer = 6
    Private Const _alertLabelColumn As Integer = 7
    Private Const _markedEventColumn As Integer = 8
    Private Const _markedEventHiddenDataColumn As Integer = 9
    Private Const _stoppedHiddenDataColumn As Integer = 10

    ''' <summary>
    ''' Excel ColorIndex values for cell fonts; the plain red and blue mark excursion rows and
    ''' summary lines, the dull ones tint the limit and timer columns of the parsed-data sheet.
    ''' </summary>
    Private Const _textColorRed As Integer = 3
    Private Const _textColorBlue As Integer = 41
    Private Const _textColorDullRed As Integer = 38
    Private Const _textColorDullBlue As Integer = 37

    ''' <summary>
    ''' Positions of the optional series in the template chart's series collection, with 1 being the
    ''' temperature series. ExportLabel deletes unwanted ones from the highest index down, so each
    ''' deletion leaves the lower indices still pointing at the series they name.
    ''' </summary>
    Private Const _bottomAlertSeriesIndex As Integer = 2
    Private Const _topAlertSeriesIndex As Integer = 3
    Private Const _pqiSeriesIndex As Integer = 4
    Private Const _markedEventSeriesIndex As Integer = 5
    Private Const _stoppedSeriesIndex As Integer = 6

    Private Const _timeOutOfSpecVisibleOnGraph As Boolean = True
    Private Const _colorCodeTimeColumns As Boolean = True

    ''' <summary>
    ''' Serial number of the label being exported; it is also the exact name of the chart sheet,
    ''' which SaveExcelFile uses to select that sheet.
    ''' </summary>
    Private mSerialNumber As String
    ''' <summary>
    ''' Parallel queues filled by CopyAryData with six R1C1 ranges and series names in column order
    ''' (temperature, bottom limit, top limit, PQI, mark, stop). ExportLabel dequeues exactly one
    ''' pair for each of those six columns, graphed or not, so the two queues stay aligned with the
    ''' column walk.
    ''' </summary>
    Private mDataSeriesRange As Queue
    Private mDataSeriesNames As Queue
    ''' <summary>
    ''' R1C1 range of the time column, shared as the X values of every graphed series.
    ''' </summary>
    Private mTimeSeriesRange As String

    ''' <summary>
    ''' Captions for the four custom receiving fields, set by SetExportParameters and used as row
    ''' labels on the summary sheet.
    ''' </summary>
    Private _customField1Name As String
    Private _customField2Name As String
    Private _customField3Name As String
    Private _customField4Name As String

    ''' <summary>
    ''' Late-bound Excel objects; mExcelApp is created in the constructor and reused, while the
    ''' workbook and sheet references are rebound by SetupTag for each export.
    ''' </summary>
    Private mExcelApp As Object
    ''' <summary>
    ''' Excel version expressed as a year, set by GetExcelVersion; 2003 or older blocks graphing of
    ''' mark and stop series, and 2007 or later enables the chart title position setting.
    ''' </summary>
    Private mExcelVersion As Integer
    Private mWorkbook As Object
    Private shtRawData As Object 'This sheet contains the raw/serial output of the label from which the Parsed Data is created.  This data is invisible to the user.
    Private shtParsedData As Object 'This sheet contains visible parsed tabular data that the graph is based off of.  Additionally, this visible data is exactly what's printed on the printed hard copy report.
    Private shtChart As Object 'This sheet contains an embedded chart along with the "Zoom Tool" for the Parsed Data's chart.
    Private chEmbeddedChart As Object 'This chart is found on the shtChart sheet
    Private shtSummary As Object

    Private mLogEntries(256) As String
    Private mLogEntryIndex As Byte = 254
    ''' <summary>
    ''' Culture built from Excel's language setting, paired with the thread's culture captured when
    ''' the exporter is created; methods swap between the two around their Excel calls.
    ''' </summary>
    Private m_ExcelCulture As Globalization.CultureInfo
    Private m_AppCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' Once set, these flags stop the zoom-tool and mark/stop message boxes from appearing again
    ''' for the life of this exporter.
    ''' </summary>
    Private _zoomMessage As Boolean = False
    Private _MarkStopMessage As Boolean = False

    ''' <summary>
    ''' Raised by ExportLabel with OpeningFile, GraphingData and SavingFile, in that order, so a
    ''' caller can show progress.
    ''' </summary>
    Public Event UpdateStatus As EventHandler(Of UpdateStatusEventArgs)

    ''' <summary>
    ''' Only stores the captions; call it before ExportLabel so the summary rows for filled custom
    ''' fields get labels.
    ''' </summary>
    Public Sub SetExportParameters(ByVal customField1Name As String,
                                   ByVal customField2Name As String,
                                   ByVal customField3Name As String,
                                   ByVal customField4Name As String)

        _customField1Name = customField1Name
        _customField2Name = customField2Name
        _customField3Name = customField3Name
        _customField4Name = customField4Name

    End Sub

    ''' <summary>
    ''' Screen updating is off from construction; ExportLabel turns it back on once graphing is
    ''' done.
    ''' </summary>
    Public Sub TurnOffScreenUpdating()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        mExcelApp.ScreenUpdating = False
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    Public Sub TurnOnScreenUpdating()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        mExcelApp.ScreenUpdating = True
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Protects the parsed-data, raw-data and summary sheets with a password made from a new GUID
    ''' in 32-hex-digit form. The password is not kept anywhere in this class, so this class cannot
    ''' unprotect them later. The chart sheet is left unprotected, and summary cells that
    ''' CopySummaryData unlocked stay editable under Excel's sheet protection.
    ''' </summary>
    Public Sub ProtectWorkbook()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        Dim aPassword As String
        Dim oGUID As System.Guid
        ' Create a new guid.
        oGUID = System.Guid.NewGuid
        ' Get the guid as a string
        aPassword = oGUID.ToString("N")
        shtParsedData.Protect(aPassword)
        shtRawData.Protect(aPassword)
        shtSummary.Protect(aPassword)
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Starts a hidden Excel instance that every export reuses. If startup fails, both culture
    ''' names are logged and the exception is rethrown; m_ExcelCulture may still be Nothing at that
    ''' point, hence the null-conditional access. The Finally restores the application culture on
    ''' both paths.
    ''' </summary>
    Public Sub New()
        Try
            mExcelApp = CreateObject("Excel.Application")
            'Hide Excel.  This way we prevent the end user from noticing the workbook handling especially when it is saved.
            mExcelApp.ScreenUpdating = False
            mExcelApp.Visible = False
            ' Excel's reported language ID becomes the culture used around all later Excel calls.
            m_ExcelCulture = New Globalization.CultureInfo(CInt(mExcelApp.LanguageSettings.LanguageID(3)))
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture
            'Maximize existing workbook window, if possible
            If mExcelApp.Windows.Count > 0 Then mExcelApp.Windows(1).WindowState = -4140

            GetExcelVersion()

            ' Only logged when Excel's language culture is not en-US.
            If Thread.CurrentThread.CurrentCulture.LCID <> New CultureInfo("en-US").LCID Then
                My.Application.Log.WriteEntry("ExcelExport: New Non-English Culture originalCulture=" & Thread.CurrentThread.CurrentCulture.Name)
            End If
        Catch
            My.Application.Log.WriteEntry("Error occurred while starting Excel.  Excel Culture = " & m_ExcelCulture?.Name & " Application culture = " & m_AppCulture.Name)
            Throw
        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try
    End Sub

    ''' <summary>
    ''' Maps Excel's version string to a year. The default of 2010 covers any string not listed,
    ''' including later versions, so those get the 2007-or-later behaviour and full mark and stop
    ''' graphing.
    ''' </summary>
    Public Sub GetExcelVersion()
        mExcelVersion = 2010
        If mExcelApp.Version = "14.0" Then
            mExcelVersion = 2010
        ElseIf mExcelApp.Version = "12.0" Then
            mExcelVersion = 2007
        ElseIf mExcelApp.Version = "11.0" Then
            mExcelVersion = 2003
        ElseIf mExcelApp.Version = "10.0" Then
            mExcelVersion = 2002
        ElseIf mExcelApp.Version = "9.0" Then
            mExcelVersion = 2000
        ElseIf mExcelApp.Version = "8.0" Then
            mExcelVersion = 1997
        ElseIf mExcelApp.Version = "7.0" Then
            mExcelVersion = 1995
        End If
    End Sub

    ''' <summary>
    ''' Must run before CopyAryData and the graphing loop in ExportLabel: it creates the series
    ''' queues, opens a new workbook from the template beside the executing assembly, and binds the
    ''' chart, summary, parsed-data and raw-data sheets by position 1 to 4.
    ''' </summary>
    Public Sub SetupTag(ByRef serialNumber As String)
        mSerialNumber = serialNumber
        mDataSeriesRange = New Queue(4)
        mDataSeriesNames = New Queue(4)

        Dim fileName As String
        ' The template is looked up in this assembly's directory, not the working directory.
        Dim exepath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        fileName = "\WeldaRioUltra.xlt"
        Try
            mWorkbook = mExcelApp.Workbooks.Add(exepath & fileName)
        Catch excep As COMException
            'CreateObject("Excel.Application") raises a COMException if Excel is not installed.
            'But the exception doesn't manifest until the second statement is executed.
            'So we catch any COMException that occurs here and recreate the Excel COM object,
            '  because it is an invalid object even though CreateObject does not throw an exception.
            mExcelApp = CreateObject("Excel.Application")
            mExcelApp.ScreenUpdating = False
            mExcelApp.Visible = False

            mWorkbook = mExcelApp.Workbooks.Add(exepath & fileName)
        End Try

        ' Author and title document properties come from resource strings.
        mWorkbook.BuiltInDocumentProperties.Item("Author").Value = My.Resources.WeldaRioCompanyName
        mWorkbook.BuiltInDocumentProperties.Item("Title").Value = My.Resources.ExcelWorkbookTitle
        shtChart = mWorkbook.Sheets(1)
        chEmbeddedChart = shtChart.ChartObjects(1).Chart
        shtSummary = mWorkbook.Sheets(2)
        shtParsedData = mWorkbook.Sheets(3)
        shtRawData = mWorkbook.Sheets(4)

        ' The chart sheet is named exactly the serial number, and SaveExcelFile later selects it
        ' with mWorkbook.Sheets(mSerialNumber). The other three names are resource format strings
        ' with the serial number in slot 0.
        shtChart.Name = mSerialNumber
        shtSummary.Name = String.Format(My.Resources.ExcelSummaryTabName, mSerialNumber)
        shtParsedData.Name = String.Format(My.Resources.ExcelParsedDataTabName, mSerialNumber)
        shtRawData.Name = String.Format(My.Resources.ExcelRawDataTabName, mSerialNumber)

        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Writes the inclusive byte span startIndex to endIndex of rawBuffer into column A of the
    ''' raw-data sheet, one byte per row from row 1, puts the software version in F1 and the device
    ''' text in F2, then fills column B with hex text. The Label argument is not read. For
    ''' startIndex 0 and endIndex 511, 512 bytes go to A1:A512.
    ''' </summary>
    Public Sub CopyRawData(ByVal Label As Label, ByVal deviceNameAndVersion As String, ByRef rawBuffer() As Byte, ByVal startIndex As Integer, ByVal endIndex As Integer)
        Dim startingHexCountStatingIndex As Integer
        Dim hexCount As Integer
        Try
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture

            ' VB array bounds are upper bounds, so this holds endIndex - startIndex + 1 bytes,
            ' matching the ConstrainedCopy count below.
            Dim sourceDataBytes((endIndex - startIndex)) As Byte

            shtRawData.Range(String.Format("F1")) = String.Format(My.Resources.SoftwareVersion, Utility.ApplicationVersion)
            shtRawData.Range(String.Format("F2")) = deviceNameAndVersion
            ' ConstrainedCopy throws if the span runs past the end of rawBuffer, leaving only F1
            ' and F2 written.
            System.Array.ConstrainedCopy(rawBuffer, startIndex, sourceDataBytes, 0, endIndex - startIndex + 1)

            ' Str puts a leading space before a non-negative number; Remove(0, 1) strips it, so
            ' 512 becomes "A1:A512".
            Dim SourceDataRange As String = "A1:A" & Str(endIndex - startIndex + 1).Remove(0, 1)
            ' Transpose turns the one-dimensional byte array into a single column so it fits the
            ' vertical range.
            shtRawData.Range(SourceDataRange).Value = mExcelApp.WorksheetFunction.Transpose(sourceDataBytes)

            shtRawData.Columns("A:B").HorizontalAlignment = -4108
            ' Scans rows 1 to 32767. A filled cell gets "0x" plus two hex digits, with a 0 added
            ' below 16 (10 gives "0x0A", 200 gives "0xC8"), and resets the empty-run counter. An
            ' empty cell gets "0x00" and extends the current run, and once a run passes 100 cells,
            ' q is set past the upper limit, which ends the loop.
            For q As Integer = 1 To &H7FFF
                If shtRawData.Range("A" & q).Value <> vbNullString Then
                    If shtRawData.Range("A" & q).Value < 16 Then
                        shtRawData.Range(String.Format("B" & q)) = "0x0" & Hex(shtRawData.Range("A" & q).Value)
                    Else
                        shtRawData.Range(String.Format("B" & q)) = "0x" & Hex(shtRawData.Range("A" & q).Value)
                    End If
                    hexCount = 0
                    startingHexCountStatingIndex = 0
                Else
                    shtRawData.Range(String.Format("B" & q)) = "0x00"
                    If (hexCount = 0) Then
                        startingHexCountStatingIndex = q
                    End If
                    hexCount += 1
                    If (hexCount > 100) Then
                        q = &HFFFF
                    End If
                End If
            Next
            ' Clears columns A and B over the last run of empty rows, removing the "0x00" filler
            ' written past the end of the data.
            For q As Integer = startingHexCountStatingIndex To startingHexCountStatingIndex + hexCount
                shtRawData.Range(String.Format("A" & q)) = ""
                shtRawData.Range(String.Format("B" & q)) = ""
            Next

        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try
    End Sub

    ''' <summary>
    ''' Runs one full export and saves to filePath. With data, unused template series are removed,
    ''' the table is written and each remaining series is bound to its column, then title, axes and
    ''' optional zoom tool follow. Without data, only raw data and summary are filled, and
    ''' SaveExcelFile changes the chart and parsed sheets' visibility. SetupTag is called here, so
    ''' each call works on a fresh workbook.
    ''' </summary>
    Public Sub ExportLabel(ByVal label As Label, _
                           ByVal receiptTimeZone As TimeZoneInfo, _
                           ByVal filePath As String, _
                           ByVal displayCelsius As Boolean, _
                           ByVal insertZoomTool As Boolean, _
                           ByVal displayPQI As Boolean, _
                           ByVal deviceNameAndVersion As String)

        'Create an empty 2D array
        Dim AryData(label.SoftDataPoints.Count, 10) As Object

        ' Data is shown only when the label was received no earlier than its activation date and
        ' has data points; the same flag tells SaveExcelFile which sheet the file opens on.
        Dim showData As Boolean = (label.ReceivingInfo.ReceivedDateTime >= label.Header.ActivationDate) And label.DataPoints.Count > 0

        'Fire an event that lets the Parent form know that the WeldaRioUltra Summary Report is being updated.
        RaiseEvent UpdateStatus(Me, New UpdateStatusEventArgs(StatusCode.OpeningFile))
        SetupTag(label.SerialNumber)

        RaiseEvent UpdateStatus(Me, New UpdateStatusEventArgs(StatusCode.GraphingData))
        Try
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture

            If (showData) = True Then

                ' The stop series is removed when the label is not stopped, or when it is stopped
                ' but Excel is 2003 or older; the mark series is removed when there are no
                ' soft-data marks, or when there are marks but Excel is 2003 or older.
                If (Not label.IsStopped) Or _stoppedHiddenDataColumn And label.IsStopped And (mExcelVersion <= 2003) Then
                    chEmbeddedChart.SeriesCollection(_stoppedSeriesIndex).Delete()
                End If
                If (label.SoftDataMarkIndices.Count = 0) Or _markedEventHiddenDataColumn And (label.Marks.Count >= 1) And (mExcelVersion <= 2003) Then
                    chEmbeddedChart.SeriesCollection(_markedEventSeriesIndex).Delete()
                End If
                ' The PQI series goes when PQI is disabled or not requested; a limit series goes
                ' when its alert is disabled, shown by IsOverAlertType being Nothing.
                If Not label.IsPQIEnabled Or Not displayPQI Then
                    chEmbeddedChart.SeriesCollection(_pqiSeriesIndex).Delete()
                End If
                If label.Header.TopAlert.IsOverAlertType Is Nothing Then
                    chEmbeddedChart.SeriesCollection(_topAlertSeriesIndex).Delete()
                End If
                If label.Header.BottomAlert.IsOverAlertType Is Nothing Then
                    chEmbeddedChart.SeriesCollection(_bottomAlertSeriesIndex).Delete()
                End If

                ' Builds the table in memory; CopyAryData then writes it in one range assignment
                ' and fills the series queues that the loop below consumes.
                GetAryData(label, AryData, receiptTimeZone, displayCelsius)

                'This line of code copies the data to the worksheet and formats its columns
                CopyAryData(label, AryData, displayCelsius, displayPQI)

            End If

            'This serves as back up data just in case we need to manually parse any label data in the future.
            Me.CopyRawData(label, deviceNameAndVersion, label.RawData, 0, label.RawData.Length - 1)
            ' Raw data and summary are written whether or not data is shown.
            CopySummaryData(label, receiptTimeZone, displayCelsius)

            Dim seriesCount As Integer

            If showData = True Then

                ' Walks columns 1 to 10 in the order CopyAryData enqueued them. seriesCount counts
                ' the series bound so far, so the nth column that passes its test is bound to
                ' chart series n. Columns 4, 5, 7 and 8 have no queued range and take neither
                ' branch's dequeue.
                seriesCount = 1
                For q As Integer = 1 To _stoppedHiddenDataColumn
                    If q = _tempColumn _
                    Or q = _bottomAlertLimitColumn And label.Header.BottomAlert.IsOverAlertType IsNot Nothing _
                    Or q = _topAlertLimitColumn And label.Header.TopAlert.IsOverAlertType IsNot Nothing _
                    Or q = _pqiColumn And displayPQI And label.IsPQIEnabled _
                    Or q = _markedEventHiddenDataColumn And label.Marks.Count >= 1 And mExcelVersion > 2003 _
                    Or q = _stoppedHiddenDataColumn And label.IsStopped And mExcelVersion > 2003 Then

                        Dim serie As Object = chEmbeddedChart.SeriesCollection(seriesCount)

                        ' The sheet name is quoted so names with spaces or punctuation still form
                        ' a valid reference.
                        Dim TimeDataRange As String = String.Format("='{0}'!{1}", shtParsedData.Name, mTimeSeriesRange)
                        Dim ParamDataRange As String = String.Format("='{0}'!{1}", shtParsedData.Name, mDataSeriesRange.Dequeue)
                        Dim ParamDataName As String = mDataSeriesNames.Dequeue.ToString

                        serie.XValues = TimeDataRange
                        serie.Values = ParamDataRange
                        serie.Name = ParamDataName

                        serie = Nothing

                        ' Limit lines are recoloured at their current position seriesCount rather
                        ' than the template constants, because a deleted bottom limit series moves
                        ' the top limit series from 3 to 2.
                        If q = _bottomAlertLimitColumn And label.Header.BottomAlert.IsOverAlertType IsNot Nothing Then
                            Me.ColorAlertLine(label.Header.BottomAlert, seriesCount)
                        End If

                        If q = _topAlertLimitColumn And label.Header.TopAlert.IsOverAlertType IsNot Nothing Then
                            Me.ColorAlertLine(label.Header.TopAlert, seriesCount)
                        End If

                        seriesCount += 1
                    Else
                        ' A skipped optional column still dequeues its pair so the next column
                        ' reads its own range; the temperature column always passes the test above
                        ' and never reaches this branch.
                        If q = _bottomAlertLimitColumn Or q = _topAlertLimitColumn Or q = _pqiColumn Or q = _markedEventHiddenDataColumn Or q = _stoppedHiddenDataColumn Then
                            mDataSeriesRange.Dequeue()
                            mDataSeriesNames.Dequeue()
                        End If
                        ' On Excel 2003 or older a mark or stop series cannot be graphed; the
                        ' trace and message box appear at most once per exporter.
                        If q = _markedEventHiddenDataColumn And label.Marks.Count >= 1 And mExcelVersion <= 2003 Or _
                           q = _stoppedHiddenDataColumn And label.IsStopped And mExcelVersion <= 2003 Then
                            If _MarkStopMessage = False Then
                                Utility.TraceWarning("ExportLabel Can not graph Mark or Stop: Excel Version = " & mExcelApp.Version & " = " & mExcelVersion)
                                MsgBox("The current Microsoft Excel version does not support the graphing of Mark or Stop Events.", MsgBoxStyle.OkOnly, "WeldaRio Graph Tool")
                                _MarkStopMessage = True
                            End If
                        End If
                    End If
                Next

                ' Title, axes and zoom tool run after all series are bound, since the zoom tool
                ' rebinds some of those same series to named ranges.
                SetupGraphTitle(label, receiptTimeZone, displayPQI)
                SetupAxes(label, receiptTimeZone, displayCelsius, displayPQI)

                If insertZoomTool Then
                    Me.AddZoomTool(displayPQI, label)
                End If
            End If

            'Return screen updating to the current application to complete the graph.
            Me.TurnOnScreenUpdating()

        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try

        'Fire an event that lets the Parent form know that the WeldaRioUltra Summary Report is being updated.
        RaiseEvent UpdateStatus(Me, New UpdateStatusEventArgs(StatusCode.SavingFile))

        ' Saving runs after the culture is restored; SaveExcelFile switches it again itself.
        Me.SaveExcelFile(filePath, showData)
    End Sub

    ''' <summary>
    ''' Fills the in-memory table row by row from the soft data points: local time, temperature and
    ''' limits in the display unit, PQI, and mark and stop values for the hidden series, then the
    ''' timer text of each excursion. AryData is changed in place, with row i for soft data point i;
    ''' ExportLabel sizes it with one spare row beyond those written to the sheet.
    ''' </summary>
    Public Sub GetAryData(ByVal label As Label, ByVal AryData(,) As Object, ByVal receiptTimeZone As TimeZoneInfo, ByVal displayCelsius As Boolean)

        Dim timerMinutes As Long
        Dim indexUnderTime As Integer
        ' Mark indices are walked alongside the point loop, and the enumerator only advances on a
        ' match, so the indices must be ascending and distinct; once one is passed without a
        ' match, no later mark is matched here.
        Dim iter As IEnumerator = label.SoftDataMarkIndices.GetEnumerator
        Dim hasMoreMarks As Boolean = iter.MoveNext
        Dim indexOverTime As Integer

        For i As Integer = 0 To label.SoftDataPoints.Count - 1

            'In Excel this statement is translated as: "Column A" & Row = label.ActivationTime which is what is graphed on the horizontal (Time) axis
            AryData(i, _timeColumn) = TimeZoneInfo.ConvertTimeFromUtc(label.SoftDataPoints(i).Time, receiptTimeZone)

            ' Temperatures arrive in Celsius and are converted when Fahrenheit is shown; the limit
            ' columns stay empty for disabled alerts.
            AryData(i, _tempColumn) = ScaleTemperature(displayCelsius, label.SoftDataPoints(i).Temp)

            If label.Header.BottomAlert.IsOverAlertType IsNot Nothing Then
                AryData(i, _bottomAlertLimitColumn) = ScaleTemperature(displayCelsius, label.Header.BottomAlert.TemperatureLimit)
            End If
            If label.Header.TopAlert.IsOverAlertType IsNot Nothing Then
                AryData(i, _topAlertLimitColumn) = ScaleTemperature(displayCelsius, label.Header.TopAlert.TemperatureLimit)
            End If
            AryData(i, _pqiColumn) = label.SoftDataPoints(i).PQIPercent

            If hasMoreMarks AndAlso i = iter.Current Then
                ' The hidden mark column takes the point's temperature so the mark series plots on
                ' the temperature line.
                AryData(i, _markedEventHiddenDataColumn) = AryData(i, _tempColumn)
                hasMoreMarks = iter.MoveNext
            End If

        Next

        ' Writes the visible "X" for every mark index, independent of the enumerator above.
        For Each index As Integer In label.SoftDataMarkIndices
            AryData(index, _markedEventColumn) = "X"
        Next

        ' A stopped label marks its last point: the hidden stop column takes the last temperature
        ' and the mark column the stopped text, replacing any "X" written there.
        If label.IsStopped Then
            AryData(label.SoftDataPoints.Count - 1, _stoppedHiddenDataColumn) = AryData(label.SoftDataPoints.Count - 1, _tempColumn)
            AryData(label.SoftDataPoints.Count - 1, _markedEventColumn) = My.Resources.Stopped
        End If

        ' Each row of an excursion adds 5 minutes to the timer. Consecutive alerts restart at 5
        ' for every excursion, while cumulative alerts resume from these running totals, one for
        ' top and one for bottom. For a cumulative top alert with excursions over rows 10 to 12
        ' and 30 to 31, the rows show 0:05, 0:10, 0:15 and then 0:20, 0:25.
        indexUnderTime = 5
        indexOverTime = 5
        For Each excursion As Statistics.Excursion In label.Statistics.Excursions
            Dim excursionAlert As AlertSettings
            If excursion.IsTopAlertExcursion Then
                excursionAlert = label.Header.TopAlert
            Else
                excursionAlert = label.Header.BottomAlert
            End If

            If excursionAlert.IsConsecutive Then
                timerMinutes = 5
            Else
                timerMinutes = IIf(excursion.IsTopAlertExcursion, indexOverTime, indexUnderTime)
            End If

            For j As Integer = excursion.SoftDataStartIndex To excursion.SoftDataEndIndex
                ' The timer text goes into the top or bottom timer column by excursion type, with
                ' a leading space.
                AryData(j, IIf(excursion.IsTopAlertExcursion, _topAlertTimerColumn, _bottomAlertTimerColumn)) = " " & HoursMinutes(timerMinutes)
                timerMinutes += 5
                If excursion.IsTopAlertExcursion Then
                    indexOverTime = CInt(timerMinutes)
                Else
                    indexUnderTime = CInt(timerMinutes)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the header row and the table to the parsed-data sheet, colours excursion rows and
    ''' limit columns, hides columns that carry nothing, and queues the six series ranges
    ''' ExportLabel consumes. Excursion notes and the end-of-cool-down note go into AryData before
    ''' the single range write, so they land in column H. Throws InvalidOperationException without
    ''' soft data points, after the header is already on the sheet.
    ''' </summary>
    Public Sub CopyAryData(ByVal label As Label, ByRef AryData(,) As Object, ByVal displayCelsius As Boolean, ByVal displayPQI As Boolean)
        Dim AryColHead() As String
        Try
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture
            Dim bottomAlert As AlertSettings = label.Header.BottomAlert
            Dim topAlert As AlertSettings = label.Header.TopAlert

            'add header row
            ReDim AryColHead(11)
            ' Header cells follow the column constants; the array has 12 slots, and only the first
            ' 11 are written to A1:K1.
            AryColHead(_timeColumn) = My.Resources.TimeColumnLabel      'Put in Cell A1
            AryColHead(_tempColumn) = label.SerialNumber

            ' An enabled alert's caption is a resource format with the consecutive or cumulative
            ' word in slot 0, and it uses the upper or lower label by alert type, so a bottom
            ' alert of over type gets the upper label.
            If bottomAlert.IsOverAlertType IsNot Nothing Then
                AryColHead(_bottomAlertLimitColumn) = String.Format(IIf(bottomAlert.IsOverAlertType, My.Resources.UpperLimitLabel, My.Resources.LowerLimitLabel), IIf(bottomAlert.IsConsecutive, My.Resources.Consecutive, My.Resources.Cumulative))
                AryColHead(_bottomAlertTimerColumn) = GetOrderedAlertTimerLabel(bottomAlert, displayCelsius)
            Else
                AryColHead(_bottomAlertLimitColumn) = My.Resources.LowerLimitLabel 'Put in Cell C1
                AryColHead(_bottomAlertTimerColumn) = GetOrderedAlertTimerLabel(bottomAlert, displayCelsius)
            End If

            If topAlert.IsOverAlertType IsNot Nothing Then
                AryColHead(_topAlertLimitColumn) = String.Format(IIf(topAlert.IsOverAlertType, My.Resources.UpperLimitLabel, My.Resources.LowerLimitLabel), IIf(topAlert.IsConsecutive, My.Resources.Consecutive, My.Resources.Cumulative))
                AryColHead(_topAlertTimerColumn) = GetOrderedAlertTimerLabel(topAlert, displayCelsius)
            Else
                AryColHead(_topAlertLimitColumn) = My.Resources.UpperLimitLabel 'Put in Cell D1
                AryColHead(_topAlertTimerColumn) = GetOrderedAlertTimerLabel(topAlert, displayCelsius)
            End If

            AryColHead(_pqiColumn) = My.Resources.PQIRemainingString    'Put in Cell G1
            AryColHead(_alertLabelColumn) = My.Resources.Notes 'Put in Cell H1
            AryColHead(_markedEventColumn) = My.Resources.MarkedEvents  'Put in Cell I1
            AryColHead(_markedEventHiddenDataColumn) = "Marked Event Temperature"
            AryColHead(_stoppedHiddenDataColumn) = "Stop Event Temperature"

            ' Colouring happens on the sheet before the data write; the later Value assignment
            ' changes only values, so the font colours stay.
            For Each excursion As Statistics.Excursion In label.Statistics.Excursions
                Me.ColorExcursionData(excursion, AryData)
            Next

            ' A negative index means the cool-down period has not ended, so no end-of-cool-down
            ' note is written.
            If label.Statistics.SoftDataCoolDownEndIndex >= 0 Then
                AryData(label.Statistics.SoftDataCoolDownEndIndex, _alertLabelColumn) = My.Resources.EndOfCoolDownPeriod
            End If

            shtParsedData.Range("A1:K1").Value = AryColHead
            ' Freezing panes works through ActiveWindow, so the sheet must be active; splitting at
            ' column 0 and row 1 freezes only the header row.
            shtParsedData.Activate()
            shtParsedData.Range("A1").Select()
            With mExcelApp.ActiveWindow()
                .SplitColumn = _timeColumn
                .SplitRow = 1
                .FreezePanes = True
            End With

            If label.SoftDataPoints.Count <= 0 Then Throw New InvalidOperationException("ReceiveLabels does not call GraphTag if there is no data")
            ' Soft index i lands on sheet row i + 2, so 100 points fill A2:K101.
            shtParsedData.Range(String.Format("A2:K{0}", label.SoftDataPoints.Count + 1)).Value = AryData

            ' R1C1 ranges over the same rows; with 100 points the time range is R2C1:R101C1. The
            ' enqueue order must match the column walk in ExportLabel.
            mTimeSeriesRange = String.Format("R2C1:R{0}C1", label.SoftDataPoints.Count + 1)
            mDataSeriesRange.Enqueue(String.Format("R2C2:R{0}C2", label.SoftDataPoints.Count + 1))
            mDataSeriesNames.Enqueue(AryColHead(_tempColumn))
            mDataSeriesRange.Enqueue(String.Format("R2C3:R{0}C3", label.SoftDataPoints.Count + 1))
            mDataSeriesNames.Enqueue(AryColHead(_bottomAlertLimitColumn))
            mDataSeriesRange.Enqueue(String.Format("R2C4:R{0}C4", label.SoftDataPoints.Count + 1))
            mDataSeriesNames.Enqueue(AryColHead(_topAlertLimitColumn))
            mDataSeriesRange.Enqueue(String.Format("R2C7:R{0}C7", label.SoftDataPoints.Count + 1))
            mDataSeriesNames.Enqueue(AryColHead(_pqiColumn))
            mDataSeriesRange.Enqueue(String.Format("R2C10:R{0}C10", label.SoftDataPoints.Count + 1))
            ' The mark series is named with the visible mark column header, while its values come
            ' from hidden column J.
            mDataSeriesNames.Enqueue(AryColHead(_markedEventColumn))
            mDataSeriesRange.Enqueue(String.Format("R2C11:R{0}C11", label.SoftDataPoints.Count + 1))
            mDataSeriesNames.Enqueue(My.Resources.Stopped)

            ' The limit and timer columns of an enabled alert get dull red for over type or dull
            ' blue for under type: C and E for bottom, D and F for top.
            If bottomAlert.IsOverAlertType IsNot Nothing Then
                If bottomAlert.IsOverAlertType Then
                    shtParsedData.Range("C:C").Font.ColorIndex = _textColorDullRed
                    shtParsedData.Range("E:E").Font.ColorIndex = _textColorDullRed
                Else
                    shtParsedData.Range("C:C").Font.ColorIndex = _textColorDullBlue
                    shtParsedData.Range("E:E").Font.ColorIndex = _textColorDullBlue
                End If
            End If

            If topAlert.IsOverAlertType IsNot Nothing Then
                If topAlert.IsOverAlertType Then
                    shtParsedData.Range("D:D").Font.ColorIndex = _textColorDullRed
                    shtParsedData.Range("F:F").Font.ColorIndex = _textColorDullRed
                Else
                    shtParsedData.Range("D:D").Font.ColorIndex = _textColorDullBlue
                    shtParsedData.Range("F:F").Font.ColorIndex = _textColorDullBlue
                End If
            End If

            ' Hides columns of disabled alerts, PQI when it is not shown, and the mark column when
            ' there are neither marks nor a stop; J and K only feed the chart.
            If bottomAlert.IsOverAlertType Is Nothing Then shtParsedData.Columns("C:C").EntireColumn.Hidden = True
            If topAlert.IsOverAlertType Is Nothing Then shtParsedData.Columns("D:D").EntireColumn.Hidden = True
            If bottomAlert.IsOverAlertType Is Nothing Then shtParsedData.Columns("E:E").EntireColumn.Hidden = True
            If topAlert.IsOverAlertType Is Nothing Then shtParsedData.Columns("F:F").EntireColumn.Hidden = True

            If Not label.IsPQIEnabled Or Not displayPQI Then shtParsedData.Columns("G:G").EntireColumn.Hidden = True
            If label.Marks.Count = 0 And Not label.IsStopped Then shtParsedData.Columns("I:I").EntireColumn.Hidden = True

            shtParsedData.Columns("J:K").EntireColumn.Hidden = True
        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try
    End Sub

    ''' <summary>
    ''' Chooses one of four resource formats by consecutive versus cumulative and over versus under,
    ''' and fills it with the limit formatted in the display unit. CopyAryData also calls it for
    ''' disabled alerts; there IsOverAlertType is Nothing, which VB treats as False, so an under
    ''' branch is taken.
    ''' </summary>
    Public Function GetOrderedAlertTimerLabel(ByVal alertSettings As AlertSettings, ByVal displayCelsius As Boolean) As String
        GetOrderedAlertTimerLabel = ""

        Dim formatedTemperatureLimit As String = FormatTemperature(alertSettings.TemperatureLimit, displayCelsius)
        'The concept of consecutive timer is confusing to most users.  Therefore, the timer label needs to be as meaningful as possible.
        If alertSettings.IsConsecutive Then
            If alertSettings.IsOverAlertType Then
                'Have this timer catch consecutive time over alert type
                GetOrderedAlertTimerLabel = String.Format(My.Resources.ParsedDataConsecutiveOverTimerLabel, formatedTemperatureLimit)
            Else
                'Have this timer catch  consecutive time under alert type
                GetOrderedAlertTimerLabel = String.Format(My.Resources.ParsedDataConsecutiveUnderTimerLabel, formatedTemperatureLimit)
            End If
        Else
            If alertSettings.IsOverAlertType Then
                'Have this timer catch cumulative time over alert type
                GetOrderedAlertTimerLabel = String.Format(My.Resources.ParsedDataCumulativeOverTimerLabel, formatedTemperatureLimit)
            Else
                'Have this timer catch cumulative time under alert type
                GetOrderedAlertTimerLabel = String.Format(My.Resources.ParsedDataCumulativeUnderTimerLabel, formatedTemperatureLimit)
            End If
        End If
    End Function

    ''' <summary>
    ''' Lays out the summary sheet top to bottom, with startRow tracking the next row: shipping and
    ''' receipt details, label type and alerts, then, for an activated label with data, temperature
    ''' statistics, alert details and marked events. Each block is a heading row followed by rows
    ''' from AddSummaryData, and two rows are skipped before the next heading. Statistics read as
    ''' cool-down still active when SoftDataCoolDownEndIndex is negative.
    ''' </summary>
    Public Sub CopySummaryData(ByVal label As Label, ByVal receiptTimeZone As TimeZoneInfo, ByVal displayCelsius As Boolean)
        Dim startRow As Integer
        Dim data As New ArrayList
        Dim bottomAlert As AlertSettings = label.Header.BottomAlert
        Dim topAlert As AlertSettings = label.Header.TopAlert
        Dim hasSoftData As Boolean = label.DataPoints.Count > 0
        ' Is this about a received label but is for a label that was never activated
        Dim receivedButNotActivated As Boolean = (label.ReceivingInfo.ReceivedDateTime < label.Header.ActivationDate)

        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        ' Blocks start at row 4, below the title in A2; the serial number, activation date,
        ' location and received date then take rows 5 to 8.
        shtSummary.Range("A2").Value = My.Resources.t2ReportTitle

        'LabelInformation Start Row
        startRow = 4
        AddHeading(My.Resources.t2ShippingInformation, startRow)

        startRow += 1

        data.Add(New Object() {My.Resources.T2LabelSerialNumber, label.SerialNumber})
        AddSummaryData(data, startRow)
        startRow += 1
        data.Clear()

        shtSummary.Range(String.Format("A{0}", startRow)).Style = "PS Heading 2"

        shtSummary.Range(String.Format("A{0}", startRow)).Value = My.Resources.t2ActivationDate
        ' Without data, the activation cell holds the not-activated text instead of a date, so the
        ' plain style replaces the date style.
        If hasSoftData Then
            shtSummary.Range(String.Format("B{0}", startRow)).Style = "Summary Date"
        Else
            ' This seems to the only formating change to summary
            shtSummary.Range(String.Format("B{0}", startRow)).Style = "Summary"
        End If
        shtSummary.Range(String.Format("B{0}", startRow)).Value = IIf(hasSoftData, TimeZoneInfo.ConvertTimeFromUtc(label.Header.ActivationDate, receiptTimeZone), My.Resources.LabelNotActivated)

        startRow += 1
        data.Add(New Object() {My.Resources.t2RecvLoc, label.ReceivingInfo.ReceivedLocation})
        AddSummaryData(data, startRow)
        startRow += 1
        data.Clear()

        ' The received date and the time zone name are both taken at the received-or-stop moment,
        ' so the zone shows its daylight name only when that moment falls in daylight time.
        Dim receivedOrStopDateTime As DateTime = label.GetReceivedOrStopDate()

        shtSummary.Range(String.Format("A{0}", startRow)).Style = "PS Heading 2"

        shtSummary.Range(String.Format("A{0}", startRow)).Value = My.Resources.t2RecvDate
        shtSummary.Range(String.Format("B{0}", startRow)).Style = "Summary Date"
        shtSummary.Range(String.Format("B{0}", startRow)).Value = TimeZoneInfo.ConvertTimeFromUtc(receivedOrStopDateTime, receiptTimeZone)


        startRow += 1
        data.Add(New Object() {My.Resources.t2TimeZone, _
                               IIf(receiptTimeZone.IsDaylightSavingTime(receivedOrStopDateTime), _
                                   receiptTimeZone.DaylightName, _
                                   receiptTimeZone.StandardName)})

        ' Optional receiving fields appear only when filled, so every row below shifts with how
        ' many are present.
        If label.ReceivingInfo.PulpTemperature IsNot Nothing Then
            data.Add(New Object() {My.Resources.PulpTemperature, label.ReceivingInfo.PulpTemperature})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.ShipperName) Then
            data.Add(New Object() {My.Resources.ShipperName, label.ReceivingInfo.ShipperName})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.PONumber) Then
            data.Add(New Object() {My.Resources.PONumber, label.ReceivingInfo.PONumber})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.SalesOrderNumber) Then
            data.Add(New Object() {My.Resources.SalesOrderNumber, label.ReceivingInfo.SalesOrderNumber})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.CustomField1) Then
            data.Add(New Object() {_customField1Name, label.ReceivingInfo.CustomField1})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.CustomField2) Then
            data.Add(New Object() {_customField2Name, label.ReceivingInfo.CustomField2})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.CustomField3) Then
            data.Add(New Object() {_customField3Name, label.ReceivingInfo.CustomField3})
        End If
        If Not String.IsNullOrWhiteSpace(label.ReceivingInfo.CustomField4) Then
            data.Add(New Object() {_customField4Name, label.ReceivingInfo.CustomField4})
        End If

        ' A Notes caption and two blank rows close the list; these are the rows unlocked below.
        data.Add(New Object() {My.Resources.Notes})
        data.Add(New Object() {String.Empty})
        data.Add(New Object() {String.Empty})

        AddSummaryData(data, startRow)

        ' The last three B cells are unlocked so they stay editable after ProtectWorkbook. With
        ' only the time zone row before them, the list fills rows 9 to 12 and B10:B12 are
        ' unlocked.
        shtSummary.Range(String.Format("B{0}:B{1}", startRow + data.Count - 3, startRow + data.Count - 1)).Locked = False

        ' The warning goes on the row right after the list, inside the two-row gap before the next
        ' heading.
        If hasSoftData AndAlso receivedButNotActivated Then
            shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count)).Style = "Summary"
            shtSummary.Range(String.Format("A{0}", startRow + data.Count)).Value = My.Resources.ReceiptEarlierThanActivationDate
        End If

        startRow += 2 + data.Count

        'WeldaRio Label Type
        AddHeading(My.Resources.t2WeldaRioLabelType, startRow)

        startRow += 1
        data.Clear()
        ' The label type text is built from the part and customer numbers.
        data.Add(New Object() {My.Resources.t2LabelType, ZenleZa.Utility.GetProductNumberString(label.Header.PartNumber, label.Header.CustomerNumber)})
        data.Add(New Object() {My.Resources.t2CoolDownPeriod, HoursMinutes(label.Header.WaitBeforeAlert)})

        ' t2Alert2 shows the top alert and t2Alert1 the bottom alert. The colors applied after
        ' AddSummaryData follow this pairing through the offsets -2 and -1.
        data.Add(New Object() {My.Resources.t2Alert2, _
            If(topAlert.IsOverAlertType IsNot Nothing, _
             IIf(topAlert.IsOverAlertType, "Over", "Under") & " " & FormatTemperature(topAlert.TemperatureLimit, displayCelsius) & " " _
             & HoursMinutes(topAlert.DelayBeforeAlert) & " " _
             & IIf(topAlert.IsConsecutive, My.Resources.Consecutive, My.Resources.Cumulative) _
             , "NA") _
             })
        data.Add(New Object() {My.Resources.t2Alert1, _
            If(bottomAlert.IsOverAlertType IsNot Nothing, _
             IIf(bottomAlert.IsOverAlertType, "Over", "Under") & " " & FormatTemperature(bottomAlert.TemperatureLimit, displayCelsius) & " " _
             & HoursMinutes(bottomAlert.DelayBeforeAlert) & " " _
             & IIf(bottomAlert.IsConsecutive, My.Resources.Consecutive, My.Resources.Cumulative) _
             , "NA") _
             })

        AddSummaryData(data, startRow)

        ' Red marks over alerts and blue under alerts; rows of disabled alerts keep the style's
        ' colour.
        If topAlert.IsOverAlertType IsNot Nothing Then shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 2)).Font.ColorIndex = IIf(topAlert.IsOverAlertType, _textColorRed, _textColorBlue)
        If bottomAlert.IsOverAlertType IsNot Nothing Then shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 1)).Font.ColorIndex = IIf(bottomAlert.IsOverAlertType, _textColorRed, _textColorBlue)

        'temperature Information
        If hasSoftData And Not receivedButNotActivated Then
            startRow += 2 + data.Count
            AddHeading(My.Resources.t2TemperatureInformation, startRow)

            startRow += 1
            data.Clear()
            data.Add(New Object() {My.Resources.t2AverageTemperature, If(label.Statistics.SoftDataCoolDownEndIndex >= 0, FormatTemperature(label.Statistics.AverageTemperature, displayCelsius), My.Resources.CoolDownPeriodStillActive)})
            ' A standard deviation converts to Fahrenheit by the factor 1.8 alone, without the 32
            ' offset used for absolute temperatures, so it bypasses FormatTemperature.
            data.Add(New Object() {My.Resources.t2StdDev, If(label.Statistics.SoftDataCoolDownEndIndex >= 0, ZenleZa.Utility.FormatTemperatureString(CDec(IIf(displayCelsius, label.Statistics.StandardDeviation, label.Statistics.StandardDeviation * 1.8D)), displayCelsius), My.Resources.CoolDownPeriodStillActive)})
            data.Add(New Object() {My.Resources.t2MKT, If(label.Statistics.SoftDataCoolDownEndIndex >= 0, FormatTemperature(label.Statistics.MeanKineticTemperature, displayCelsius), My.Resources.CoolDownPeriodStillActive)})
            data.Add(New Object() {My.Resources.t2MaxTemper, If(label.Statistics.SoftDataCoolDownEndIndex >= 0, FormatTemperature(label.Statistics.MaximumTemperature, displayCelsius), My.Resources.CoolDownPeriodStillActive)})
            data.Add(New Object() {My.Resources.t2MinTemper, If(label.Statistics.SoftDataCoolDownEndIndex >= 0, FormatTemperature(label.Statistics.MinimumTemperature, displayCelsius), My.Resources.CoolDownPeriodStillActive)})
            data.Add(New Object() {String.Empty})
            ' Monitored minutes after the cool-down, at 5 minutes per soft data point. 100 points
            ' with the cool-down ending at index 19 give (100 - 1 - 19) * 5 = 400 minutes, the
            ' base of every percentage below.
            Dim totalTimeOfLabel As Integer = IIf(label.Statistics.SoftDataCoolDownEndIndex >= 0, (label.SoftDataPoints.Count - 1 - label.Statistics.SoftDataCoolDownEndIndex) * 5, 0)
            data.Add(New Object() {My.Resources.t2TotalTimeWithinLimits, IIf(label.Statistics.SoftDataCoolDownEndIndex >= 0, Percentage(label.Statistics.TimeWithinSpec / totalTimeOfLabel) & DaysHoursMinutes(label.Statistics.TimeWithinSpec), My.Resources.CoolDownPeriodStillActive)})

            ' Rows are added as top time, bottom time, top degree-minutes, bottom degree-minutes.
            ' A fresh array is added to the list before its cells are set, and since the list
            ' holds the reference, values assigned afterwards still appear when AddSummaryData
            ' runs.
            Dim timeOutsideRow(1) As Object
            Dim degreeMinutesRow(1) As Object
            timeOutsideRow(0) = My.Resources.t2TimeOutsideAlert2
            degreeMinutesRow(0) = My.Resources.t2DegreeMinutes2
            If topAlert.IsOverAlertType IsNot Nothing Then
                If label.Statistics.SoftDataCoolDownEndIndex >= 0 Then
                    timeOutsideRow(1) = Percentage(label.Statistics.TimeOutsideUpperAlert / totalTimeOfLabel) & DaysHoursMinutes(label.Statistics.TimeOutsideUpperAlert)
                    ' Degree-minutes arrive in Celsius and are converted by the library helper
                    ' when Fahrenheit is shown, then formatted with one decimal under Excel's
                    ' culture.
                    degreeMinutesRow(1) = CDec(IIf(displayCelsius, label.Statistics.AlertTopDegreeMinutes.Value, ZenleZa.Utility.DegreeMinutesCelsiusToFahrenheit(label.Statistics.AlertTopDegreeMinutes))).ToString("N1")
                Else
                    timeOutsideRow(1) = My.Resources.CoolDownPeriodStillActive
                    degreeMinutesRow(1) = My.Resources.CoolDownPeriodStillActive
                End If
            Else
                timeOutsideRow(1) = "NA"
                degreeMinutesRow(1) = "NA"
            End If
            data.Add(timeOutsideRow)
            timeOutsideRow = New Object(1) {}
            data.Add(timeOutsideRow)
            data.Add(degreeMinutesRow)
            degreeMinutesRow = New Object(1) {}

            timeOutsideRow(0) = My.Resources.t2TimeOutsideAlert1
            degreeMinutesRow(0) = My.Resources.t2DegreeMinutes1
            If bottomAlert.IsOverAlertType IsNot Nothing Then
                If label.Statistics.SoftDataCoolDownEndIndex >= 0 Then
                    timeOutsideRow(1) = Percentage(label.Statistics.TimeOutsideLowerAlert / totalTimeOfLabel) & DaysHoursMinutes(label.Statistics.TimeOutsideLowerAlert)
                    degreeMinutesRow(1) = CDec(IIf(displayCelsius, label.Statistics.AlertBottomDegreeMinutes.Value, ZenleZa.Utility.DegreeMinutesCelsiusToFahrenheit(label.Statistics.AlertBottomDegreeMinutes))).ToString("N1")
                Else
                    timeOutsideRow(1) = My.Resources.CoolDownPeriodStillActive
                    degreeMinutesRow(1) = My.Resources.CoolDownPeriodStillActive
                End If
            Else
                timeOutsideRow(1) = "NA"
                degreeMinutesRow(1) = "NA"
            End If
            data.Add(degreeMinutesRow)

            AddSummaryData(data, startRow)

            ' The offsets follow the add order above: count - 4 and count - 2 are the top alert
            ' rows, count - 3 and count - 1 the bottom ones.
            If topAlert.IsOverAlertType IsNot Nothing Then
                shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 4)).Font.ColorIndex = IIf(topAlert.IsOverAlertType, _textColorRed, _textColorBlue)
                shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 2)).Font.ColorIndex = IIf(topAlert.IsOverAlertType, _textColorRed, _textColorBlue)
            End If
            If bottomAlert.IsOverAlertType IsNot Nothing Then
                shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 3)).Font.ColorIndex = IIf(bottomAlert.IsOverAlertType, _textColorRed, _textColorBlue)
                shtSummary.Range(String.Format("A{0}:B{0}", startRow + data.Count - 1)).Font.ColorIndex = IIf(bottomAlert.IsOverAlertType, _textColorRed, _textColorBlue)
            End If

            startRow += 2 + data.Count
            AddHeading(My.Resources.t2DetailedAlertInformation, startRow)

            startRow += 1
            data.Clear()
            ' The alert count and a blank row come first; alert rows start right after them.
            data.Add(New Object() {My.Resources.t2TotalNumberOfAlerts, label.Statistics.NumberOfAlerts})
            data.Add(New Object() {String.Empty})

            AddSummaryData(data, startRow)

            startRow += data.Count

            ' One row per excursion that raised an alert, coloured by its alert type. The date
            ' cell links to column H of that alert's row on the parsed-data sheet, index + 2 as in
            ' CopyAryData, where the alert note sits.
            For Each excursion As Statistics.Excursion In label.Statistics.Excursions
                If excursion.IsAlertEvent Then
                    Dim newAlert As AlertSettings
                    If excursion.IsTopAlertExcursion Then
                        newAlert = label.Header.TopAlert
                    Else
                        newAlert = label.Header.BottomAlert
                    End If
                    shtSummary.Range(String.Format("A{0}", startRow)).Style = "PS Heading 2 Date"
                    shtSummary.Range(String.Format("B{0}", startRow)).Style = "Summary"
                    shtSummary.Range(String.Format("A{0}:B{0}", startRow)).Font.ColorIndex = IIf(newAlert.IsOverAlertType, _textColorRed, _textColorBlue)

                    shtSummary.Hyperlinks.Add(Anchor:=shtSummary.Range(String.Format("A{0}", startRow)), Address:="", SubAddress:="'" & shtParsedData.Name & "'!H" & (excursion.SoftDataAlertIndex + 2).ToString)
                    shtSummary.Range(String.Format("A{0}", startRow)).Value = TimeZoneInfo.ConvertTimeFromUtc(label.SoftDataPoints(excursion.SoftDataAlertIndex).Time, receiptTimeZone)
                    ' A consecutive alert shows its own excursion's duration; a cumulative one
                    ' shows the total time outside that limit, the same for every row of that
                    ' type.
                    shtSummary.Range(String.Format("B{0}", startRow)).Value = DaysHoursMinutes(IIf(newAlert.IsConsecutive, excursion.Duration, IIf(excursion.IsTopAlertExcursion, label.Statistics.TimeOutsideUpperAlert, label.Statistics.TimeOutsideLowerAlert))) & IIf(newAlert.IsOverAlertType, "  Over", "  Under")

                    startRow += 1
                End If
            Next


            If label.Marks.Count > 0 Then
                startRow += 2
                data.Clear()
                AddHeading(My.Resources.MarkedEvents, startRow)

                startRow += 1
                Dim index As Integer
                For Each index In label.SoftDataMarkIndices
                    shtSummary.Range(String.Format("A{0}", startRow)).Style = "PS Heading 2 Date"
                    shtSummary.Hyperlinks.Add(Anchor:=shtSummary.Range(String.Format("A{0}", startRow)), Address:="", SubAddress:="'" & shtParsedData.Name & "'!I" & (index + 2).ToString)
                    shtSummary.Range(String.Format("A{0}", startRow)).Value = TimeZoneInfo.ConvertTimeFromUtc(label.SoftDataPoints(index).Time, receiptTimeZone)
                    startRow += 1
                Next
            End If
        End If

        ' The chart sheet is activated and reset to A1 first, then the summary, so the workbook is
        ' left with the summary active.
        shtChart.Activate()
        shtChart.Range("A1").Select()

        shtSummary.Activate()
        shtSummary.Range("A1").Select()

        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Styles both A and B of the row as a level-1 heading and writes the title in A.
    ''' </summary>
    Private Sub AddHeading(ByVal title As String, ByVal row As Integer)
        shtSummary.Range(String.Format("A{0}:B{0}", row)).Style = "PS Heading 1"
        shtSummary.Range(String.Format("A{0}", row)).Value = title
    End Sub

    ''' <summary>
    ''' Writes one row per entry from startRow down. A one-item entry fills column A only and a
    ''' two-item entry fills A and B, with both cells styled either way. Callers compute their
    ''' colour and unlock offsets as startRow plus an entry's index.
    ''' </summary>
    Private Sub AddSummaryData(ByVal data As ArrayList, ByVal startRow As Integer)
        Dim range As String

        For i As Integer = 0 To data.Count - 1
            Dim entry() As Object = data.Item(i)
            If entry.Count = 1 Then
                range = "A{0}"
            Else
                range = "A{0}:B{0}"
            End If

            shtSummary.Range(String.Format("A{0}", startRow + i)).Style = "PS Heading 2"
            shtSummary.Range(String.Format("B{0}", startRow + i)).Style = "Summary"
            shtSummary.Range(String.Format(range, startRow + i)).Value = entry
        Next
    End Sub

    ''' <summary>
    ''' Takes a Celsius value and returns display text in the chosen unit; asInteger is passed
    ''' through to the formatter.
    ''' </summary>
    Public Function FormatTemperature(ByVal tempCelsius As Decimal, ByVal displayCelsius As Boolean, Optional ByVal asInteger As Boolean = False) As String
        Dim displayTemp As Decimal = ScaleTemperature(displayCelsius, tempCelsius)
        Return ZenleZa.Utility.FormatTemperatureString(displayTemp, displayCelsius, asInteger)
    End Function

    'If the elapsed time is greater than 24 hours and Excel treats the cell as a DATE/TIME format,
    'the "Hour(s)" section of the time format may be wrapped back around to "00".
    'An easy way to fix this is creating a function to convert hours to a string
    'HOUR:MINUTE Format
    Public Function HoursMinutes(ByVal minutes As Long) As String
        ' Integer division gives whole hours and Mod the minutes, padded to two digits: 125 gives
        ' "2:05", and 1530 gives "25:30", with hours not wrapped at 24.
        Return (minutes \ 60).ToString & ":" & (minutes Mod 60).ToString("00")
    End Function

    Public Function DaysHoursMinutes(ByVal minutes As Long) As String
        ' 1530 minutes give "1 Day(s) 1 hour(s) 30 minute(s)": 1530 \ 1440 = 1, (1530 Mod 1440) \
        ' 60 = 90 \ 60 = 1, and 1530 Mod 60 = 30. Minutes are not zero-padded.
        Return (minutes \ 1440).ToString & " Day(s) " & ((minutes Mod 1440) \ 60).ToString & " hour(s) " & (minutes Mod 60).ToString("0") & " minute(s)"
    End Function

    Public Function Percentage(ByVal number As Single) As String
        ' P1 formats a fraction as a percentage with one decimal under the current thread culture,
        ' which is Excel's culture when called from CopySummaryData; the two trailing spaces
        ' separate it from the duration appended after it.
        Return String.Format("{0:P1}  ", number)
    End Function

    ''' <summary>
    ''' Writes an over or under note at the alert row when the excursion raised an alert, and
    ''' colours the excursion's sheet rows, columns A to H, red or blue by its alert type. Rows are
    ''' index + 2, so an excursion over indices 10 to 12 colours A12:H14. The note goes into AryData
    ''' and reaches the sheet only when CopyAryData writes the array.
    ''' </summary>
    Public Sub ColorExcursionData(ByVal excursion As Statistics.Excursion, ByVal AryData(,) As Object)
        Try
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture

            If excursion.IsAlertEvent Then AryData(excursion.SoftDataAlertIndex, _alertLabelColumn) = IIf(excursion.AlertSettings.IsOverAlertType, "Over", "Under") & " Temperature"
            Dim SourceDataRange As String = String.Format("A{0}:H{1}", excursion.SoftDataStartIndex + 2, excursion.SoftDataEndIndex + 2)
            If excursion.AlertSettings.IsOverAlertType Then
                shtParsedData.Range(SourceDataRange).Font.ColorIndex = _textColorRed
            Else
                shtParsedData.Range(SourceDataRange).Font.ColorIndex = _textColorBlue
            End If
        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try
    End Sub

    ''' <summary>
    ''' Builds a multi-line chart title: the serial line, a PQI line with the last point's remaining
    ''' PQI when shown, a blank line, and a daylight-saving warning when needed. It also adds a
    ''' notes text box at the plot area's left edge, level with the title.
    ''' </summary>
    Public Sub SetupGraphTitle(ByVal label As Label, ByVal receiptTimeZone As TimeZoneInfo, ByVal displayPQI As Boolean)
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        Dim chartTitle As String = String.Format(My.Resources.GraphTitleLabelID, mSerialNumber)

        ' Add daylight saving hour warning unless receieved date is in the same daily save as when the label was activated
        Dim receivedOrStopDateTime As DateTime = label.GetReceivedOrStopDate()
        ' True only when exactly one of activation and received-or-stop falls in daylight time for
        ' the receipt zone.
        Dim hasDaylightSavingHourWarning As Boolean = Not (receiptTimeZone.IsDaylightSavingTime(label.Header.ActivationDate.Value) = receiptTimeZone.IsDaylightSavingTime(receivedOrStopDateTime))


        If displayPQI And label.IsPQIEnabled Then
            'vbLf rather than vbCr separates the lines of the chart title
            chartTitle = chartTitle & vbLf & My.Resources.PQIRemainingEquals & Format(label.SoftDataPoints.Last.PQIPercent, "0.00%")
            chartTitle = chartTitle & vbLf
        Else
            chartTitle = chartTitle & vbLf
        End If
        If hasDaylightSavingHourWarning Then
            chartTitle = chartTitle & vbLf & My.Resources.DaylightSavingTimeWarning
        End If

        chEmbeddedChart.ChartTitle.Characters.Text = chartTitle

        ' The title position is set only on Excel 2007 or later, and any failure is ignored so the
        ' export continues.
        Try
            If mExcelVersion >= 2007 Then chEmbeddedChart.ChartTitle.Position = -4105
        Catch ex As Exception
        End Try

        With chEmbeddedChart.Shapes.AddTextBox(1, chEmbeddedChart.PlotArea.Left, chEmbeddedChart.ChartTitle.Top, 150, 30)
            .TextFrame.Characters.Text = My.Resources.ChartNotesHeader
        End With

        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Sets fonts and captions on both primary axes, spaces category labels and ticks by point
    ''' count, lets the value axis scale itself, and fixes the secondary axis to 0 to 1 when PQI is
    ''' graphed. The time axis caption uses the zone name at the received-or-stop moment, as the
    ''' summary does.
    ''' </summary>
    Public Sub SetupAxes(ByVal label As Label, ByVal receiptTimeZone As TimeZoneInfo, ByVal displayCelsius As Boolean, ByVal displayPQI As Boolean)
        Dim secondaryValueAxis As Object
        'Make Table#1 horizontal axis title visible
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        With chEmbeddedChart.Axes(1, 1) 'excelPrimary
            .HasTitle = True
            With .AxisTitle
                .Font.Name = "Arial"
                .Font.Size = 10
                .Font.Bold = True
                Dim receivedOrStopDateTime As DateTime = label.GetReceivedOrStopDate()
                Dim DateRange As String = "Time: " & IIf(receiptTimeZone.IsDaylightSavingTime(receivedOrStopDateTime), receiptTimeZone.DaylightName, receiptTimeZone.StandardName)

                .Caption = DateRange
            End With
            ' Aims at about 10 labels and 20 tick marks across the axis; with 250 points, every
            ' 25th point is labelled.
            If label.SoftDataPoints.Count < 10 Then
                .TickLabelSpacing = 1
            Else
                .TickLabelSpacing = label.SoftDataPoints.Count / 10
            End If
            If label.SoftDataPoints.Count < 20 Then
                .TickMarkSpacing = 1
            Else
                .TickMarkSpacing = label.SoftDataPoints.Count / 20
            End If
        End With

        With chEmbeddedChart.Axes(2, 1)
            .HasTitle = True
            With .AxisTitle
                .Font.Name = "Arial"
                .Font.Size = 10
                .Font.Bold = True
                If displayCelsius Then
                    .Caption = String.Format(My.Resources.GraphTemperatureAxis, "C")
                Else
                    .Caption = String.Format(My.Resources.GraphTemperatureAxis, "F")
                End If
            End With
            .MinimumScaleIsAuto = True
            .MaximumScaleIsAuto = True
            .MajorUnitIsAuto = True
            .MinorUnitIsAuto = True
            ' Read after the auto flags are set, so the category axis crosses at the automatic
            ' minimum, along the bottom of the plot.
            .CrossesAt = .MinimumScale
        End With


        ' PQI values are fractions, the same ones the title formats as percentages, so 0 to 1
        ' spans 0 to 100 percent.
        If displayPQI And label.IsPQIEnabled Then
            secondaryValueAxis = chEmbeddedChart.Axes(2, 2) 'xlSecondary
            secondaryValueAxis.MaximumScale = 1
            secondaryValueAxis.MinimumScale = 0
        End If

        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    'Color the alert lines blue for below, red for above
    Public Sub ColorAlertLines(ByVal Label As Label)
        ' Uses template positions 2 and 3 directly, which match the limit series only while no
        ' earlier series has been deleted.
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        ColorAlertLine(Label.Header.BottomAlert, _bottomAlertSeriesIndex)
        ColorAlertLine(Label.Header.TopAlert, _topAlertSeriesIndex)
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Colours an enabled alert's line by type, ColorIndex 3 (the value of _textColorRed) for over
    ''' and 5 for under, with the same border weight and marker setting both ways. A disabled alert
    ''' leaves the series untouched, and seriesNum must be the series' current position in the
    ''' collection.
    ''' </summary>
    Public Sub ColorAlertLine(ByVal alert As AlertSettings, ByVal seriesNum As Integer)
        ' Changes the coloring for one of the two alert lines
        ' Do not change anything if the alert is disabled
        If alert.IsOverAlertType IsNot Nothing Then
            If alert.IsOverAlertType Then
                With chEmbeddedChart.SeriesCollection(seriesNum)
                    .border.ColorIndex = 3
                    .border.Weight = -4138
                    .MarkerStyle = -4142
                End With
            Else
                With chEmbeddedChart.SeriesCollection(seriesNum)
                    .border.ColorIndex = 5
                    .border.Weight = -4138
                    .MarkerStyle = -4142
                End With
            End If
        End If
    End Sub

    'Note: This code has been modified to be compatible with Excel 97-2010 & a French Excel Version (Excel Culture) vs. an English Application Culture
    ''' <summary>
    ''' Adds the zoom tool to the chart. The logic for the zoom tool is defined on the Parsed Data spreadsheet
    ''' </summary>
    ''' <param name="displayPQI">DisplayPQI= True | False</param>
    Public Sub AddZoomTool(ByVal displayPQI As Boolean, ByVal label As Label)
        Dim dataRows As Integer
        Dim dynamicRangeReference As String
        Dim dynamicRangeRefers As String
        ' The last data row on the parsed sheet is Count + 1, since data starts at row 2.
        Dim line As Integer = label.SoftDataPoints.Count + 1
        ' These placeholders and dataColumn feed the trace in the Catch; each is reset right after
        ' use, so the trace shows what was being built when a failure occurred.
        dynamicRangeRefers = "notSet"
        Dim namesRefer As String
        Dim valuesRefer As String
        Dim xValuesRefer As String = "notSet"
        valuesRefer = "notSet"
        namesRefer = "notSet"
        Dim dataColumn As Integer = -10101

        Thread.CurrentThread.CurrentCulture = m_ExcelCulture

        Try
            With shtChart
                ' Draws the zoom panel on the chart sheet with form controls at fixed point
                ' positions; the two drop-downs list the parsed time column and write the chosen
                ' position to L2 and M2 of this sheet.
                .Range("D33:O37").Interior.ColorIndex = 17
                .Shapes.AddFormControl(4, 192, 420, 480, 38).TextFrame.Characters.Text = "WeldaRio Zoom Tool"
                .Shapes.AddFormControl(5, 210, 434, 85, 20).TextFrame.Characters.Text = "Start Date and Time:"

                Dim parsedTimeData As String = String.Format("'{0}'!$A2:$A${1}", shtParsedData.Name, line)

                With .Shapes.AddFormControl(2, 298, 434, 120, 14)
                    .ControlFormat.ListFillRange = parsedTimeData
                    .ControlFormat.LinkedCell = "L2"
                    .ControlFormat.DropDownLines = 20
                End With

                .Shapes.AddFormControl(5, 438, 434, 85, 20).TextFrame.Characters.Text = "End Date and Time:"

                With .Shapes.AddFormControl(2, 518, 434, 120, 14)
                    .ControlFormat.ListFillRange = parsedTimeData
                    .ControlFormat.LinkedCell = "M2"
                    .ControlFormat.DropDownLines = 20
                End With

                ' The defaults select every point: L2 = 1 is the first row and M2 = line - 1 =
                ' Count the last, so the named ranges start at full length.
                .Range("L2").Value = 1
                .Range("M2").Value = line - 1

                dataRows = line - 1
                Dim i As Integer = 0
                ' Adds one name per graphed column, numbered from 0 in order: DynamicRange0 is
                ' time, DynamicRange1 temperature, then the enabled limit columns. The chart loop
                ' below uses the same conditions, so name i pairs with series i.
                For q As Integer = 0 To _stoppedHiddenDataColumn

                    dataColumn = q
                    If q = _timeColumn Or q = _tempColumn Or _
                       q = _bottomAlertLimitColumn And label.Header.BottomAlert.IsOverAlertType IsNot Nothing Or _
                       q = _topAlertLimitColumn And label.Header.TopAlert.IsOverAlertType IsNot Nothing Then

                        dynamicRangeReference = "=OFFSET('" & shtParsedData.Name & "'!$A$1:$A$" & line & ", 1, " & q & ", " _
                            & dataRows & ", 1)"
                        ' The name covers M2 - L2 + 1 rows, starting L2 rows below row 1. The
                        ' drop-downs store the 1-based position in a list that starts at row 2, so
                        ' position p is sheet row p + 1. For example, L2 = 3 and M2 = 10 select
                        ' rows 4 to 11, eight points. The column offset q is the parsed data
                        ' column, 0 for time; the name's number i counts only the names added so far.
                        dynamicRangeRefers = "=OFFSET('" & shtParsedData.Name & "'!$A$1:$A$" & line & ", '" & shtChart.Name & "'!$L$2, " & q _
                            & ", '" & shtChart.Name & "'!$M$2 - '" & shtChart.Name & "'!$L$2 + 1" & ", 1)"
                        namesRefer = "DynamicRange" & i.ToString
                        ' The name is added to the chart sheet's Names, so it is scoped to that
                        ' sheet and referenced through the sheet's name below.
                        .Names.Add(Name:="DynamicRange" & i.ToString, RefersTo:=dynamicRangeRefers)
                        dynamicRangeRefers = "NotSet" : namesRefer = "NotSet"
                        i += 1
                    End If
                Next
            End With

            ' Rebinds each temperature or limit series to its name, with DynamicRange0 as X
            ' values. PQI, mark and stop series bound earlier are deleted instead; i is not
            ' advanced after a deletion, because the next series moves into that position.
            With chEmbeddedChart
                Dim i As Integer = 1
                For q As Integer = 1 To _stoppedHiddenDataColumn
                    dataColumn = q
                    If q = _tempColumn _
                    Or q = _bottomAlertLimitColumn And label.Header.BottomAlert.IsOverAlertType IsNot Nothing _
                    Or q = _topAlertLimitColumn And label.Header.TopAlert.IsOverAlertType IsNot Nothing Then
                        With .SeriesCollection(i)

                            xValuesRefer = String.Format("='{0}'!DynamicRange0", shtChart.Name)
                            valuesRefer = String.Format("='{0}'!DynamicRange" & i.ToString, shtChart.Name)
                            .XValues = xValuesRefer
                            .Values = valuesRefer
                            xValuesRefer = "NotSet" : valuesRefer = "NotSet"
                            i = i + 1
                        End With
                    ElseIf q = _pqiColumn And displayPQI And label.IsPQIEnabled Or _
                           q = _markedEventHiddenDataColumn And label.Marks.Count >= 1 And mExcelVersion > 2003 Or _
                           q = _stoppedHiddenDataColumn And label.IsStopped And mExcelVersion > 2003 Then
                        .SeriesCollection(i).Delete()
                    End If
                Next
            End With
        Catch ex As Exception
            ' A failure here, such as a formula Excel rejects under its language setting, leaves
            ' the chart partly rebound; the trace and message appear once per exporter, and the
            ' export carries on.
            If _zoomMessage = False Then
                Utility.TraceException("AddZoomTool exception: " & _
                    "Culture=" & System.Threading.Thread.CurrentThread.CurrentCulture.ToString & _
                    " DataCol = " & dataColumn & _
                    " DynamicRangeReference=<" & dynamicRangeRefers & _
                    "> XValues=<" & xValuesRefer & _
                    "> Values=<" & valuesRefer & _
                    "> Names=<" & namesRefer & ">", _
                    ex, False)
                MsgBox("The Microsoft Excel regional language setting does not support the graphing zoom tool. This feature has been disabled.", MsgBoxStyle.OkOnly, "WeldaRio Zoom Tool Not Supported")
                _zoomMessage = True
            End If
        End Try
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Makes the hidden Excel instance visible.
    ''' </summary>
    Public Sub ShowExcel()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        mExcelApp.Visible = True
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Discards any open workbook without saving, then quits the Excel instance this exporter
    ''' started.
    ''' </summary>
    Public Sub CleanupExcel()
        Me.CloseExcelFileWithoutSaving()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        mExcelApp.Quit()
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    'Save and close the workbook
    Public Sub SaveExcelFile(ByVal filePath As String, ByVal labelHasData As Boolean)
        ' Hides the raw data, chooses the sheet the file opens on, protects the sheets, saves and
        ' closes the workbook. mWorkbook is Nothing afterwards, so a later
        ' CloseExcelFileWithoutSaving does nothing.
        Try
            Thread.CurrentThread.CurrentCulture = m_ExcelCulture
            'Hide the raw data page before saving
            shtRawData.Visible = 0

            ' With data, the chart sheet, found by its serial-number name, is selected and its
            ' chart activated; without data, the parsed-data and chart sheets get visibility value
            ' 2 and the summary is activated.
            If labelHasData Then
                mWorkbook.Sheets(mSerialNumber).Select()
                mWorkbook.ActiveSheet.ChartObjects(1).Activate()
            Else
                shtParsedData.Visible = 2
                shtChart.Visible = 2
                shtSummary.Activate()
            End If

            ProtectWorkbook()

            Try
                ' The first attempt passes an explicit file format and, on failure, a plain SaveAs
                ' is tried. If that fails too, the workbook is closed, the first exception is
                ' traced, and a new exception naming the serial number and path is thrown.
                mWorkbook.SaveAs(filePath, fileformat:=56)
            Catch ex As Exception
                Try
                    mWorkbook.SaveAs(filePath)
                Catch exx As Exception
                    'Bug OPS-545:  Handle Excel COMException errors when they happen
                    mWorkbook.Close()
                    mWorkbook = Nothing
                    Dim shortErrorMessage As String = "Error: Could not save Excel workbook - SerialNumber='" & mSerialNumber & "' file='" & filePath & "'"
                    Utility.TraceException("SaveExcelFile: " & shortErrorMessage, ex, False)
                    Throw New Exception(shortErrorMessage & " Exception='" & ex.Message & "'" & Environment.NewLine & My.Resources.IfTheProblemPersists)
                End Try
            End Try

            mWorkbook.Close()
            mWorkbook = Nothing

        Finally
            Thread.CurrentThread.CurrentCulture = m_AppCulture
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Celsius value unchanged when toCelsius is True, otherwise converts it to
    ''' Fahrenheit.
    ''' </summary>
    Private Function ScaleTemperature(ByVal toCelsius As Boolean, ByVal celciusTemp As Decimal) As Decimal
        Return IIf(toCelsius, celciusTemp, ZenleZa.Utility.CelsiusToFahrenheit(celciusTemp))
    End Function

    ''' <summary>
    ''' Does nothing when no workbook is open, so it may follow a successful SaveExcelFile.
    ''' </summary>
    Public Sub CloseExcelFileWithoutSaving()
        Thread.CurrentThread.CurrentCulture = m_ExcelCulture
        If Not mWorkbook Is Nothing Then
            mWorkbook.Close(SaveChanges:=False)
            mWorkbook = Nothing
        End If
        Thread.CurrentThread.CurrentCulture = m_AppCulture
    End Sub

    ''' <summary>
    ''' Set after the first Dispose call, so Excel is quit at most once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Excel is quit only when disposing is True; a call with False only marks the object
        ' disposed.
        If Not Me.disposedValue Then
            If disposing Then
                CleanupExcel()
            End If
        End If
        disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
