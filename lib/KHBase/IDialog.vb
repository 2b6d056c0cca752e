''' <summary>
''' Requires timer stopping, window-state saving, a Cancelled flag, cancel and accept handlers, and
''' AfterLoad.
''' </summary>
Public Interface IDialog
    Sub KillMyTimers(ByVal bClearPreview As Boolean)
    Sub SaveWindowState()
    Property Cancelled() As Boolean
    Sub HandleCancel()
    Sub HandleAccepted()
    Sub AfterLoad()
End Interface
