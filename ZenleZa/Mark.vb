''' <summary>
''' Links a mark to a label and keeps both sides consistent. Assigning a label moves the mark from
''' the old label's Marks to the new one and copies the new label's serial number. Setting a serial
''' number that differs from the current label's detaches the label.
''' </summary>
Public Class Mark
    Private _serialNumber As String
    Private _Index As Short
    Private _label As Label

    Public Overridable Property SerialNumber() As String
        Get
            Return _serialNumber
        End Get
        Set(ByVal value As String)
            ' A new serial number that matches the label's own, as FixupLabel sets it, keeps the
            ' label; only a mismatch clears it.
            If Not Object.Equals(_serialNumber, value) Then
                If Me.Label IsNot Nothing AndAlso Not Object.Equals(Me.Label.SerialNumber, value) Then
                    Me.Label = Nothing
                End If

                _serialNumber = value
            End If
        End Set
    End Property

    Public Overridable Property Index() As Short
        Get
            Return _Index
        End Get
        Set(ByVal value As Short)
            _Index = value
        End Set
    End Property

    Public Overridable Property Label() As Label
        Get
            Return _label
        End Get
        Set(ByVal value As Label)
            ' Assigning the same label again does nothing, so the fixup runs only on a real
            ' change.
            If Not ReferenceEquals(_label, value) Then
                Dim previousValue = _label
                _label = value
                FixupLabel(previousValue)
            End If
        End Set
    End Property

    Private Sub FixupLabel(ByVal previousValue As Label)
        If previousValue IsNot Nothing AndAlso previousValue.Marks.Contains(Me) Then
            previousValue.Marks.Remove(Me)
        End If

        If Me.Label IsNot Nothing Then
            If Not Me.Label.Marks.Contains(Me) Then
                Me.Label.Marks.Add(Me)
            End If

            If Not Object.Equals(Me.SerialNumber, Me.Label.SerialNumber) Then
                Me.SerialNumber = Me.Label.SerialNumber
            End If
        End If
    End Sub
End Class
