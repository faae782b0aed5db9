Namespace Communication
    ''' <summary>
    ''' What every part shows of the program itself.
    ''' </summary>
    Public Module SharedApplicationInfo
        Public Const ApplicationName As String = "WeldaRio Label Download"
    End Module
End Namespace
