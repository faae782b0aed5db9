Public Class Alert
    Public Overridable Property Label As Label
End Class

''' <summary>
''' IsOverAlertType is Nothing when the alert is disabled. DelayBeforeAlert is in minutes.
''' </summary>
Public Class AlertSettings
    Public Property TemperatureLimit As Decimal
    Public Property IsConsecutive As Boolean
    Public Property IsOverAlertType As Boolean?
    Public Property IsTriggered As Boolean
    Public Property DelayBeforeAlert As Integer
End Class
