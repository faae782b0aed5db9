''' <summary>
''' One label found on a device. Index is the reader's label index; a USB label has none.
''' </summary>
Public Class LabelInformation
    Public Sub New(ByVal serialNumber As String, ByVal index As Byte?, ByVal numDataBlocks As Integer)
        Me.SerialNumber = serialNumber
        Me.Index = index
        Me.NumDataBlocks = numDataBlocks
    End Sub

    Public ReadOnly Property SerialNumber As String
    Public ReadOnly Property Index As Byte?
    Public ReadOnly Property NumDataBlocks As Integer
End Class
