' Shows a dialog for creating or editing a RegisteredPostType and writes its description, default
' charge, retired flag and default flag back to that object. AfterLoad fills the controls from the
' selected object, creating a blank one when none was passed. It then hooks the text and charge
' editors to SetButtons, which keeps OK disabled until the input is valid. HandleAccepted repeats
' the same checks, copies the values onto the object, saves it and closes with Cancelled set to
' False.
Imports System.Windows
Imports System.Windows.Controls

Public Class RegisteredPostTypeDialog
    Implements IDialog

    ''' <summary>
    ''' Starts as True in the constructor and becomes False only after a successful save.
    ''' </summary>
    Private _Cancelled As Boolean

    Public oSelectedRegisteredPostType As RegisteredPostType = Nothing

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' With no existing record, a new object is edited, and the retired box is hidden because a
        ' new type cannot start retired.
        If oSelectedRegisteredPostType Is Nothing Then
            oSelectedRegisteredPostType = New RegisteredPostType
            cbRetired.Visibility = Visibility.Collapsed
        Else
            cbRetired.Visibility = Visibility.Visible
        End If

        txtType.Text = oSelectedRegisteredPostType.Description
        txtChargeAmount.EditValue = oSelectedRegisteredPostType.DefaultChargeValue
        cbRetired.IsChecked = oSelectedRegisteredPostType.Retired
        cbDefault.IsChecked = oSelectedRegisteredPostType.SetAsDefault

        ' A type that is already the default cannot be unset or retired here.
        If cbDefault.IsChecked Then
            cbDefault.IsEnabled = False
            cbRetired.IsEnabled = False
        End If

        ' Handlers are attached only after the fields are filled, so loading does not raise them.
        ' SetButtons is then called once explicitly.
        AddHandler txtChargeAmount.EditValueChanged, AddressOf txtChargeAmount_EditValueChanged
        AddHandler txtType.TextChanged, AddressOf txtType_TextChanged

        SetButtons()

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If oSelectedRegisteredPostType Is Nothing Then Exit Sub
        ' Same checks as SetButtons, so a blank description or a zero or negative charge never
        ' saves.
        If txtChargeAmount.EditValue <= 0 Then Exit Sub
        If txtType.Text.Trim = "" Then Exit Sub

        oSelectedRegisteredPostType.Description = txtType.Text.Trim
        oSelectedRegisteredPostType.DefaultChargeValue = txtChargeAmount.EditValue
        oSelectedRegisteredPostType.Retired = cbRetired.IsChecked
        oSelectedRegisteredPostType.SetAsDefault = cbDefault.IsChecked
        oSelectedRegisteredPostType.Save()

        Cancelled = False
        Me.Close()

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Public Sub New(oSel As RegisteredPostType)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        oSelectedRegisteredPostType = oSel
        dcLoad.DoLoaded(Me)
        ' Closing by any route other than a successful OK counts as cancelled.
        Cancelled = True

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    Private Sub SetButtons()

        ' OK stays disabled unless every check below passes. For example, a charge of 0 with the
        ' text "Recorded" leaves it disabled.
        btnOk.IsEnabled = False
        If oSelectedRegisteredPostType Is Nothing Then Exit Sub
        If txtChargeAmount.EditValue <= 0 Then Exit Sub
        If txtType.Text.Trim = "" Then Exit Sub
        btnOk.IsEnabled = True

    End Sub

    Private Sub txtChargeAmount_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        SetButtons()
    End Sub

    Private Sub txtType_TextChanged(sender As Object, e As TextChangedEventArgs)
        SetButtons()
    End Sub
End Class
