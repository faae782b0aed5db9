''' <summary>
''' Holds a label's header settings: identifiers, timing values, three PQI coefficients, and a top
''' and a bottom AlertSettings, each created with the object. The constructor sets Header to a
''' single zero byte, Type to zero and MaxTimeBetweenWrites to one.
''' </summary>
Public Class LabelHeader
    Public Sub New()
        Me.Header = New Byte() {0}
        Me.Type = 0
        Me.MaxTimeBetweenWrites = 1
    End Sub

    Public Property Header() As Byte()
    Public Property ActivationDate() As DateTime?
    Public Property Type() As Byte?
    Public Property WaitBeforeAlert() As Short
    Public Property MaxTimeBetweenWrites() As Byte?
    Public Property PartNumber() As String
    Public Property CustomerNumber() As String

    Public Property PQICoefficientC() As Single
    Public Property PQICoefficientB() As Single
    Public Property PQICoefficientA() As Single

    Public Property BottomAlert() As New AlertSettings
    Public Property TopAlert() As New AlertSettings
End Class
