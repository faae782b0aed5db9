''' <summary>
''' Part of the Excel stand-in: reads what a workbook starts with from an Excel 97 template (.xlt),
''' a compound file whose Workbook stream holds BIFF8 records: the sheets with their states, the
''' named cell styles, and each embedded chart with its number of series.
''' </summary>
Friend Class Template
    Public ReadOnly SheetNames As New List(Of String)
    Public ReadOnly SheetStates As New List(Of Integer)
    Public ReadOnly StyleNames As New List(Of String)
    ''' <summary>
    ''' For each sheet, the series count of each chart embedded in it.
    ''' </summary>
    Public ReadOnly ChartSeries As New List(Of List(Of Integer))

    Public Sub New(ByVal path As String)
        Dim records() As Byte = ReadStream(File.ReadAllBytes(path), "Workbook")
        Dim substreams As New Stack(Of Integer)
        Dim position As Integer = 0
        While position + 4 <= records.Length
            Dim id As Integer = BitConverter.ToUInt16(records, position)
            Dim length As Integer = BitConverter.ToUInt16(records, position + 2)
            Dim data As Integer = position + 4
            position = data + length
            Select Case id
                Case &H809 ' BOF: 5 globals, &H10 worksheet, &H20 chart
                    Dim kind As Integer = BitConverter.ToUInt16(records, data + 2)
                    If kind = &H10 Then ChartSeries.Add(New List(Of Integer))
                    If kind = &H20 AndAlso substreams.Count > 0 Then ChartSeries(ChartSeries.Count - 1).Add(0)
                    substreams.Push(kind)
                Case &HA ' EOF
                    substreams.Pop()
                Case &H1003 ' SERIES
                    Dim charts = ChartSeries(ChartSeries.Count - 1)
                    charts(charts.Count - 1) += 1
                Case &H85 ' BOUNDSHEET: position, state, type, name
                    SheetStates.Add(records(data + 4))
                    SheetNames.Add(ReadString(records, data + 8, records(data + 6)))
                Case &H293 ' STYLE: built-in styles carry no name
                    If (BitConverter.ToUInt16(records, data) And &H8000) = 0 Then
                        StyleNames.Add(ReadString(records, data + 5, BitConverter.ToUInt16(records, data + 2)))
                    End If
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Characters follow a flag byte: 1 for two bytes a character, 0 for one.
    ''' </summary>
    Private Shared Function ReadString(ByVal records() As Byte, ByVal flagIndex As Integer, ByVal count As Integer) As String
        If (records(flagIndex - 1) And 1) = 1 Then Return Text.Encoding.Unicode.GetString(records, flagIndex, count * 2)
        Return Text.Encoding.GetEncoding(28591).GetString(records, flagIndex, count)
    End Function

    ''' <summary>
    ''' Reads a stream of a compound file by its directory entry name, following the sector chain of
    ''' the allocation table (streams below the mini-stream cutoff are not read).
    ''' </summary>
    Private Shared Function ReadStream(ByVal file() As Byte, ByVal name As String) As Byte()
        Dim sectorSize As Integer = 1 << BitConverter.ToUInt16(file, &H1E)
        Dim fat As New List(Of Integer)
        For i As Integer = 0 To BitConverter.ToInt32(file, &H2C) - 1
            Dim fatSector As Integer = BitConverter.ToInt32(file, &H4C + 4 * i)
            For j As Integer = 0 To sectorSize \ 4 - 1
                fat.Add(BitConverter.ToInt32(file, (fatSector + 1) * sectorSize + 4 * j))
            Next
        Next
        Dim chain = Function(sector As Integer) As Byte()
                        Dim bytes As New MemoryStream()
                        While sector >= 0
                            bytes.Write(file, (sector + 1) * sectorSize, sectorSize)
                            sector = fat(sector)
                        End While
                        Return bytes.ToArray()
                    End Function
        Dim directory() As Byte = chain(BitConverter.ToInt32(file, &H30))
        For entry As Integer = 0 To directory.Length - 128 Step 128
            Dim nameLength As Integer = BitConverter.ToUInt16(directory, entry + &H40)
            If nameLength > 2 AndAlso Text.Encoding.Unicode.GetString(directory, entry, nameLength - 2) = name Then
                Dim size As Integer = BitConverter.ToInt32(directory, entry + &H78)
                If size < BitConverter.ToInt32(file, &H38) Then Throw New InvalidDataException(name & " is in the mini stream")
                Dim stream() As Byte = chain(BitConverter.ToInt32(directory, entry + &H74))
                ReDim Preserve stream(size - 1)
                Return stream
            End If
        Next
        Throw New InvalidDataException("No " & name & " stream")
    End Function
End Class
