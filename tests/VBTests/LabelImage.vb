''' <summary>
''' Test helper: builds a label's memory from readable values, as RawLabel lays it out: 64-byte
''' blocks of 62 data bytes, the block id and the label checksum.
''' </summary>
Public Class LabelImage
    Public Property Activated As New DateTime(2026, 3, 1, 8, 0, 0, DateTimeKind.Utc)
    Public Property Serial As String = "AB1234"
    Public Property PartNumber As String = "PN1234"
    Public Property CustomerNumber As String = "0042"
    Public Property FirmwareMajor As Byte = 5
    Public Property HeaderSize As Short = 128
    Public Property WaitBeforeAlertMinutes As Integer
    Public Property MaxTimeBetweenWrites As Byte = 15
    Public Property MemorySize As Integer = 8192
    Public Property PQICoefficients As Single() = {0, 0, 0}
    ''' <summary>
    ''' The write pointer to store; Nothing stores the one the entries give.
    ''' </summary>
    Public Property NextAddress As Integer?
    Private ReadOnly _entries As New List(Of Byte())
    Private _isStopped As Boolean
    Private ReadOnly _alerts As New Dictionary(Of Boolean, Object())

    ''' <summary>
    ''' The temperature is kept as a 12-bit count of tenths: its low 4 bits go into the high nibble
    ''' of byte 0, and bits 4 to 11 go into byte 1. The count is ORed into the low nibble, so only 0
    ''' to 15 leaves the temperature bits alone. CInt rounds half to even, so 4.5 gives 45
    ''' (&amp;H2D), stored as &amp;HD0 Or count and &amp;H02, while 7.25 gives 72 and reads back as
    ''' 7.2.
    ''' </summary>
    Public Sub AddPoint(ByVal temperature As Decimal, Optional ByVal count As Byte = 1)
        Dim tenths As Integer = CInt(temperature * 10)
        _entries.Add({CByte(((tenths And &HF) << 4) Or count), CByte((tenths >> 4) And &HFF)})
    End Sub

    ''' <summary>
    ''' A mark is the same zero pair as a stop; only the stopped flag written by Build tells the two
    ''' apart.
    ''' </summary>
    Public Sub AddMark()
        _entries.Add({0, 0})
    End Sub

    Public Sub AddStop()
        _entries.Add({0, 0})
        _isStopped = True
    End Sub

    ''' <summary>
    ''' Keyed by the top flag, so calling it again for the same alert replaces the earlier setting.
    ''' </summary>
    Public Sub SetAlert(ByVal top As Boolean, ByVal limit As Decimal, ByVal over As Boolean, ByVal consecutive As Boolean, ByVal delayMinutes As Integer)
        _alerts(top) = {limit, over, consecutive, delayMinutes}
    End Sub

    Public Function Build() As Byte()
        ' Each data block holds 31 two-byte entries. (count + 30) \ 31 rounds up, and there is
        ' always at least one data block: no entries gives 2 + 1 = 3 blocks, and 40 entries gives
        ' 2 + 2 = 4.
        Dim headerBlocks As Integer = HeaderSize \ 64
        Dim blocks As Integer = headerBlocks + Math.Max(1, (_entries.Count + 30) \ 31)
        ' Logical addresses count 62 data bytes a block; a header field at raw offset r is at r + 2.
        Dim logical(blocks * 62 - 1) As Byte
        ' Data bytes with no entry stay &HFF.
        For i As Integer = headerBlocks * 62 To logical.Length - 1
            logical(i) = &HFF
        Next

        ' The header date is written 8 minutes early and one 8-minute unit is added at logical 8,
        ' and the tests expect the parsed activation date to equal Activated.
        Dim headerDate As DateTime = Activated.AddMinutes(-8)
        Dim dateBytes() As Integer = {headerDate.Year - 2000, headerDate.Month, headerDate.Day, headerDate.Hour, headerDate.Minute, headerDate.Second}
        For i As Integer = 0 To 5
            logical(2 + i) = CByte(dateBytes(i))
        Next
        logical(8) = 1 ' one 8-minute unit after the header date
        For i As Integer = 0 To 2
            BitConverter.GetBytes(PQICoefficients(i)).CopyTo(logical, 15 + 4 * i)
        Next
        ' The wait is stored in 5-minute units, truncated, so 7 minutes stores 1.
        logical(27) = CByte(WaitBeforeAlertMinutes \ 5)
        For Each alert In _alerts
            ' Raw offsets hold the limit, the flags and the delay: 28/32/34 for the top alert and
            ' 30/33/68 for the bottom; the +2 turns each into a logical address. The limit is a
            ' Short in tenths (-2.5 gives -25). The flag byte has &H4 for over or &H8 for under,
            ' plus &H2 when not consecutive. The delay is in 5-minute units.
            Dim at() As Integer = If(alert.Key, {28, 32, 34}, {30, 33, 68})
            Dim v() As Object = alert.Value
            BitConverter.GetBytes(CShort(v(0) * 10)).CopyTo(logical, at(0) + 2)
            logical(at(1) + 2) = CByte(If(v(1), &H4, &H8) Or If(v(2), 0, &H2))
            BitConverter.GetBytes(CUShort(v(3) \ 5)).CopyTo(logical, at(2) + 2)
        Next
        logical(38) = MaxTimeBetweenWrites
        Dim last As Integer = _entries.Count - 1
        ' With no entries this is HeaderSize; otherwise it is the raw address of the last entry.
        ' For 5 entries, last = 4 gives 128 + 0 + 8 = 136.
        Dim nextAddress As Integer = If(Me.NextAddress, If(last < 0, HeaderSize, HeaderSize + 64 * (last \ 31) + 2 * (last Mod 31)))
        BitConverter.GetBytes(CUShort(nextAddress)).CopyTo(logical, 39)
        BitConverter.GetBytes(CUShort(MemorySize)).CopyTo(logical, 41)
        Text.Encoding.ASCII.GetBytes(Serial).CopyTo(logical, 43)
        BitConverter.GetBytes(HeaderSize).CopyTo(logical, 50)
        Text.Encoding.ASCII.GetBytes(PartNumber).CopyTo(logical, 52)
        Text.Encoding.ASCII.GetBytes(CustomerNumber).CopyTo(logical, 58)
        logical(65) = FirmwareMajor
        logical(66) = CByte(If(_isStopped, &H20, 0))

        ' Precedence makes this 128 - (256 \ 64) = 124, the logical start of the first data block,
        ' because each header block loses two raw bytes.
        Dim first As Integer = HeaderSize - 2 * HeaderSize \ 64
        For k As Integer = 0 To last
            _entries(k).CopyTo(logical, first + 2 * k)
        Next

        Dim memory(blocks * 64 - 1) As Byte
        For b As Integer = 0 To blocks - 1
            ' The checksum starts at the block id, adds the 62 data bytes and keeps the low 8
            ' bits; a one-bit change in any data byte changes it.
            Dim sum As Integer = b
            For i As Integer = 0 To 61
                memory(b * 64 + i) = logical(b * 62 + i)
                sum += logical(b * 62 + i)
            Next
            memory(b * 64 + 62) = CByte(b)
            memory(b * 64 + 63) = CByte(sum And 255)
        Next
        Return memory
    End Function

    ''' <summary>
    ''' Adds each 64-byte block of a memory image to a RawLabel, as a device interface does.
    ''' </summary>
    Public Shared Function ToRawLabel(ByVal memory() As Byte) As ZenleZa.RawLabel
        Dim raw As New ZenleZa.RawLabel()
        ' Bytes after the last whole 64-byte block are ignored.
        For b As Integer = 0 To memory.Length \ 64 - 1
            Dim data(61) As Byte
            Array.Copy(memory, b * 64, data, 0, 62)
            raw.AddBlock(memory(b * 64 + 62), memory(b * 64 + 63), data)
        Next
        Return raw
    End Function

    ''' <summary>
    ''' Returns the parser's code, 0 when it parsed cleanly, and the label through the ByRef
    ''' argument.
    ''' </summary>
    Public Function Parse(ByRef label As ZenleZa.Label) As UInteger
        Return ToRawLabel(Build()).Parse(label)
    End Function
End Class
