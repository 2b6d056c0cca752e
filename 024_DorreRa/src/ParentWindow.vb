''' <summary>
''' Writes the current handler's own settings (SetUserSettings), which Globals, FormHandler and
''' NewTimerPopup read back through GetUserSettings: grid reloading, the close prompt, the time
''' day book limit. Its callers name it ParentWindow (Globals, FormHandler, NewTimerPopup,
''' MaintainPreferenceHeight) and MaintainPreferenceWindow (Globals, through a project import
''' alias).
''' </summary>
Public Class ParentWindow

    Public Shared Sub UpdateUserSettings(ByVal sKeyName As String, ByVal sKeyValue As String)
        CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, sKeyName, sKeyValue)
    End Sub

End Class
