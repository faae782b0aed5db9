''' <summary>
''' Carries one StatusCode, set by the constructor, to status update handlers.
''' </summary>
Public Class UpdateStatusEventArgs
    Inherits EventArgs

    Public Sub New(ByVal statusCode As StatusCode)
        Me.StatusCode = statusCode
    End Sub

    Public ReadOnly Property StatusCode As StatusCode
End Class
