''' <summary>
''' Two event argument classes whose values are set only by their constructors and are read-only
''' afterwards: one carries a DeviceType, the other a StatusCode together with an additional
''' integer.
''' </summary>
Public Class DeviceConnectionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal deviceType As DeviceType)
        Me.DeviceType = deviceType
    End Sub

    Public ReadOnly Property DeviceType As DeviceType
End Class

''' <summary>
''' AdditionalStatus carries the block number while a label downloads.
''' </summary>
Public Class UpdateStatusEventArgs
    Inherits EventArgs

    Public Sub New(ByVal statusCode As StatusCode, ByVal additionalStatus As Integer)
        Me.StatusCode = statusCode
        Me.AdditionalStatus = additionalStatus
    End Sub

    Public ReadOnly Property StatusCode As StatusCode
    Public ReadOnly Property AdditionalStatus As Integer
End Class
