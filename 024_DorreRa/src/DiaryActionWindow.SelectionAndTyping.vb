' Sets up the toolbar of the diary action window from the attachment grid's selection, keeps the
' priority bar items, radio buttons and priority icon in step, and offers narrative suggestions
' while the user types in the Subject and Notes boxes. The selection handler turns on compare,
' copy, cut, delete and precedent buttons for the selection and the user's rights. The typing
' handlers share _CurrentText, the letters typed since the last word break, along with PopupIn and
' gvIntellisense. They also set _exit, which the window's Escape handler reads, so an Escape that
' closes the suggestion list does not also close the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Charts
Imports DevExpress.XtraCharts
Imports System.Net.NetworkInformation
Imports System.Security.AccessControl
Imports System.IO
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler.UI
Imports System.Windows.Threading

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Sets each button from the number of selected attachments. Two or more allow comparing, one
    ''' allows editing, and none turns everything off. Most buttons also stay off while the current
    ''' matter is closed.
    ''' </summary>
    Sub gvDiaryAttachment_SelectionChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gvDiaryAttachment.SelectionChanged
        ' With no selection collection only the compare buttons are turned off; every other button
        ' keeps its previous state.
        If gvDiaryAttachment.SelectedItems Is Nothing Then
            bCompare.IsEnabled = False
            bCompareword.IsEnabled = False
            bCompareLitera.IsEnabled = False
            Exit Sub
        End If
        ' Paste is set before the count branches, so it applies for any selection size, including
        ' none.
        If CACommon.dtCaseAttchment IsNot Nothing Then
            bpaste.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed  ' If user close a matter, we block all functions as upload and compare, to avaoid  crash with viewer open of this document. Basically it is not possible to upload or compare file when viewer is open
        Else
            bpaste.IsEnabled = False
        End If
        ' A multi-selection can be copied or cut for comparison but not edited, deleted or used as
        ' a precedent.
        If gvDiaryAttachment.SelectedItems.Count > 1 Then
            bCompareLitera.IsEnabled = True
            bCompare.IsEnabled = True
            bCompareword.IsEnabled = True
            bChangeAttachment.IsEnabled = False
            bDeleteAction.IsEnabled = False
            bModifyDocument.IsEnabled = False
            bDeleteDocument.IsEnabled = False
            bcopy.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            bCut.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            bHistory.IsEnabled = False
            bPrecedentAccess.Visibility = Windows.Visibility.Collapsed
            bPrecedent.IsEnabled = False

            ' Only the first two selected rows are checked, so with three or more selected the
            ' rest do not affect whether comparing is allowed.
            Dim dr_firstitem, dr_seconditem
            dr_firstitem = gvDiaryAttachment.SelectedItems.Item(0)
            dr_seconditem = gvDiaryAttachment.SelectedItems.Item(1)
            Dim sExtension1 As String
            ' The extension is the text after the last dot, in upper case. For example
            ' "Letter.v2.docx" gives "DOCX", and a path with no dot gives "", which fails the type
            ' check below.
            sExtension1 = dr_firstitem.row("FILEPATH").ToString.Trim
            If sExtension1.LastIndexOf(".") < 0 Then
                sExtension1 = ""
            Else
                sExtension1 = sExtension1.Substring(sExtension1.LastIndexOf(".") + 1).ToUpper
            End If

            Dim sExtension2 As String
            sExtension2 = dr_seconditem.row("FILEPATH").ToString.Trim
            If sExtension2.LastIndexOf(".") < 0 Then
                sExtension2 = ""
            Else
                sExtension2 = sExtension2.Substring(sExtension2.LastIndexOf(".") + 1).ToUpper
            End If

            ' Both files must be DOC, DOCX, RTF, TXT or ODT. If either is not, all three compare
            ' buttons go off, while the copy and cut settings made above stay.
            Dim bPasserw As Boolean = True
            If sExtension1 <> "DOC" AndAlso sExtension1 <> "DOCX" AndAlso sExtension1 <> "RTF" AndAlso sExtension1 <> "TXT" AndAlso sExtension1 <> "ODT" Then bPasserw = False
            If sExtension2 <> "DOC" AndAlso sExtension2 <> "DOCX" AndAlso sExtension2 <> "RTF" AndAlso sExtension2 <> "TXT" AndAlso sExtension2 <> "ODT" Then bPasserw = False
            If bPasserw = False Then
                bCompare.IsEnabled = False
                bCompareword.IsEnabled = False
                bCompareLitera.IsEnabled = False
                Exit Sub
            End If

            ' Word compare is on for any allowed pair. The Workshare button needs a non-empty
            ' executable path, and Litera follows HasLitera in both branches.
            If DocumentProcessor.WorkShareExe() = "" Then
                'do not run
                bCompare.IsEnabled = False
                bCompareLitera.IsEnabled = DocumentProcessor.HasLitera
                bCompareword.IsEnabled = True
            Else
                bCompare.IsEnabled = True
                bCompareLitera.IsEnabled = DocumentProcessor.HasLitera
                bCompareword.IsEnabled = True
            End If

            Exit Sub

        ElseIf gvDiaryAttachment.SelectedItems.Count = 1 Then

            ' A single attachment cannot be compared with itself, so all compare buttons go off.
            bCompareLitera.IsEnabled = False
            bCompare.IsEnabled = False
            bCompareword.IsEnabled = False
            ' Editing is allowed when the user can maintain undertakings or the undertaking box is
            ' not checked. An indeterminate (Nothing) IsChecked makes "<> True" evaluate to
            ' Nothing, which If treats as False, so that case is refused unless the user has the
            ' right.
            If Globals.CanMaintainUndertakings OrElse Cundertaking.IsChecked <> True Then
                bChangeAttachment.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
                bDeleteAction.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            Else
                bChangeAttachment.IsEnabled = False
                bDeleteAction.IsEnabled = False
            End If
            If Globals.CanMaintainUndertakings OrElse Cundertaking.IsChecked <> True Then
                bModifyDocument.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            Else
                bModifyDocument.IsEnabled = False
            End If

            'check Allow To Delete Action Attachment from Admin Panel
            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@keyname", "AllowToDeleteActionAttachment")

            ' Reads the admin setting AllowToDeleteActionAttachment through the GetSettings
            ' statement, with the key passed as the @keyname parameter.
            Dim value As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetSettings"), oParams, True)
            Dim bAllowToDeleteAAttachment As Boolean = True

            ' A missing or empty setting leaves deleting allowed. A value CBool cannot convert is
            ' swallowed by the empty Catch, which also leaves it allowed. "False" turns deleting
            ' off.
            If Not String.IsNullOrEmpty(value) Then
                Try
                    bAllowToDeleteAAttachment = CBool(value)
                Catch
                End Try
            End If

            ' The admin setting overrides the undertaking rule: when it refuses, Delete stays off
            ' even for a user who can maintain undertakings.
            If Not bAllowToDeleteAAttachment Then
                bDeleteDocument.IsEnabled = False
            Else
                If Globals.CanMaintainUndertakings OrElse Cundertaking.IsChecked <> True Then
                    bDeleteDocument.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
                Else
                    bDeleteDocument.IsEnabled = False
                End If
            End If

            ' Copy needs only an open matter, while Cut also removes the attachment and so follows
            ' the undertaking rule.
            bcopy.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            If Globals.CanMaintainUndertakings OrElse Cundertaking.IsChecked <> True Then
                bCut.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
            Else
                bCut.IsEnabled = False
            End If
            bHistory.IsEnabled = True
            ' The precedent item is always shown for a single selection; whether it can be used
            ' follows the undertaking rule.
            bPrecedentAccess.Visibility = Windows.Visibility.Visible
            If bPrecedentAccess.Visibility = Windows.Visibility.Visible Then
                If Globals.CanMaintainUndertakings OrElse Cundertaking.IsChecked <> True Then
                    bPrecedent.IsEnabled = True
                Else
                    bPrecedent.IsEnabled = False
                End If
            Else
                bPrecedent.IsEnabled = False
            End If
        Else
            ' No row is selected, so every attachment action goes off; paste keeps the value set
            ' above.
            bCompare.IsEnabled = False
            bCompareLitera.IsEnabled = False
            bCompareword.IsEnabled = False
            bChangeAttachment.IsEnabled = False
            bDeleteAction.IsEnabled = False
            bModifyDocument.IsEnabled = False
            bDeleteDocument.IsEnabled = False
            bcopy.IsEnabled = False
            bCut.IsEnabled = False
            bHistory.IsEnabled = False
            bPrecedentAccess.Visibility = Windows.Visibility.Collapsed
            bPrecedent.IsEnabled = False
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Each compare button only hands off to its compare routine, which works on the current grid
    ''' selection.
    ''' </summary>
    Private Sub bCompare_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bCompare.ItemClick
        CompareWithWorkshare()
    End Sub
    Private Sub bCompareword_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bCompareword.ItemClick
        CompareWithWord()
    End Sub
    Private Sub bCompareLitera_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bCompareLitera.ItemClick
        CompareWithLitera()
    End Sub

    ''' <summary>
    ''' The bar check items and the radio buttons are kept in step. The priority icon changes in
    ''' these bar handlers and in the radio handlers, and Normal clears it.
    ''' </summary>
    Private Sub bHigh_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bHigh.ItemClick
        ' Acts only when the item becomes checked; unchecking a bar item leaves the radio and the
        ' icon unchanged.
        If bHigh.IsChecked = True Then
            PHigh.IsChecked = True
            Dim mSource As BitmapImage
            mSource = Me.Getimage("HighPriority128.png")
            imgPriority.Source = mSource
        End If
    End Sub
    Private Sub bNormal_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bNormal.ItemClick
        If bNormal.IsChecked = True Then
            PNormal.IsChecked = True
            imgPriority.Source = Nothing
        End If
    End Sub
    Private Sub bLow_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bLow.ItemClick
        If bLow.IsChecked = True Then
            PLow.IsChecked = True
            Dim mSource As BitmapImage
            mSource = Me.Getimage("Priority_Low128.png")
            imgPriority.Source = mSource
        End If
    End Sub
    ''' <summary>
    ''' This mirrors only a checked radio into the bar item and sets the priority icon, since
    ''' setting the bar item's checked state in code does not raise its click handler.
    ''' </summary>
    Private Sub PHigh_Click(sender As Object, e As RoutedEventArgs) Handles PHigh.Click
        If PHigh.IsChecked = True Then
            bHigh.IsChecked = True
            imgPriority.Source = Me.Getimage("HighPriority128.png")
        End If
    End Sub
    Private Sub PNormal_Click(sender As Object, e As RoutedEventArgs) Handles PNormal.Click
        If PNormal.IsChecked = True Then
            bNormal.IsChecked = True
            imgPriority.Source = Nothing
        End If
    End Sub
    Private Sub PLow_Click(sender As Object, e As RoutedEventArgs) Handles PLow.Click
        If PLow.IsChecked = True Then
            bLow.IsChecked = True
            imgPriority.Source = Me.Getimage("Priority_Low128.png")
        End If
    End Sub

    ''' <summary>
    ''' Exit from the ActionEntry via Escape
    ''' </summary>

    Private Sub TasksAddAction_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape closes or cancels the window only when _exit is True. A text box handler sets it
        ' False when its Escape closes the suggestion list, so that same press only closes the
        ' list.
        Try
            If _exit Then
                If e.Key = Key.Escape Then
                    ' In ADD mode Escape goes through CancelAction rather than closing directly.
                    If ActionStatus = "ADD" Then
                        CancelAction()
                    Else
                        ' Only when FromWhat is 0 is a False result reported to the caller.
                        ' DialogResult is set only for a modal form, because WPF throws when it is
                        ' set on a window not shown with ShowDialog.
                        If FromWhat = 0 Then
                            Me.MyDialogResult = False
                            If mbFormIsModal Then
                                Me.DialogResult = False
                            End If
                        End If
                        Me.Close()
                    End If

                End If
            Else
                ' Any key that arrives while _exit is False is swallowed and re-arms Escape, so
                ' the next Escape closes the window as usual.
                e.Handled = True
                _exit = True
            End If

        Catch ex As Exception
            Dim a = ex
        End Try

    End Sub
    ''' <summary>
    ''' Double-click opens the full narrative list under the caret. It records which box it came
    ''' from and where the selection starts, so a chosen narrative can be put there.
    ''' </summary>
    Private Sub txtnotes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles txtnotes.MouseDoubleClick
        selectionStart = txtnotes.SelectionStart
        _txtDocubleClick = "Notes"
        If (Globals.dtNarratives.DefaultView.Count = 0) Then Exit Sub

        gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
        ' With StaysOpen False the popup closes when the user clicks outside it, and the placement
        ' rectangle at the caret puts it under the current character.
        PopupIn.StaysOpen = False
        PopupIn.PlacementTarget = txtnotes
        PopupIn.PlacementRectangle = txtnotes.GetRectFromCharacterIndex(txtnotes.CaretIndex)
        PopupIn.Placement = Primitives.PlacementMode.Bottom
        PopupIn.IsOpen = True

    End Sub

    Private Sub txtSubject_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles txtSubject.MouseDoubleClick
        selectionStart = txtSubject.SelectionStart
        _txtDocubleClick = "Subject"
        If (Globals.dtNarratives.DefaultView.Count = 0) Then Exit Sub
        gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
        PopupIn.StaysOpen = False
        PopupIn.PlacementTarget = txtSubject
        PopupIn.PlacementRectangle = txtSubject.GetRectFromCharacterIndex(txtSubject.CaretIndex)
        PopupIn.Placement = Primitives.PlacementMode.Bottom
        PopupIn.IsOpen = True

    End Sub

    Private Sub txtOtherNotes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles txtOtherNotes.MouseDoubleClick
        selectionStart = txtOtherNotes.SelectionStart
        _txtDocubleClick = "OtherNotes"
        If (Globals.dtNarratives.DefaultView.Count = 0) Then Exit Sub
        gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
        PopupIn.StaysOpen = False
        PopupIn.PlacementTarget = txtOtherNotes
        PopupIn.PlacementRectangle = txtOtherNotes.GetRectFromCharacterIndex(txtOtherNotes.CaretIndex)
        PopupIn.Placement = Primitives.PlacementMode.Bottom
        PopupIn.IsOpen = True

    End Sub

    ''' <summary>
    ''' Tracks the word being typed in Notes and, once it has three letters, filters the narratives
    ''' down to those that contain it. It runs as a preview, before the text box applies the key, so
    ''' the text and the selection are those from before this keystroke.
    ''' </summary>
    Private Sub txtnotes_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtnotes.PreviewKeyDown
        Try
            ' Clears the double-click marker before the early exits, so it is cleared on any key
            ' press even when there are no narratives.
            _txtDocubleClick = ""
            If Globals.dtNarratives Is Nothing Then Exit Sub
            If Globals.dtNarratives.Rows.Count = 0 Then Exit Sub
            ' Space ends a word, so the next letter starts a new fragment.
            If e.Key = Key.Space Then
                _CurrentText = ""
            ElseIf Asc(e.Key.ToString()) >= 65 And Asc(e.Key.ToString()) < 91 And e.Key.ToString().Length < 2 Then
                _CurrentText = _CurrentText + e.Key.ToString
            ElseIf e.Key = Key.Back Then
                ' Backspace with a selection drops as many letters as are selected, provided the
                ' fragment is at least that long. Without a selection it drops one letter, so
                ' "CONT" becomes "CON".
                If _CurrentText <> "" Then
                    If txtnotes.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtnotes.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtnotes.SelectedText.Length)
                        End If
                    Else
                        _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - 1)
                    End If
                End If
            ElseIf e.Key = Key.Delete Then
                ' Without a selection Delete removes the character after the caret, so the fragment is kept.
                If _CurrentText <> "" Then
                    If txtnotes.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtnotes.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtnotes.SelectedText.Length)
                        End If
                    End If
                End If


            ElseIf e.Key = Key.Escape Then
                ' Escape with the list open only closes it and sets _exit False, so the window's
                ' Escape handler does not close the window on this same press.
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _exit = False
                End If
            ElseIf e.Key = Key.Enter Then
                ' Enter with the list open closes it and starts a new fragment, so the next
                ' letters search again from scratch.
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _CurrentText = ""
                End If
            ElseIf e.Key = Key.Down Or e.Key = Key.Up Then
                If PopupIn.IsOpen Then
                    PopupIn.Focus()
                    gvIntellisense.Focus()
                Else
                    ' With no list open they move the caret, which ends the word.
                    _CurrentText = ""
                End If

            ElseIf e.Key = Key.F2 Then
                ' F2 opens the whole unfiltered list at the caret, selects the first row and moves
                ' focus into the grid so the arrow keys move through it.
                gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView

                PopupIn.StaysOpen = False
                PopupIn.PlacementTarget = txtnotes
                PopupIn.PlacementRectangle = txtnotes.GetRectFromCharacterIndex(txtnotes.CaretIndex)
                PopupIn.Placement = Primitives.PlacementMode.Bottom
                PopupIn.IsOpen = True
                PopupIn.Focus()
                gvIntellisense.SelectedIndex = 0
                gvIntellisense.Focus()

            Else
                ' Any other key, apart from Shift or Caps Lock, ends the word or moves the caret.
                If e.Key <> Key.LeftShift And e.Key <> Key.RightShift And e.Key <> Key.Capital Then
                    _CurrentText = ""
                End If
            End If
            ' Searching starts at three letters and is skipped for Escape, Enter and F2, which
            ' have already set the popup. For example "CON" builds the filter Narrative like
            ' '%CON%', which matches narratives that contain those letters anywhere.
            If _CurrentText.Length > 2 And e.Key <> Key.Escape And e.Key <> Key.Enter And e.Key <> Key.F2 Then
                Dim drselect() As DataRow = Globals.dtNarratives.Select("Narrative like '%" + _CurrentText.Trim & "%'")
                If drselect.Count > 0 Then
                    ' Matches are copied into a clone that has the same columns but no rows, so
                    ' the shared narrative table and its default view stay whole for other uses.
                    Dim dtmp As DataTable = Globals.dtNarratives.Clone
                    Dim i As Integer = 0
                    For i = 0 To drselect.Count - 1
                        dtmp.ImportRow(drselect(i))
                    Next

                    gvIntellisense.ItemsSource = dtmp.DefaultView
                    gvIntellisense.SelectAll()
                    PopupIn.StaysOpen = False
                    PopupIn.PlacementTarget = txtnotes
                    PopupIn.PlacementRectangle = txtnotes.GetRectFromCharacterIndex(txtnotes.CaretIndex)
                    PopupIn.Placement = Primitives.PlacementMode.Bottom
                    PopupIn.IsOpen = True
                Else
                    ' With no match the grid goes back to the full list and the popup closes, and
                    ' the fragment keeps growing as letters are typed.
                    gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
                    PopupIn.IsOpen = False
                End If
            End If

            ' Records Notes as the box with the caret and its pre-keystroke selection start, for
            ' use when a narrative is later inserted.
            _CursorPosition = "Notes"
            selectionStart = txtnotes.SelectionStart
        Catch ex As Exception
            Dim b = ex
        End Try
    End Sub

    ''' <summary>
    ''' Handles the Subject box in the same way as Notes: it tracks the fragment, searches from
    ''' three letters, and handles Escape, Enter, F2 and the arrows. Its popup is anchored to
    ''' txtSubject, and it records Subject as the caret position.
    ''' </summary>
    Private Sub txtSubject_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtSubject.PreviewKeyDown
        Try
            _txtDocubleClick = ""
            If Globals.dtNarratives Is Nothing Then Exit Sub
            If Globals.dtNarratives.Rows.Count = 0 Then Exit Sub
            If e.Key = Key.Space Then
                _CurrentText = ""
            ElseIf Asc(e.Key.ToString()) >= 65 And Asc(e.Key.ToString()) < 91 And e.Key.ToString().Length < 2 Then
                _CurrentText = _CurrentText + e.Key.ToString
            ElseIf e.Key = Key.Back Then
                If _CurrentText <> "" Then
                    If txtSubject.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtSubject.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtSubject.SelectedText.Length)
                        End If
                    Else
                        _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - 1)
                    End If
                End If
            ElseIf e.Key = Key.Delete Then
                ' Without a selection Delete removes the character after the caret, so the fragment is kept.
                If _CurrentText <> "" Then
                    If txtSubject.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtSubject.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtSubject.SelectedText.Length)
                        End If
                    End If
                End If

            ElseIf e.Key = Key.Escape Then
                ' Closing the list here also sets _exit False, so the window's Escape handler
                ' ignores this press.
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _exit = False
                End If
            ElseIf e.Key = Key.Enter Then
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _CurrentText = ""
                End If
            ElseIf e.Key = Key.Down Or e.Key = Key.Up Then
                If PopupIn.IsOpen Then
                    PopupIn.Focus()
                    gvIntellisense.Focus()
                Else
                    ' With no list open they move the caret, which ends the word.
                    _CurrentText = ""
                End If

            ElseIf e.Key = Key.F2 Then
                gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView

                PopupIn.StaysOpen = False
                PopupIn.PlacementTarget = txtSubject
                PopupIn.PlacementRectangle = txtSubject.GetRectFromCharacterIndex(txtSubject.CaretIndex)
                PopupIn.Placement = Primitives.PlacementMode.Bottom
                PopupIn.IsOpen = True
                PopupIn.Focus()
                gvIntellisense.SelectedIndex = 0
                gvIntellisense.Focus()

            Else
                ' Any other key, apart from Shift or Caps Lock, ends the word or moves the caret.
                If e.Key <> Key.LeftShift And e.Key <> Key.RightShift And e.Key <> Key.Capital Then
                    _CurrentText = ""
                End If
            End If
            ' A fragment of three or more letters filters the narratives by substring into a
            ' cloned table shown under the Subject caret; no match restores the full list and
            ' closes the popup.
            If _CurrentText.Length > 2 And e.Key <> Key.Escape And e.Key <> Key.Enter And e.Key <> Key.F2 Then
                Dim drselect() As DataRow = Globals.dtNarratives.Select("Narrative like '%" + _CurrentText.Trim & "%'")
                If drselect.Count > 0 Then
                    Dim dtmp As DataTable = Globals.dtNarratives.Clone
                    Dim i As Integer = 0
                    For i = 0 To drselect.Count - 1
                        dtmp.ImportRow(drselect(i))
                    Next

                    gvIntellisense.ItemsSource = dtmp.DefaultView
                    gvIntellisense.SelectAll()
                    PopupIn.StaysOpen = False
                    PopupIn.PlacementTarget = txtSubject
                    PopupIn.PlacementRectangle = txtSubject.GetRectFromCharacterIndex(txtSubject.CaretIndex)
                    PopupIn.Placement = Primitives.PlacementMode.Bottom
                    PopupIn.IsOpen = True
                Else
                    gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
                    PopupIn.IsOpen = False
                End If

            End If

            ' Recorded after the filter so that it holds even when no popup opened, marking
            ' Subject and its pre-keystroke selection start.
            _CursorPosition = "Subject"
            selectionStart = txtSubject.SelectionStart
        Catch ex As Exception
            Dim b = ex
        End Try
    End Sub
End Class
