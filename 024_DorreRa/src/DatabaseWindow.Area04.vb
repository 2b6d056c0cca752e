' Member of the main window that area 04 calls under its other name ParentWindow (NewTimerPopup.3's
' TimeDaybookLimit; also Globals.6's DoNotReloadGrids and FormHandler's close prompt).
Partial Public Class DatabaseWindow

    ''' <summary>Saves a setting of the logged-on handler.</summary>
    Public Shared Sub UpdateUserSettings(ByVal sKey As String, ByVal sValue As String)
        CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, sKey, sValue)
    End Sub

End Class
