Public Enum DeviceType
    Reader
    Label
End Enum

''' <summary>
''' Value type: copies of this structure share one LabelInformation array, so element edits show
''' through every copy.
''' </summary>
Public Structure ConnectedDeviceInfo

#Region "Properties"
    ''' <summary>
    ''' Indicates whether the device is a reader or label.
    ''' </summary>
    ''' <remarks></remarks>
    Public DeviceType As DeviceType

    Public DeviceVersion As VersionNumber

    ''' <summary>
    ''' Information specific to each label that is connected.
    ''' </summary>
    ''' <remarks></remarks>
    Public LabelInformation() As LabelInformation
#End Region

End Structure
