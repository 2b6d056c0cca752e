Partial Public Class DatabaseWindow
    Implements DocAssistHost

    ''' <summary>
    ''' Document Assist's message 4099 (Globals.WndProc): the field code it put on the clipboard is
    ''' pasted into the field that has the focus in this window.
    ''' </summary>
    Public Sub PasteDocAssistCode() Implements DocAssistHost.PasteDocAssistCode
        ApplicationCommands.Paste.Execute(Nothing, FocusManager.GetFocusedElement(Me))
    End Sub

End Class
