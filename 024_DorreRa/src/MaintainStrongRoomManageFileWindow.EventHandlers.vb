' Handles keyboard, mouse and focus events for the strong room file-management window. It restores
' caret positions in the deeds name boxes, shows and hides the client-code clear button, and
' clears the client or matter entries together with the fields tied to them. It also moves focus
' on Enter, shows an item-history row in a popup, and trims the attachment grid's context menu.
' The handlers share state through control properties such as Tag, Visibility and IsEnabled, and
' through the fields _matterCode and _ViewMode.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window
    Implements IDialog


    Private Sub txtDeedsFromWhomName_KeyUp(sender As Object, e As KeyEventArgs) Handles txtDeedsFromWhomName.KeyUp
        ' Tag carries a saved caret index. It is reset to Nothing before the restore, so each
        ' stored value is applied once. CType throws if Tag holds something that is not an
        ' integer.
        If Me.txtDeedsFromWhomName.Tag IsNot Nothing Then
            Dim oldSelection = CType(Me.txtDeedsFromWhomName.Tag, Integer)
            Me.txtDeedsFromWhomName.Tag = Nothing
            Me.txtDeedsFromWhomName.SelectionStart = oldSelection
        End If

    End Sub
    Private Sub txtDeedsToWhomName_KeyUp(sender As Object, e As KeyEventArgs) Handles txtDeedsToWhomName.KeyUp
        ' This is the same one-shot caret restore as the from-whom box, using this box's own Tag.
        If Me.txtDeedsToWhomName.Tag IsNot Nothing Then
            Dim oldSelection = CType(Me.txtDeedsToWhomName.Tag, Integer)
            Me.txtDeedsToWhomName.Tag = Nothing
            Me.txtDeedsToWhomName.SelectionStart = oldSelection
        End If

    End Sub

    Private Sub btnClearCode_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Nothing happens when the code is already empty. Clearing the code also clears the name
        ' and matter description, hides the client info panel and drops the matter list source.
        If txtClientCode.Text <> String.Empty Then

            txtClientCode.Text = String.Empty
            txtClientName.Text = String.Empty
            txtMatterDescription.Text = String.Empty
            btnClearCode.Visibility = Windows.Visibility.Hidden
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Collapsed
            txtMatterCode.ItemsSource = Nothing
        End If
    End Sub

    Private Sub txtClientCode_GotFocus(sender As Object, e As RoutedEventArgs)

        ' The clear button appears only when a code is present and contact selection is enabled.
        ' An empty code always hides it.
        If txtClientCode.Text <> "" Then
            If btnSelectContact.IsEnabled Then
                btnClearCode.Visibility = Windows.Visibility.Visible
            End If
        Else
            btnClearCode.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub txtClientCode_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Hiding the button here means it is visible only while the code box has focus.
        btnClearCode.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' A client code that cannot be edited cannot be cleared either.
    ''' </summary>
    Private Sub txtClientCode_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Not txtClientCode.IsEnabled Then btnClearCode.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The item's fields key up here. The window does not accept with Enter (AcceptWithEnter is off), so
    ''' Enter moves on to the next field.
    ''' </summary>
    Private Sub initJobHandlers(sender As Object, e As KeyEventArgs)
        ' Other keys pass through untouched. Enter is marked handled even when the sender is not a
        ' UIElement, so it never reaches the window.
        If e.Key <> Key.Enter Then Exit Sub
        Dim oField As UIElement = TryCast(sender, UIElement)
        If oField IsNot Nothing Then oField.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        e.Handled = True
    End Sub

    Private Sub btnMatterCodeClear_Click(sender As Object, e As RoutedEventArgs)
        ' Clearing the matter also empties both whom codes and names and disables both whom
        ' combos.
        If txtMatterCode.EditValue <> "" Then
            txtMatterCode.Text = String.Empty
            _matterCode = String.Empty
            txtMatterDescription.Text = String.Empty
            cmbToWhomCode.EditValue = String.Empty
            Me.cmbFromWhomCode.EditValue = String.Empty

            txtDeedsFromWhomName.Text = String.Empty
            txtDeedsToWhomName.Text = String.Empty

            cmbFromWhomCode.IsEnabled = False
            cmbToWhomCode.IsEnabled = False
        End If
    End Sub


    Private Sub dxgItemHistory_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dxgItemHistory.MouseDoubleClick

        Try
            ' With no selection, the labels keep their earlier values but the popup still opens.
            ' Each column is read by name, and a missing column or null value throws. The empty
            ' Catch swallows that, and the popup then stays closed.
            If dxgItemHistory.SelectedItems.Count = 0 Then

            Else
                Dim obj = dxgItemHistory.GetFocusedRow()
                lblItemCode.Content = obj("ItemCode").ToString
                lblByWho.Content = obj("Who").ToString

                lblForWho.Content = obj("ForWho").ToString
                lblInDate.Content = obj("InDate").ToString
                lblInTime.Content = obj("InTime").ToString
                lblOutDate.Content = obj("OutDate").ToString
                lblOutTime.Content = obj("OutTime").ToString
                lblComment.Text = obj("Comment").ToString
            End If

            PopupIn.IsOpen = True
            PopupIn.Focus()

        Catch ex As Exception

        End Try

    End Sub
    Private Sub btnCancle_Click(sender As Object, e As RoutedEventArgs) Handles btnCancle.Click
        ' This closes the popup that the history double-click opens.
        PopupIn.IsOpen = False
    End Sub

    Private Sub gvDiaryAttachment_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gvDiaryAttachment.ContextMenuOpening

        ' In "ViewMode" no menu is shown. In History or Diary, users without strong-room rights
        ' get the menu without its editing and clipboard items. Nothing here makes those items
        ' visible again.
        If _ViewMode = "ViewMode" Then
            cmMenu.IsOpen = False
            e.Handled = True
            Return
        ElseIf _ViewMode = "History" Or _ViewMode = "Diary" Then
            If Not Globals.CanMaintainStrongRoom Then
                bAddFolder.Visibility = Windows.Visibility.Collapsed
                bModifyDocument.Visibility = Windows.Visibility.Collapsed
                bDeleteDocument.Visibility = Windows.Visibility.Collapsed
                bCut.Visibility = Windows.Visibility.Collapsed
                bcopy.Visibility = Windows.Visibility.Collapsed
                bpaste.Visibility = Windows.Visibility.Collapsed
            End If
        End If


    End Sub

End Class
