Imports DevExpress.Xpf.Ribbon
''' <summary>
''' KillMyTimers matches IDialog's signature, so one method can implement both.
''' </summary>
Public Interface ICenterForm
    Sub RefreshDataContext()
    Sub ReloadPage()
    Sub KillMyTimers(ByVal bClearPreview As Boolean)
End Interface
