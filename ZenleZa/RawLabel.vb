''' <summary>
''' Turns the blocks read from a temperature-logging label into a parsed Label and a packed raw byte
''' image. Callers add blocks in label order with AddBlock and then call Parse. Parse builds the raw
''' image and has the nested header class copy and decode the header blocks. It then decodes the
''' logged data points that follow the header and checks every block's label and reader checksums.
''' The header class reads the blocks through its own checksum-free copy, while ParseData reads the
''' same blocks through GetByte. Results are UInt32 PDIError codes, with zero meaning success.
''' </summary>
Public Class RawLabel

    ''' <summary>
    ''' Header size, next address and EEPROM size are raw byte offsets in this unit, where each
    ''' 64-byte block carries 2 checksum bytes.
    ''' </summary>
    Public Const RAWBLOCKSIZE As Byte = 64                 'Size of a block as it is stored in memory. This includes the label checksum and reader checksum.
    Public Const BLOCKSIZE As Byte = RAWBLOCKSIZE - 2      'Size of a block without checksums.
    ''' <summary>
    ''' In ParseData, each count unit of a data point moves the next point's timestamp on by this
    ''' many minutes.
    ''' </summary>
    Public Const MINUTESPERCOUNT As Byte = 5

    ''' <summary>
    ''' The list index is used as the block's position by GetByte, by the header copy and in
    ''' checksum error codes, so blocks must be added in label order.
    ''' </summary>
    Private _rawData As List(Of RawBlock)

    ''' <summary>
    ''' One block's data bytes together with its id and checksums; both checksums cover the id and
    ''' every data byte.
    ''' </summary>
    Private Class RawBlock
        Private _blockID As Integer
        Private _labelCheckSum As Byte
        Private _readerCheckSum As Byte?
        Private _data As Byte()

        ''' <summary>
        ''' CByte raises OverflowException for any value outside 0..255.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal labelChecksum As Byte, ByVal readerChecksum As Byte, ByVal data() As Integer)
            Dim byteData(data.Length - 1) As Byte

            For c As Integer = 0 To data.Length - 1
                byteData(c) = CByte(data(c))
            Next

            InitializeRawBlock(id, labelChecksum, readerChecksum, byteData)
        End Sub

        ''' <summary>
        ''' No reader checksum is stored, so ValidateReaderChecksum passes for this block.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal labelChecksum As Byte, ByVal data() As Byte)
            InitializeRawBlock(id, labelChecksum, Nothing, data)
        End Sub

        Private Sub InitializeRawBlock(ByVal id As Integer, ByVal labelChecksum As Byte, ByVal readerChecksum As Byte?, ByVal data() As Byte)
            Me._blockID = id
            Me._labelCheckSum = labelChecksum
            Me._readerCheckSum = readerChecksum
            Me._data = data
        End Sub

        ''' <summary>
        ''' Passes when the block has no reader checksum. Otherwise the reader checksum plus the id
        ''' plus the data must be 0 modulo 256.
        ''' </summary>
        Public Function ValidateReaderChecksum() As Boolean
            If _readerCheckSum.HasValue Then
                If Not ValidateChecksum(_readerCheckSum.Value) Then
                    Return False
                End If
            End If

            Return True
        End Function

        Public Function ValidateLabelChecksum() As Boolean
            ' Negating the label checksum modulo 256 turns the zero-sum test into an equality: the
            ' low byte of id plus data must equal the stored checksum. Example: id 1 with data
            ' summing 0x20F gives 0x10. A stored 0x10 becomes 0xF0, and 0xF0 + 0x210 = 0x300,
            ' whose low byte is 0.
            If Not ValidateChecksum(CByte(256 - _labelCheckSum And 255)) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The sum is kept in an Integer, so it cannot overflow before masking.
        ''' </summary>
        Private Function ValidateChecksum(ByVal checksum As Byte) As Boolean
            Dim checkDigit As Integer

            checkDigit = checksum
            checkDigit += _blockID

            For c As Integer = 0 To _data.Length - 1
                checkDigit += _data(c)
            Next

            'only care about the lowest byte
            checkDigit = checkDigit And 255

            If checkDigit = 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub CopyDataWithoutChecksum(ByRef bufferIndex As Integer, ByRef buffer() As Byte)
            Dim startDataIndex As Integer

            ' Block 0's first two data bytes are not part of the header copy, so every _rawHeader
            ' offset sits two below the same byte's index in block 0.
            startDataIndex = IIf(_blockID = 0, 2, 0)
            ' bufferIndex is passed ByRef, so consecutive calls fill the buffer contiguously; the
            ' caller must size the buffer.
            For dataIndex As Integer = startDataIndex To _data.Length - 1
                buffer(bufferIndex) = _data(dataIndex)
                bufferIndex += 1
            Next
        End Sub

        ''' <summary>
        ''' Writes the data, then the id and the label checksum, and keeps no reader checksum.
        ''' GetRawData gives each block exactly RAWBLOCKSIZE bytes, so the data must be BLOCKSIZE
        ''' bytes long.
        ''' </summary>
        Public Sub CopyDataWithChecksum(ByRef bufferIndex As Integer, ByRef buffer() As Byte)
            For dataIndex As Integer = 0 To _data.Length - 1
                buffer(bufferIndex) = _data(dataIndex)
                bufferIndex += 1
            Next

            buffer(bufferIndex) = CByte(_blockID)
            bufferIndex += 1
            buffer(bufferIndex) = _labelCheckSum
            bufferIndex += 1
        End Sub

        ''' <summary>
        ''' The index counts within this block's data, including block 0's two leading bytes.
        ''' </summary>
        Public Function GetByte(ByVal i As Integer) As Byte
            Return _data(i)
        End Function
    End Class

    ''' <summary>
    ''' Decodes the header area. Initialize must succeed before ParseHeader, GetNextAddress or
    ''' IsNextAddressCorrupt are used. Offsets in this class index _rawHeader, not raw addresses.
    ''' </summary>
    Private Class RawHeader
        Private _maxTimeBetweenWrites As Byte
        Private _nextAddressLocation As Integer
        Private _sizeOfEEPROM As Integer
        Private _sizeOfHeader As Int16
        Private _numBlocksInLabel As Integer
        ''' <summary>
        ''' Stays Nothing for firmware below 5, whose header has no stop bit.
        ''' </summary>
        Private _isStopBitSet As Boolean?
        Private Const ADDRESSLABELFWMAJORVERSIONADDRESS = 63
        Private Const ADDRESSLABELFWMINORVERSIONADDRESS = 62
        Private _rawHeader() As Byte
        Private _labelFWMajorVersion As Byte
        Private _labelFWMinorVersion As Byte

        Public ReadOnly Property SizeOfEEPROM As Integer
            Get
                Return _sizeOfEEPROM
            End Get
        End Property

        Public ReadOnly Property MaxTimeBetweenWrites As Byte
            Get
                Return _maxTimeBetweenWrites
            End Get
        End Property

        Public ReadOnly Property SizeOfHeader As Short
            Get
                Return _sizeOfHeader
            End Get
        End Property

        Public ReadOnly Property IsStopBitSet As Boolean?
            Get
                Return _isStopBitSet
            End Get
        End Property

        Public Function Initialize(ByVal dataBlocks As List(Of RawBlock)) As UInt32
            Dim blockIndex As Integer = 0
            Dim rawHeaderIndex As Integer = 0

            ' This rejects fewer than two blocks.
            If dataBlocks.Count * RAWBLOCKSIZE < 128 Then
                Return PDIError.LABELDATAINSUFFICIENT 'The label is completely empty
            End If

            Dim headerSize(1) As Byte
            For i As Integer = 0 To headerSize.Length - 1
                ' The header size comes from bytes 50 and 51 of block 0's data and is decoded by
                ' BitConverter in machine byte order.
                headerSize(i) = dataBlocks(0).GetByte(50 + i)
            Next
            _sizeOfHeader = BitConverter.ToInt16(headerSize, 0)
            ' Accepted sizes are 128, 192, 256, 320, 384, 448 and 512.
            If _sizeOfHeader < 128 OrElse _sizeOfHeader > 512 OrElse _sizeOfHeader Mod RAWBLOCKSIZE <> 0 Then
                Return PDIError.SIZEOFHEADERINVALID
            Else
                ' Length = header bytes minus two checksum bytes per block minus the two bytes
                ' block 0 skips; 2 * size \ RAWBLOCKSIZE binds as (2 * size) \ RAWBLOCKSIZE.
                ' Example: 128 gives 128 - 4 - 2 = 122 = 60 + 62, exactly what the copy loop fills.
                ReDim _rawHeader(_sizeOfHeader - 2 - 2 * _sizeOfHeader \ RAWBLOCKSIZE - 1)
            End If

            ' Every block of the header must have been read.
            If dataBlocks.Count * RAWBLOCKSIZE < _sizeOfHeader Then
                Return PDIError.LABELDATAINSUFFICIENT 'the header is missing some data
            End If

            ' Kept for the EEPROM size check and for the next-address range check.
            _numBlocksInLabel = dataBlocks.Count
            'add raw header data from each block, excluding the last two bytes of each, until the size of the raw header has been created
            'NOTE: these bytes are still after the header, so we don't need to track the location of them
            While rawHeaderIndex < _rawHeader.Length
                ' The ByRef index carries over between blocks. Because _rawHeader is sized
                ' exactly, the loop ends at a block boundary.
                dataBlocks(blockIndex).CopyDataWithoutChecksum(rawHeaderIndex, _rawHeader)
                blockIndex += 1
            End While

            _labelFWMajorVersion = _rawHeader(ADDRESSLABELFWMAJORVERSIONADDRESS)
            _labelFWMinorVersion = _rawHeader(ADDRESSLABELFWMINORVERSIONADDRESS)

            ' Labels with major firmware below 3 are rejected. The minor version is still used by
            ' ParseHeader.
            If _labelFWMajorVersion < 3 Then
                Return PDIError.LABELVERSIONNOTSUPPORTED
            End If

            Return 0UI
        End Function

        ''' <summary>
        ''' Problems that are not fatal do not stop parsing. Each later check overwrites result, so
        ''' the last problem found is the one returned, and the serial number check comes last.
        ''' </summary>
        Public Function ParseHeader(ByVal label As Label) As UInt32
            Dim activationDate As DateTime
            Dim minutesSinceActivated As UInt32
            Dim lastSecond As Byte
            Dim secondsPer As Integer
            Dim result As UInt32

            Try
                ' Bytes 0..5 hold the date. An impossible month or day makes the DateTime
                ' constructor throw ArgumentOutOfRangeException, which is caught as
                ' ArgumentException.
                activationDate = GetDateFromHeader(0)
            Catch ex As ArgumentException
                Return PDIError.LABELPROGRAMMINGDATEINVALID
            End Try

            If activationDate > New DateTime(2008, 3, 30, 1, 0, 0) And activationDate <= New DateTime(2008, 7, 1, 6, 0, 0) Then
                'any label with activation date between the above was activated during daylight savings time and the date was incorrectly recorded
                activationDate = activationDate.AddHours(-1)
            End If

            ' Bytes 6 and 7 give the low 16 bits of the counter. On newer firmware, byte 9 adds
            ' bits 16 to 23.
            minutesSinceActivated = BitConverter.ToUInt16(_rawHeader, 6)

            'firmware version is 4.16 or later or label version is V5 or later
            If (((_labelFWMajorVersion = 4) And (_labelFWMinorVersion >= 16)) Or (_labelFWMajorVersion >= 5)) Then
                minutesSinceActivated += CUInt(_rawHeader(9)) << 16
            End If

            'If the activation time was stored as 0, assume it can no longer be used
            If minutesSinceActivated = 0 Then
                minutesSinceActivated = 1
            End If

            lastSecond = _rawHeader(8)
            ' Each counter unit is 8 minutes. Byte 8 adds 15 seconds per unit on firmware 3 and 20
            ' seconds otherwise. Example: a counter of 3 with byte 8 = 2 on firmware 4 adds 24
            ' minutes and 40 seconds.
            activationDate = activationDate.AddMinutes(minutesSinceActivated * 8)

            If (_labelFWMajorVersion = 3) Then
                secondsPer = 15
            Else
                secondsPer = 20
            End If

            activationDate = activationDate.AddSeconds(lastSecond * secondsPer)

            If lastSecond > 0 Or minutesSinceActivated > 0 Then
                label.Header.ActivationDate = activationDate
            Else
                label.Header.ActivationDate = Nothing
            End If

            ' Three Singles of four bytes each, at offsets 13, 17 and 21.
            label.Header.PQICoefficientA = BitConverter.ToSingle(_rawHeader, 13)
            label.Header.PQICoefficientB = BitConverter.ToSingle(_rawHeader, 17)
            label.Header.PQICoefficientC = BitConverter.ToSingle(_rawHeader, 21)

            ' Byte 25 is scaled by 5. CByte raises OverflowException when the product exceeds 255,
            ' which happens for a stored value above 51.
            label.Header.WaitBeforeAlert = CByte(_rawHeader(25) * 5)
            _maxTimeBetweenWrites = _rawHeader(36)
            _nextAddressLocation = BitConverter.ToUInt16(_rawHeader, 37)
            _sizeOfEEPROM = BitConverter.ToUInt16(_rawHeader, 39)

            ' The EEPROM must be at least as large as all the bytes that were read.
            If SizeOfEEPROM < _numBlocksInLabel * RAWBLOCKSIZE Then
                Return PDIError.SIZEOFEEPROMINVALID
            End If

            _isStopBitSet = Nothing
            'in labels FW version 5 and higher, there is a stop bit in the header
            If _labelFWMajorVersion >= 5 Then
                _isStopBitSet = False
                ' The stop bit is bit 0x20 of byte 64.
                If (_rawHeader(64) And &H20) = &H20 Then
                    _isStopBitSet = True
                End If
            End If

            result = 0UI

            With label.Header
                ' An invalid part number means the customer number is never parsed and is set to
                ' zeros. An invalid customer number overwrites the part number with zeros. Either
                ' both numbers are valid or both are zero-filled.
                If Not GetValidHeaderString(50, 6, .PartNumber) Then
                    .CustomerNumber = "0000" 'default to 0000 if part number is not valid
                    result = PDIError.PRODUCTNUMBERINVALID
                ElseIf Not GetValidHeaderString(56, 4, .CustomerNumber) Then
                    .PartNumber = "000000" 'default to 000000 if customer number is not valid
                    result = PDIError.PRODUCTNUMBERINVALID
                End If
            End With

            ' Arguments are the offsets of the temperature limit, the alert register and the delay
            ' count.
            ParseAlert(label.Header.BottomAlert, 30, 33, 68)
            ParseAlert(label.Header.TopAlert, 28, 32, 34)

            ' If either limit falls outside -49..99, both alerts are disabled.
            If IsTemperatureOutOfAllowedRange(label.Header.BottomAlert.TemperatureLimit) Or _
                        IsTemperatureOutOfAllowedRange(label.Header.TopAlert.TemperatureLimit) Then
                result = PDIError.ALERTTEMPERATUREINVALID
                DisableAlert(label.Header.BottomAlert)
                DisableAlert(label.Header.TopAlert)
            End If

            ' A bad pointer is only flagged here; GetNextAddress substitutes a fallback value when
            ' data is read.
            If IsNextAddressCorrupt() Then
                result = PDIError.NEXTADDRESSINVALID
            End If

            If Not GetValidSerialNumberString(41, 6, label.SerialNumber) Then
                result = PDIError.SERIALNUMBERINVALID
            End If

            Return result
        End Function

        ''' <summary>
        ''' Every character is checked before any is appended. On failure, the string is exactly
        ''' length zeros.
        ''' </summary>
        Public Function GetValidHeaderString(ByVal address As Integer, ByVal length As Integer, ByRef headerString As String) As Boolean
            Dim retVal As Boolean = True
            headerString = ""
            For lIndex As Integer = 0 To length - 1
                If Not IsValidHeaderStringCharacter(_rawHeader(address + lIndex)) Then
                    'if an invalid character is found, flag a bad string
                    retVal = False
                    Exit For
                End If
            Next

            If retVal Then
                Try
                    For lIndex As Integer = 0 To length - 1
                        headerString &= ChrW(_rawHeader(address + lIndex))
                    Next
                Catch ex As Exception
                    Utility.TraceException("GetValidHeaderString: Unusable character found", ex, False)
                    retVal = False
                End Try
            End If

            If Not retVal Then
                For lIndex As Integer = 0 To length - 1
                    headerString &= "0"
                Next
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Same scheme as GetValidHeaderString, except that a space is allowed at index 0, so "
        ''' A1234" is accepted.
        ''' </summary>
        Public Function GetValidSerialNumberString(ByVal address As Integer, ByVal length As Integer, ByRef headerString As String) As Boolean
            Dim retVal As Boolean = True
            headerString = ""
            For lIndex As Integer = 0 To length - 1
                If Not IsValidSerialNumberCharacter(_rawHeader(address + lIndex), lIndex) Then
                    'if an invalid character is found, flag a bad string
                    retVal = False
                    Exit For
                End If
            Next

            If retVal Then
                Try
                    For lIndex As Integer = 0 To length - 1
                        headerString &= ChrW(_rawHeader(address + lIndex))
                    Next
                Catch ex As Exception
                    Utility.TraceException("GetValidSerialNumberString: Unusable Serial Number character found", ex, False)
                    retVal = False
                End Try
            End If

            If Not retVal Then
                For lIndex As Integer = 0 To length - 1
                    headerString &= "0"
                Next
            End If

            Return retVal
        End Function

        Private Sub ParseAlert(ByVal alert As AlertSettings, ByVal tempAlertLimitAddr As Integer, ByVal alertRegAddr As Integer, ByVal alertCountLimitAddr As Integer)
            ' The limit is stored as a signed Int16 in tenths of a degree, so 255 becomes 25.5.
            alert.TemperatureLimit = (BitConverter.ToInt16(_rawHeader, tempAlertLimitAddr) / 10)

            ' Bit 0x2 clear means consecutive.
            alert.IsConsecutive = Not ((_rawHeader(alertRegAddr) And &H2) <> 0)

            ' Bit 0x4 means over and is checked first, so it wins when bit 0x8 (under) is also
            ' set. With neither bit set, the alert type is Nothing.
            If (_rawHeader(alertRegAddr) And &H4) Then
                alert.IsOverAlertType = True
            ElseIf (_rawHeader(alertRegAddr) And &H8) Then
                alert.IsOverAlertType = False
            Else
                alert.IsOverAlertType = Nothing
            End If

            alert.IsTriggered = (_rawHeader(alertRegAddr) And &H10)

            ' The UInt16 delay count is scaled by 5.
            alert.DelayBeforeAlert = BitConverter.ToUInt16(_rawHeader, alertCountLimitAddr) * 5
        End Sub

        Private Sub DisableAlert(ByVal alert As AlertSettings)
            ' Zero limit, consecutive, no type, not triggered and no delay.
            alert.TemperatureLimit = Decimal.Zero
            alert.IsConsecutive = True
            alert.IsOverAlertType = Nothing
            alert.IsTriggered = False
            alert.DelayBeforeAlert = 0
        End Sub

        Private Function GetDateFromHeader(ByVal index As Integer) As DateTime
            Dim nYear As Integer
            Dim nMonth As Integer
            Dim nDay As Integer
            Dim nHour As Integer
            Dim nMin As Integer
            Dim nSec As Integer
            Dim byteIndex As Integer = 0
            Dim dateString As String = ""

            Do
                ' Str renders each non-negative byte with a leading space, so the string starts
                ' with a space. Split therefore yields an empty first element, which is why two
                ' MoveNext calls are needed to reach the year.
                dateString += Str(_rawHeader(index + byteIndex))          'Reads Year, Month, Days, Hours, Minutes, Seconds
                byteIndex += 1                                            'from Header into string dateString
            Loop While byteIndex <= 5

            Dim newDateTime As String() = dateString.Split(Chr(32))  'use a blank space as delimiter and split into variables

            Dim enumNewDateTime As IEnumerator = newDateTime.GetEnumerator

            enumNewDateTime.MoveNext()        'to first variable
            enumNewDateTime.MoveNext()        'to second variable

            nYear = CInt(Val(enumNewDateTime.Current))    '(second variable is the year in this case)
            ' The year byte is an offset from 2000. The result is tagged as UTC.
            nYear += 2000
            enumNewDateTime.MoveNext()                                'to the next variable
            nMonth = CInt(Val(enumNewDateTime.Current))   '(nMonths)
            enumNewDateTime.MoveNext()                                'to the next variable
            nDay = CInt(Val(enumNewDateTime.Current))     '(nDays)
            enumNewDateTime.MoveNext()                                'to the next variable
            nHour = CInt(Val(enumNewDateTime.Current))    '(nHours)

            enumNewDateTime.MoveNext()                                'to the next variable
            nMin = CInt(Val(enumNewDateTime.Current))     '(Minutes)
            enumNewDateTime.MoveNext()                                'to the next variable
            nSec = CInt(Val(enumNewDateTime.Current))     '(Seconds)

            Dim activationDate As New DateTime(nYear, nMonth, nDay, nHour, nMin, nSec, DateTimeKind.Utc)
            Return activationDate
        End Function

        Public Function GetNextAddress() As Integer
            If IsNextAddressCorrupt() Then
                ' For a corrupt pointer, the fallback is the raw end of the blocks that were read.
                Return _numBlocksInLabel * RAWBLOCKSIZE
            Else
                Return _nextAddressLocation
            End If
        End Function

        Public Function IsNextAddressCorrupt() As Boolean
            ' A valid pointer lies from SizeOfHeader up to the raw size of the blocks read, with
            ' both ends allowed.
            Return _nextAddressLocation > _numBlocksInLabel * RAWBLOCKSIZE Or _nextAddressLocation < SizeOfHeader
        End Function

        Public Function IsValidHeaderStringCharacter(ByVal ascCode As Byte) As Boolean
            ' Only A-Z and 0-9 are allowed.
            Return (ascCode >= &H41 And ascCode <= &H5A Or _
                    ascCode >= &H30 And ascCode <= &H39)
        End Function

        Public Function IsValidSerialNumberCharacter(ByVal ascCode As Byte, ByVal index As Integer) As Boolean
            Return (ascCode >= &H41 And ascCode <= &H5A Or _
                    ascCode >= &H30 And ascCode <= &H39 Or _
                    ascCode = &H20 And index = 0)
        End Function

    End Class

    ''' <summary>
    ''' One instance per RawLabel; it keeps the state from the last Initialize and ParseHeader,
    ''' which ParseData and GetNumberOfDataPoints read.
    ''' </summary>
    Private _header As New RawHeader

