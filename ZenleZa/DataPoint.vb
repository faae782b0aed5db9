''' <summary>
''' One logged entry: the temperature held for Count 5-minute intervals from Time.
''' </summary>
Public Class DataPoint
    Public Overridable Property Label As Label
    Public Overridable Property Time As DateTime
    Public Overridable Property Temperature As Decimal
    Public Overridable Property Count As Byte
End Class
