Imports Xunit
Imports ZenleZa
Imports GaldeLin

''' <summary>
''' Runs the reader through the HIDagent stand-in, whose labels are the files of one folder.
''' </summary>
Public Class ReaderTests
    ''' <summary>
    ''' Shared fields are set before first use, so the folder and the variable naming it exist
    ''' before any test talks to the reader.
    ''' </summary>
    Private Shared ReadOnly Folder As String = CreateReaderFolder()

    Private Shared Function CreateReaderFolder() As String
        ' A new GUID per run keeps this folder apart from any earlier run's files.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "weldario-reader-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Environment.SetEnvironmentVariable("WELDARIO_READER_FOLDER", path)
        Return path
    End Function

    ''' <summary>
    ''' Puts these label memories on the reader and lists what it finds.
    ''' </summary>
    Private Shared Function UseLabels(ParamArray memories()() As Byte) As List(Of ConnectedDeviceInfo)
        ' Old files are removed so the reader lists exactly the given memories, as label0.bin,
        ' label1.bin and so on in argument order; the tests expect that order as the label index.
        For Each file In IO.Directory.GetFiles(Folder)
            IO.File.Delete(file)
        Next
        For i As Integer = 0 To memories.Length - 1
            IO.File.WriteAllBytes(IO.Path.Combine(Folder, "label" & i & ".bin"), memories(i))
        Next
        Dim devices As New List(Of ConnectedDeviceInfo)
        ' The status call must succeed, returning 0, before its list is used.
        Assert.Equal(0UI, WeldaRioReaderInterface.Instance.GetDeviceStatus(devices))
        Return devices
    End Function

    <Fact>
    Public Sub LabelsAreListedWithSerialsAndBlocks()
        Dim longLabel As New LabelImage With {.Serial = "CD5678"}
        For i As Integer = 1 To 40
            ' 40 entries need two data blocks, so this label reports 4 blocks against the default
            ' label's 3.
            longLabel.AddPoint(i / 2D)
        Next

        Dim devices = UseLabels(New LabelImage().Build(), longLabel.Build())

        Dim reader = Assert.Single(devices)
        Assert.Equal(DeviceType.Reader, reader.DeviceType)
        Assert.Equal({2, 1, 0}, {reader.DeviceVersion.MajorVersion, reader.DeviceVersion.MinorVersion, reader.DeviceVersion.BuildNumber})
        Assert.Equal({"AB1234 0 3", "CD5678 1 4"}, reader.LabelInformation.Select(Function(l) l.SerialNumber & " " & l.Index & " " & l.NumDataBlocks))
    End Sub

    <Fact>
    Public Sub DownloadedLabelParsesToItsFile()
        Dim image As New LabelImage With {.Serial = "EF9012"}
        image.SetAlert(True, 6D, True, True, 20)
        For Each t In {3.5D, 7.25D, -4D}
            ' Three points with count 2 plus a mark make four entries, one data block, so three
            ' blocks in all are downloaded. 7.25 is stored as 72 tenths.
            image.AddPoint(t, 2)
        Next
        image.AddMark()
        Dim labelInfo = UseLabels(image.Build())(0).LabelInformation(0)
        Dim blocks As New List(Of String)
        Dim onStatus = Sub(sender As Object, e As UpdateStatusEventArgs) blocks.Add(e.StatusCode.ToString() & " " & e.AdditionalStatus)
        ' The reader instance is shared, so the handler is removed right after the download to
        ' keep other tests' statuses out of this list.
        AddHandler WeldaRioReaderInterface.Instance.UpdateStatus, onStatus

        Dim raw As RawLabel = Nothing
        Dim result = WeldaRioReaderInterface.Instance.GetRawLabel(labelInfo, raw)
        RemoveHandler WeldaRioReaderInterface.Instance.UpdateStatus, onStatus

        Assert.Equal(0UI, result)
        Assert.Equal({"DownloadingLabelBlock 1", "DownloadingLabelBlock 2", "DownloadingLabelBlock 3"}, blocks)
        Dim label As Label = Nothing
        Assert.Equal(0UI, raw.Parse(label))
        Assert.Equal("EF9012", label.SerialNumber)
        Assert.Equal({3.5D, 7.2D, -4D}, label.DataPoints.Select(Function(p) p.Temperature))
        Assert.Equal(1, label.Marks.Count)
        Assert.Equal(6D, label.Header.TopAlert.TemperatureLimit)
    End Sub

    <Fact>
    Public Sub WrongLabelChecksumNamesItsBlock()
        Dim memory = New LabelImage().Build()
        ' Flipping a data bit in header block 1 leaves the download working; only parsing reports
        ' the checksum error, carrying block 1.
        memory(64 + 10) = memory(64 + 10) Xor CByte(&H40)
        Dim labelInfo = UseLabels(memory)(0).LabelInformation(0)

        Dim raw As RawLabel = Nothing
        Assert.Equal(0UI, WeldaRioReaderInterface.Instance.GetRawLabel(labelInfo, raw))
        Dim label As Label = Nothing
        Assert.Equal(PDIError.LABELCHECKSUMINVALID Or 1UI, raw.Parse(label))
    End Sub

    <Fact>
    Public Sub ClearReaderErasesItsLabels()
        ' Two labels are put on the reader so that clearing it has more than one to remove.
        UseLabels(New LabelImage().Build(), New LabelImage With {.Serial = "XY0001"}.Build())

        Assert.Equal(0UI, WeldaRioReaderInterface.Instance.ClearReader())

        Dim devices As New List(Of ConnectedDeviceInfo)
        Assert.Equal(0UI, WeldaRioReaderInterface.Instance.GetDeviceStatus(devices))
        Assert.Empty(Assert.Single(devices).LabelInformation)
    End Sub
End Class
