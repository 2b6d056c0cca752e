''' <summary>
''' A window that takes the field code Document Assist (BelnoRen) has put on the clipboard: when
''' Document Assist sends message 4099 (Globals.WndProc), the one the user worked in last pastes it.
''' </summary>
Public Interface DocAssistHost
    Sub PasteDocAssistCode()
End Interface
