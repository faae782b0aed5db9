Module modClassIDGenerator
    Private mlLastClassDebugID As Integer

    ''' <summary>
    ''' Each object that asks gets the next number, for telling instances apart while debugging.
    ''' </summary>
    Public Function GetNextClassDebugID() As Integer
        mlLastClassDebugID += 1
        Return mlLastClassDebugID
    End Function

    ''' <summary>
    ''' Raises the error being handled again, naming the number and the routine it passed through.
    ''' </summary>
    Public Sub RaiseError(ByVal errorNumber As Integer, ByVal source As String)
        Err.Raise(vbObjectError + errorNumber, source, Err.Description)
    End Sub
End Module
