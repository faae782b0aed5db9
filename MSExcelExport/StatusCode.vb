''' <summary>
''' Three named status values, implicitly numbered 0, 1 and 2 in declaration order.
''' </summary>
Public Enum StatusCode
    OpeningFile
    GraphingData
    SavingFile
End Enum
