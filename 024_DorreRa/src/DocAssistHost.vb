''' <summary>
''' A window that takes the field code Document Assist (BelnoRen) has put on the clipboard: the
''' program pastes it into each open one when Document Assist sends message 4099 (Globals.WndProc).
''' </summary>
Public Interface DocAssistHost
    Sub PasteDocAssistCode()
End Interface
