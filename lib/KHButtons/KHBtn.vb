''' <summary>
''' A button whose access rules (CurrentUser.SetControlAccess) switch it on and off: it has an
''' image and caption, a tooltip for each state, and tells its listeners when it is disabled or
''' its visibility changes.
''' </summary>
Public Interface KHBtn
    Property EnabledToolTip As String
    Property DisabledTooltip As String
    Sub SetEnabled(ByVal bValue As Boolean)
    Function GetEnabled() As Boolean
    Property ImageWidth As Double
    Property ImageHeight As Double
    Property ImageSource As ImageSource
    Property Caption As String
    Event BtnDisabled(ByVal sender As Object)
    Event BtnVisiblityChanged(ByVal sender As Object, ByVal visibility As Visibility)
End Interface
