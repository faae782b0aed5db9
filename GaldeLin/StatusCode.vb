''' <summary>
''' The reader's return codes, which are the label model's own error codes.
''' </summary>
Public Enum StatusCode As UInteger
    success = PDIError.SUCCESS
    multipleDevicesFound = PDIError.TOOMANYREADERSCONNECTED
    noDevices = PDIError.DEVICENOTCONNECTED
    incompleteDownload = PDIError.DOWNLOADERROR
End Enum
