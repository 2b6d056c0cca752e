' Requires three actions: refresh the data context, reload the page, stop timers.
Imports DevExpress.Xpf.Ribbon
Namespace Pages
Public Interface ICenterForm
    Sub RefreshDataContext()
    Sub ReloadPage()
    Sub KillMyTimers(ByVal bClearPreview As Boolean)
End Interface
End Namespace
