''' <summary>
''' Implementers must supply the members of IWeldaRioDeviceInterface plus Dispose, so a reader can
''' be released with a Using block.
''' </summary>
Public Interface IWeldaRioReaderInterface
    Inherits IWeldaRioDeviceInterface, IDisposable

    Function ClearReader() As UInt32

End Interface


''' <summary>
''' Each of the four parts is a Byte, so each ranges from 0 to 255.
''' </summary>
Public Structure VersionNumber
    Dim MajorVersion As Byte
    Dim MinorVersion As Byte
    Dim BuildNumber As Byte
    Dim BetaBuild As Byte
End Structure

''' <summary>
''' Visual Basic requires a Structure to declare an instance member, which the private byte
''' provides; the useful content is the shared UInt32 constants.
''' </summary>
Public Structure PDIError

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '      Global Error Codes
    '            0x00 BCC    (xx00.0000)
    '            0x01 Fatal  (xx01.0xxx)
    '            0x02 NV     (xx01.1xxx)
    '            0x03 BNE    (xx00.1xxxx)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private dummy As Byte

    Public Const [SUCCESS] As UInt32 = &H0                                   ' 00000000
    ''' <summary>
    ''' These seven codes sit in bits 24 to 27, so each one gives a nonzero result when masked with
    ''' FATALERRORMASK.
    ''' </summary>
    Public Const [TOOMANYREADERSCONNECTED] As UInt32 = &H1000000             ' 01000000
    Public Const [DEVICENOTCONNECTED] As UInt32 = &H2000000                  ' 02000000
    Public Const [LABELDATAINSUFFICIENT] As UInt32 = &H3000000               ' 03000000
    Public Const [LABELVERSIONNOTSUPPORTED] As UInt32 = &H4000000            ' 04000000
    Public Const [SIZEOFHEADERINVALID] As UInt32 = &H5000000                 ' 05000000
    Public Const [LABELPROGRAMMINGDATEINVALID] As UInt32 = &H6000000         ' 06000000
    Public Const [SIZEOFEEPROMINVALID] As UInt32 = &H7000000                 ' 07000000

    ''' <summary>
    ''' These codes use bits 20 to 22, outside both masks, so FATALERRORMASK and CHECKSUMINVALIDMASK
    ''' do not detect them.
    ''' </summary>
    Public Const [PRODUCTNUMBERINVALID] As UInt32 = &H100000                 ' 00100000
    Public Const [HARDDATAPOINTTEMPERATUREINVALID] As UInt32 = &H200000      ' 00200000
    Public Const [ALERTTEMPERATUREINVALID] As UInt32 = &H300000              ' 00300000
    Public Const [NEXTADDRESSINVALID] As UInt32 = &H400000                   ' 00400000
    Public Const [HARDDATAPOINTCOUNTINVALID] As UInt32 = &H500000            ' 00500000
    Public Const [SERIALNUMBERINVALID] As UInt32 = &H600000                  ' 00600000

    ''' <summary>
    ''' These three are single bits; DOWNLOADERROR at bit 30 lies outside both masks.
    ''' </summary>
    Public Const [READERCHECKSUMINVALID] As UInt32 = &H10000000              ' 10000000
    Public Const [LABELCHECKSUMINVALID] As UInt32 = &H20000000               ' 20000000
    Public Const [DOWNLOADERROR] As UInt32 = &H40000000                      ' 40000000

    ''' <summary>
    ''' For example, &amp;H4000000 And FATALERRORMASK gives &amp;H4000000, which is nonzero, while
    ''' &amp;H10000000 And FATALERRORMASK gives zero.
    ''' </summary>
    Public Const [FATALERRORMASK] As UInt32 = &HF000000                      ' 0F000000
    Public Const [CHECKSUMINVALIDMASK] As UInt32 = &H30000000                ' 30000000


End Structure

''' <summary>
''' The members take the default values 0 and 1.
''' </summary>
Public Enum StatusCode
    DownloadingLabelBlock
    ParsingLabelData
End Enum
