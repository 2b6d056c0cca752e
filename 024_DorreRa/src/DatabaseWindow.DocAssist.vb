Partial Public Class DatabaseWindow
    Implements DocAssistHost

    ''' <summary>
    ''' The program's window the user worked in last (the last to take the keyboard focus); it stays
    ''' so while Document Assist is in front, and it is the one that pastes Document Assist's code.
    ''' </summary>
    Public Shared moLastActiveWindow As Window

    Private Shared Sub Window_GotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        moLastActiveWindow = CType(sender, Window)
    End Sub

    Public Sub PasteDocAssistCode() Implements DocAssistHost.PasteDocAssistCode
        PasteDocAssistCode(Me)
    End Sub

    ''' <summary>
    ''' Document Assist's message 4099 (Globals.WndProc): the field code it put on the clipboard is
    ''' pasted into the field that has the focus in oWindow, the DocAssistHost window that pastes.
    ''' </summary>
    Public Shared Sub PasteDocAssistCode(ByVal oWindow As Window)
        ApplicationCommands.Paste.Execute(Nothing, FocusManager.GetFocusedElement(oWindow))
    End Sub

End Class
