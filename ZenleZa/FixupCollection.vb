''' <summary>
''' Observable collection that silently ignores items it already holds and clears itself by removing
''' items one at a time.
''' </summary>
Public Class FixupCollection(Of T)
    Inherits ObjectModel.ObservableCollection(Of T)

    Protected Overrides Sub ClearItems()
        Dim copy As New List(Of T)(Me)
        copy.ForEach(AddressOf Remove)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        If Contains(item) Then Exit Sub
        MyBase.InsertItem(index, item)
    End Sub
End Class