#Region "public methods"

    Public Sub New()
        _rawData = New List(Of RawBlock)
    End Sub

    Public Sub AddBlock(ByVal id As Integer, ByVal labelChecksum As Byte, ByVal readerChecksum As Byte, ByVal data() As Integer)
        _rawData.Add(New RawBlock(id, labelChecksum, readerChecksum, data))
    End Sub

    Public Sub AddBlock(ByVal id As Integer, ByVal labelChecksum As Byte, ByVal data() As Byte)
        _rawData.Add(New RawBlock(id, labelChecksum, data))
    End Sub

    Public Function Parse(<System.Runtime.InteropServices.Out()> ByRef label As Label) As UInt32
        Dim labelCheckSumIndex As UInt32?
        Dim readerChecksumIndex As UInt32?
        Dim result As UInt32

        label = New Label
        ' The raw image is filled before any validation, so the caller gets it on every return
        ' path.
        label.RawData = GetRawData()

        result = _header.Initialize(_rawData)

        ' An empty or short label returns at once, without checksum checks.
        If result = PDIError.LABELDATAINSUFFICIENT Then
            Return result
        End If

        ' If Initialize reports a fatal error, header and data parsing are skipped, but the
        ' checksums are still checked.
        If (result And PDIError.FATALERRORMASK) = 0UI Then
            result = _header.ParseHeader(label)

            If (result And PDIError.FATALERRORMASK) = 0UI Then
                Dim dataParseResult As UInt32
                dataParseResult = ParseData(label)

                ' The numerically larger of the two codes is kept.
                If dataParseResult > result Then
                    result = dataParseResult
                End If
            End If
        End If

        ' The label checksum is checked first and returns immediately, so it takes precedence over
        ' a reader checksum failure.
        labelCheckSumIndex = ValidateLabelChecksums()
        If labelCheckSumIndex IsNot Nothing Then
            ' The code is ORed with the index of the first failing block, and with the earlier
            ' result only if that result is fatal. Example: block 3 failing after a non-fatal
            ' result gives LABELCHECKSUMINVALID Or 3.
            Return PDIError.LABELCHECKSUMINVALID Or labelCheckSumIndex.Value Or CUInt(IIf((result And PDIError.FATALERRORMASK) <> 0UI, result, 0))
        End If

        readerChecksumIndex = ValidateReaderChecksums()
        If readerChecksumIndex IsNot Nothing Then
            ' This replaces the result in the same way as the label checksum case, dropping an
            ' earlier non-fatal code.
            result = PDIError.READERCHECKSUMINVALID Or readerChecksumIndex.Value Or CUInt(IIf((result And PDIError.FATALERRORMASK) <> 0UI, result, 0))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the first failing block, or Nothing when all blocks pass.
    ''' </summary>
    Public Function ValidateLabelChecksums() As UInt32?
        For c As Integer = 0 To _rawData.Count - 1
            If Not _rawData(c).ValidateLabelChecksum() Then
                Return CType(c, UInt32?)
            End If
        Next

        Return Nothing
    End Function

    Public Function ValidateReaderChecksums() As UInt32?
        For c As Integer = 0 To _rawData.Count - 1
            If Not _rawData(c).ValidateReaderChecksum() Then
                Return CType(c, UInt32?)
            End If
        Next

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Bounds in whole degrees; both ends are allowed.
    ''' </summary>
    Private Const MINIMUMTEMPERATURE As Integer = -49
    Private Const MAXIMUMTEMPERATURE As Integer = 99

    Public Function ParseData(ByVal label As Label) As UInt32
        Dim count As Byte
        Dim currentTime As DateTime
        Dim firstByte, secondByte As Byte
        Dim dataPointIndex, numDataPoints As Integer
        Dim retVal As UInt32 = 0
        Dim pendingMark As Boolean = False
        Dim temperature As Decimal
        Dim dataAdded As Integer

        ' The label is full when the write pointer has reached the end of the EEPROM.
        label.IsFull = _header.GetNextAddress = _header.SizeOfEEPROM

        currentTime = label.Header.ActivationDate.Value

        ' The first point starts the time series at the activation date set by ParseHeader.
        dataPointIndex = GetFirstDataPointIndex()
        numDataPoints = GetNumberOfDataPoints()

        dataAdded = 0
        For i As Integer = 0 To numDataPoints - 1
            firstByte = GetByte(dataPointIndex)
            secondByte = GetByte(dataPointIndex + 1)

            dataPointIndex += 2 '2 bytes per data point

            ParseCountAndTemperature(firstByte, secondByte, count, temperature)

            ' A count from 1 to MaxTimeBetweenWrites marks a reading.
            If count > 0 And count <= _header.MaxTimeBetweenWrites Then
                temperature = temperature / 10

                ' A reading out of range is still added; only a warning code is returned.
                If IsTemperatureOutOfAllowedRange(temperature) Then
                    retVal = PDIError.HARDDATAPOINTTEMPERATUREINVALID
                End If

                label.DataPoints.Add(New DataPoint With {
                                     .Time = currentTime,
                                     .Temperature = temperature,
                                     .Count = count
                                     })
                pendingMark = True
                dataAdded += 1
            ElseIf count = 0 Then 'this is a stop or mark
                ' Only 0x0000 counts as a stop or mark. Other entries with a zero count are
                ' ignored and leave the time unchanged.
                If firstByte = &H0 And secondByte = &H0 Then 'if first byte and second byte are both 0 then it's a stop
                    ' Only the final entry can mark the label as stopped.
                    If i = numDataPoints - 1 Then 'if this is the last data point
                        If _header.IsStopBitSet IsNot Nothing Then
                            If _header.IsStopBitSet Then
                                label.IsStopped = True
                            End If
                        Else
                            'labels without a stop bit in the header are treated as stopped here
                            label.IsStopped = True
                        End If
                    End If

                    ' An earlier stop entry marks the last point added since the previous mark.
                    ' Example: four points followed by 0x0000 give a Mark with Index 3.
                    If Not label.IsStopped And pendingMark Then
                        label.Marks.Add(New Mark With {
                                        .Index = CShort(dataAdded - 1)
                                        })
                        pendingMark = False
                    End If
                End If
            Else
                ' Parsing aborts here; points already added stay in the label.
                Return PDIError.HARDDATAPOINTCOUNTINVALID
            End If

            'this also works for counts != 0.  When count is zero, it will add zero and won't have any effect
            currentTime = currentTime.AddMinutes(count * MINUTESPERCOUNT)
        Next

        Return retVal
    End Function

    Private Function GetRawData() As Byte()
        ' The image is the blocks in list order, each written by CopyDataWithChecksum.
        Dim retVal(_rawData.Count * RAWBLOCKSIZE - 1) As Byte
        Dim bufferIndex As Integer = 0

        For c As Integer = 0 To _rawData.Count - 1
            _rawData(c).CopyDataWithChecksum(bufferIndex, retVal)
        Next

        Return retVal
    End Function

    Public Function GetNumberOfDataPoints() As Integer
        Dim nextAddress As Integer
        Dim numBytesWritten As Integer
        Dim numBlocksWritten As Integer
        Dim numDataPoints As Short

        nextAddress = _header.GetNextAddress()
        ' The pointer still at the end of the header means nothing was logged, unless the first
        ' block after the header holds data anyway.
        If nextAddress = _header.SizeOfHeader Then
            Dim sizeofheadercountblock As Short = CShort(_header.SizeOfHeader \ RawLabel.RAWBLOCKSIZE)
            If _rawData.Count = sizeofheadercountblock Then

                'No Data
                Return 0
            ElseIf _rawData(sizeofheadercountblock).GetByte(0) = &HFF AndAlso _rawData(sizeofheadercountblock).GetByte(1) = &HFF Then

                'No Data
                Return 0
            Else
                'Assuming some data
                Return 1
            End If
        Else
            If nextAddress < _header.SizeOfEEPROM AndAlso Not _header.IsNextAddressCorrupt() Then
                ' Below the end of memory, the entry at the pointer itself is counted as well; the
                ' fallback for a corrupt pointer already ends after the last block read.
                nextAddress += 2
            End If

            ' Two checksum bytes are removed per full raw block, then the rest is halved. Example:
            ' header 128 with pointer 200 gives 202 - 128 = 74, minus 2 for one block = 72 bytes,
            ' so 36 points.
            numBytesWritten = nextAddress - (_header.SizeOfHeader)
            numBlocksWritten = numBytesWritten \ RAWBLOCKSIZE
            numBytesWritten = numBytesWritten - numBlocksWritten * 2
            numDataPoints = CShort(numBytesWritten \ 2)

            Return numDataPoints
        End If
    End Function

    Private Function GetFirstDataPointIndex() As Integer
        ' Converts the header size to checksum-free space. Example: 128 - 4 = 124, which GetByte
        ' maps to block 2, byte 0.
        Return (_header.SizeOfHeader - 2 * _header.SizeOfHeader \ RAWBLOCKSIZE)
    End Function

    ''' <summary>
    ''' The address is counted in checksum-free space, at BLOCKSIZE bytes per block. Example: 125
    ''' maps to block 2, byte 1.
    ''' </summary>
    Public Function GetByte(ByVal address As Integer) As Byte
        Dim blockIndex As Integer
        Dim datapointIndex As Integer

        blockIndex = address \ BLOCKSIZE
        datapointIndex = address Mod BLOCKSIZE

        Return _rawData(blockIndex).GetByte(datapointIndex)
    End Function

    ''' <summary>
    ''' The low nibble of the first byte is the count. The signed 12-bit temperature takes the
    ''' second byte as its top 8 bits and the first byte's high nibble as its low 4 bits. Example:
    ''' 0x53, 0xFF gives count 3. 0xFF00 as a Short is -256, shifted right gives -16, and Or 5 gives
    ''' -11, which ParseData turns into -1.1.
    ''' </summary>
    Public Sub ParseCountAndTemperature(ByVal firstDataByte As Byte, ByVal secondDataByte As Byte, ByRef count As Byte, ByRef temperature As Decimal)
        Dim temp As Short
        Dim stripped As Byte

        count = CByte((firstDataByte And &HF))

        stripped = firstDataByte >> 4

        temp = secondDataByte
        temp <<= 8
        temp >>= 4
        temp = temp Or stripped

        temperature = temp
    End Sub

    Private Shared Function IsTemperatureOutOfAllowedRange(ByVal temperature As Decimal) As Boolean
        Return temperature < MINIMUMTEMPERATURE Or temperature > MAXIMUMTEMPERATURE
    End Function
End Class
