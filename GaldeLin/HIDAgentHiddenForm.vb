''' <summary>
''' The hidden form whose resources hold the HIDagent control's saved state.
''' </summary>
Friend Class HIDAgentHiddenForm
    Inherits System.Windows.Forms.Form
End Class
