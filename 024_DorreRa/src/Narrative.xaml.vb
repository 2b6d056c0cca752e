' Provides narrative autocomplete and custom context menus for the diary action window's text
' boxes. Typing letters in txtOtherNotes builds a word fragment in _CurrentText. From three
' letters on, that fragment filters Globals.dtNarratives, and the PopupIn list of matches opens
' under the caret. Choosing an entry by Enter or double-click in gvIntellisense replaces the
' fragment with the narrative. The replacement uses the caret recorded in selectionStart and the
' box named in _CursorPosition, so the key handler must run before a pick. The context menu
' handlers rebuild the menu each time it opens, and deleting a narrative from the popup reloads
' the shared narrative table.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Filtering
Imports System.Data.OleDb
Imports System.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native
Imports System.Windows.Controls.Primitives

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog


#Region "Intellisense"

    ''' <summary>
    ''' Runs before the text box applies the key, so _CurrentText already includes the key just
    ''' pressed while the box text does not yet. The caret saved at the end of the handler is
    ''' therefore the position before that key's character.
    ''' </summary>
    Private Sub txtOtherNotes_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtOtherNotes.PreviewKeyDown

        Try
            ' Every keystroke leaves the double-click insert mode, so the next pick from the list
            ' replaces the typed fragment instead of inserting after a selection.
            _txtDocubleClick = ""
            ' With no narratives loaded there is nothing to match, so no tracking is done and the
            ' fragment and saved caret keep their earlier values.
            If Globals.dtNarratives Is Nothing Then
                Exit Sub
            Else
                If Globals.dtNarratives.Rows.Count = 0 Then
                    Exit Sub
                End If
            End If
            If e.Key = Key.Space Then
                ' Space ends a word, so the fragment starts again empty.
                _CurrentText = ""

            ElseIf Asc(e.Key.ToString()) >= 65 And Asc(e.Key.ToString()) < 91 And e.Key.ToString().Length < 2 Then
                ' Only letter keys reach this branch: their key names are one character between A
                ' and Z (codes 65 to 90), while names such as "D1" or "Space" are longer. Key
                ' names are upper case, so typing "car" builds "CAR".
                _CurrentText = _CurrentText & (e.Key.ToString())

            ElseIf e.Key = Key.Back Then
                ' Backspace with no selection drops the fragment's last letter. With a selection
                ' it drops as many letters from the end as are selected, e.g. "CARD" with two
                ' characters selected becomes "CA". A selection longer than the fragment leaves
                ' the fragment unchanged.
                If _CurrentText <> "" Then
                    If Not txtOtherNotes.SelectedText.Length > 0 Then
                        _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - 1)
                    Else
                        If _CurrentText.Length >= txtOtherNotes.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtOtherNotes.SelectedText.Length)
                        End If
                    End If
                End If

            ElseIf e.Key = Key.Delete Then
                ' With a selection, Delete trims the fragment from its end, the same way as Backspace.
                ' Without one it removes the character after the caret, so the fragment is kept.
                If _CurrentText <> "" And txtOtherNotes.SelectedText.Length > 0 Then
                    ' A selection longer than the fragment leaves the fragment as it is, so
                    ' Substring never gets a negative length.
                    If _CurrentText.Length >= txtOtherNotes.SelectedText.Length Then
                        _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtOtherNotes.SelectedText.Length)
                    End If
                End If
            ElseIf e.Key = Key.Escape Then
                ' Escape closes the list but keeps the fragment, so the next letter typed can
                ' bring the matches back.
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _exit = False
                End If
            ElseIf e.Key = Key.Enter Then
                ' Enter closes the list and ends the word; the lookup below skips Enter, so the
                ' list is not reopened by this same key.
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    _CurrentText = ""
                End If
            ElseIf e.Key = Key.Down Or e.Key = Key.Up Then
                ' With the list open, the arrow keys move focus into it so they step through the
                ' matches, and Enter is then handled by gvIntellisense_KeyDown.
                If PopupIn.IsOpen Then
                    PopupIn.Focus()
                    gvIntellisense.Focus()
                Else
                    ' With no list open they move the caret, which ends the word.
                    _CurrentText = ""
                End If

            ElseIf e.Key = Key.F2 Then
                ' F2 shows the full, unfiltered narrative list whatever has been typed, and
                ' focuses the first entry so it can be chosen with the keys.
                gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
                PopupIn.StaysOpen = False
                PopupIn.PlacementTarget = txtOtherNotes
                ' GetRectFromCharacterIndex gives the caret's box inside the text box, so with
                ' Bottom placement the popup opens just under the character being typed.
                PopupIn.PlacementRectangle = txtOtherNotes.GetRectFromCharacterIndex(txtOtherNotes.CaretIndex)
                PopupIn.Placement = PlacementMode.Bottom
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
            ' The lookup starts at three letters. Escape and Enter are left out so the popup they
            ' just closed is not opened again.
            If _CurrentText.Length > 2 And Not e.Key = System.Windows.Input.Key.Escape And Not e.Key = Key.Enter Then
                ' The LIKE pattern has wildcards on both ends, so the fragment can match anywhere
                ' in the Narrative column. With DataTable's default case-insensitive comparison,
                ' "CAR" matches "Car wash" and "Scarf".
                Dim rows() As DataRow = CType(Globals.dtNarratives, DataTable).Select("Narrative like '%" + _CurrentText.Trim + "%'")

                If rows.Count > 0 Then
                    ' Clone copies the columns but no rows, and ImportRow copies each match in.
                    ' The list is thus bound to a separate table, and the shared
                    ' Globals.dtNarratives keeps all its rows.
                    Dim dtIntell As DataTable = Globals.dtNarratives.Clone
                    Dim i As Int32
                    For i = 0 To rows.Count - 1

                        dtIntell.ImportRow(rows(i))
                    Next i

                    gvIntellisense.ItemsSource = dtIntell.DefaultView
                    gvIntellisense.SelectAll()
                    PopupIn.StaysOpen = False
                    PopupIn.PlacementTarget = txtOtherNotes
                    PopupIn.PlacementRectangle = txtOtherNotes.GetRectFromCharacterIndex(txtOtherNotes.CaretIndex)
                    PopupIn.Placement = PlacementMode.Bottom
                    PopupIn.IsOpen = True

                Else
                    ' With no match, the list is rebound to the full table and hidden, so F2 later
                    ' shows every narrative.
                    gvIntellisense.ItemsSource = Globals.dtNarratives.DefaultView
                    PopupIn.IsOpen = False
                End If
            End If

            ' Records which box the fragment belongs to. Both pick handlers branch on this value
            ' to choose the box to edit; "Notes" and "Subject" select txtnotes and txtSubject.
            _CursorPosition = "OtherNotes"
            ' This caret is saved before the key's character is inserted, so after the last letter
            ' of "CAR" it sits just before the "R".
            selectionStart = txtOtherNotes.SelectionStart


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Only a double-click on an actual list item counts. A hit test at the mouse point finds the
    ''' element under it, and LayoutHelper climbs from there to the enclosing ListBoxEditItem.
    ''' Clicks on empty space or other parts of the list return without change.
    ''' </summary>
    Private Sub gvIntellisense_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gvIntellisense.MouseDoubleClick
        Try
            Dim oListBox As ListBoxEdit = TryCast(sender, ListBoxEdit)
            If oListBox Is Nothing Then
                Return
            End If
            Dim dpoSource As DependencyObject = TryCast(oListBox.InputHitTest(e.GetPosition(oListBox)), DependencyObject)
            If dpoSource Is Nothing Then
                Return
            End If
            Dim item As ListBoxEditItem = LayoutHelper.FindParentObject(Of ListBoxEditItem)(dpoSource)
            If item Is Nothing Then
                Return
            End If
            ' With no insert mode set, the typed fragment is replaced by the chosen narrative in
            ' the box named by _CursorPosition.
            If _txtDocubleClick = "" Then
                If _CursorPosition = "Notes" Then
                    ' selectionStart was saved before the last letter went in, so it is moved one
                    ' place forward to sit after the fragment. Example: text "I CA", caret 4, type
                    ' R; selectionStart is 4 and the text becomes "I CAR" (length 5). It moves to
                    ' 5, Remove(2, 3) cuts "CAR", and the narrative plus a space goes in at 2.
                    If selectionStart < txtnotes.Text.Length Then
                        selectionStart = selectionStart + 1
                    End If
                    txtnotes.Text = txtnotes.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    ' SelectedItem(2) reads the third column of the chosen row. A space is
                    ' appended so typing can go on straight away.
                    txtnotes.Text = txtnotes.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString() + " ")
                    ' The caret is put just after the inserted narrative and its trailing space:
                    ' start of the fragment, plus the narrative length, plus one.
                    txtnotes.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtnotes.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                ElseIf _CursorPosition = "Subject" Then
                    If selectionStart < txtSubject.Text.Length Then
                        selectionStart = selectionStart + 1
                    End If
                    txtSubject.Text = txtSubject.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    txtSubject.Text = txtSubject.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString() + " ")

                    txtSubject.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtSubject.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                ElseIf _CursorPosition = "OtherNotes" Then
                    If selectionStart < txtOtherNotes.Text.Length Then
                        selectionStart = selectionStart + 1
                    End If
                    txtOtherNotes.Text = txtOtherNotes.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    txtOtherNotes.Text = txtOtherNotes.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString() + " ")

                    txtOtherNotes.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtOtherNotes.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                End If


            Else
                ' In insert mode nothing is removed. The narrative goes right after the current
                ' selection (its start plus its length), the caret is placed after the inserted
                ' text and space, and the mode is cleared so the next pick replaces again.
                If _txtDocubleClick = "Notes" Then
                    Dim selTextLength As Integer = txtnotes.SelectedText.Length
                    txtnotes.Text = txtnotes.Text.Insert(selectionStart + selTextLength, gvIntellisense.SelectedItem(2).ToString() + " ")
                    txtnotes.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                    txtnotes.SelectionStart = selectionStart + selTextLength + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    _txtDocubleClick = ""
                ElseIf _txtDocubleClick = "Subject" Then
                    Dim selTextLength As Integer = txtSubject.SelectedText.Length
                    txtSubject.Text = txtSubject.Text.Insert(selectionStart + selTextLength, gvIntellisense.SelectedItem(2).ToString() + " ")
                    txtSubject.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                    txtSubject.SelectionStart = selectionStart + selTextLength + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    _txtDocubleClick = ""
                ElseIf _txtDocubleClick = "OtherNotes" Then
                    Dim selTextLength As Integer = txtOtherNotes.SelectedText.Length
                    txtOtherNotes.Text = txtOtherNotes.Text.Insert(selectionStart + selTextLength, gvIntellisense.SelectedItem(2).ToString() + " ")
                    txtOtherNotes.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                    txtOtherNotes.SelectionStart = selectionStart + selTextLength + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    _txtDocubleClick = ""
                End If


            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Enter in the list performs the same replacement as a double-click, but uses selectionStart
    ''' exactly as saved, without the one-place adjustment.
    ''' </summary>
    Private Sub gvIntellisense_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles gvIntellisense.KeyDown
        Try
            If e.Key = System.Windows.Input.Key.Enter Then
                If _CursorPosition = "Notes" Then
                    txtnotes.Text = txtnotes.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    txtnotes.Text = txtnotes.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2) + " ")
                    PopupIn.IsOpen = False

                    txtnotes.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtnotes.Focus()
                    _CurrentText = ""
                ElseIf _CursorPosition = "Subject" Then
                    txtSubject.Text = txtSubject.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    txtSubject.Text = txtSubject.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString() + " ")

                    txtSubject.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtSubject.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                ElseIf _CursorPosition = "OtherNotes" Then
                    txtOtherNotes.Text = txtOtherNotes.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                    txtOtherNotes.Text = txtOtherNotes.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString() + " ")

                    txtOtherNotes.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString().Length + 1
                    txtOtherNotes.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False

                End If

            ElseIf e.Key = System.Windows.Input.Key.Escape Then
                ' Escape closes the list and sends focus back to the box the fragment came from.
                ' Any position other than Subject or OtherNotes falls back to txtnotes.
                PopupIn.IsOpen = False
                If _CursorPosition = "Subject" Then
                    txtSubject.Focus()
                ElseIf _CursorPosition = "OtherNotes" Then
                    txtOtherNotes.Focus()
                Else
                    txtnotes.Focus()
                End If
                _exit = False

            End If
            ' Any key in the list clears the double-click insert mode.
            _txtDocubleClick = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds txtnotes' menu from scratch each time it opens. Items are inserted at the running
    ''' index i, so they appear in this order: spelling suggestions, Add to Dictionary, Add to
    ''' Narrative, then the editing commands.
    ''' </summary>
    Private Sub txtnotes_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        Dim i As Integer = 0
        Dim suggestion As String
        txtnotes.ContextMenu.Items.Clear()
        Dim menuItem As MenuItem
        ' GetSpellingError returns Nothing when the caret is not inside a misspelled word; the
        ' disabled "No Suggestions" item then stands in for the list.
        Dim spellError As SpellingError = txtnotes.GetSpellingError(txtnotes.CaretIndex)
        ' Splitting on spaces gives 1 piece for an empty or one-word selection, 2 for "two words"
        ' and 3 for "a b c". Suggestions are therefore offered only when at most two words are
        ' selected.
        If txtnotes.SelectedText.Split(" ").Count <= 2 Then
            If Not spellError Is Nothing AndAlso spellError.Suggestions.Count >= 1 Then
                For Each suggestion In spellError.Suggestions
                    menuItem = New MenuItem()
                    menuItem.Header = suggestion
                    menuItem.FontWeight = FontWeights.Bold
                    ' CorrectSpellingError, given the suggestion as its parameter, replaces the
                    ' misspelled word in txtnotes with that suggestion.
                    menuItem.Command = EditingCommands.CorrectSpellingError
                    menuItem.CommandParameter = suggestion
                    menuItem.CommandTarget = txtnotes
                    txtnotes.ContextMenu.Items.Insert(i, menuItem)
                    i += 1
                Next suggestion
                Dim MainEdit_separator As Separator = New Separator()
                txtnotes.ContextMenu.Items.Insert(i, MainEdit_separator)
                i += 1
                menuItem = New MenuItem()
                menuItem.Header = "Ignore All"
                ' IgnoreSpellingError makes the box stop flagging every occurrence of this word.
                menuItem.Command = EditingCommands.IgnoreSpellingError
                menuItem.CommandTarget = txtnotes
                txtnotes.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            Else
                menuItem = New MenuItem()
                menuItem.Header = "No Suggestions"
                menuItem.IsEnabled = False
                txtnotes.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            End If
        Else
            menuItem = New MenuItem()
            menuItem.Header = "No Suggestions"
            menuItem.IsEnabled = False
            txtnotes.ContextMenu.Items.Insert(i, menuItem)
            i += 1
        End If
        If txtnotes.SelectedText.Split(" ").Count <= 2 Then
            ' GetSpellingErrorStart returns -1 when the caret is not on a spelling error, so Add
            ' to Dictionary is offered only for a misspelled word. The start found here is what
            ' SelectSpellingErrorOnClick receives.
            Me.selectionStart = txtnotes.GetSpellingErrorStart(txtnotes.CaretIndex)
            If selectionStart >= 0 Then
                Dim MainEdit_separatorDictionary As Separator = New Separator()
                txtnotes.ContextMenu.Items.Insert(i, MainEdit_separatorDictionary)
                i += 1
                menuItem = New MenuItem()
                menuItem.Header = "Add to Dictionary"
                ' The misspelled word is selected when the add-to-dictionary item is clicked, before
                ' the add-to-dictionary click runs.
                Globals.SelectSpellingErrorOnClick(menuItem, txtnotes, selectionStart)
                menuItem.Command = EditingCommands.IgnoreSpellingError
                menuItem.CommandTarget = txtnotes
                ' A click runs both the IgnoreSpellingError command and AddToDict_Click.
                AddHandler menuItem.Click, AddressOf Me.AddToDict_Click
                txtnotes.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            End If
        End If

        'Adding narratives to the dictionary
        Me.selectionStart = txtnotes.SelectionStart
        ' selectionStart has just been overwritten with the selection's start, replacing the
        ' spelling-error start set above. Add to Narrative is offered only when some text is
        ' selected.
        If txtnotes.SelectedText.Length > 0 Then
            Dim MainEdit_separatorDictionary As Separator = New Separator()
            txtnotes.ContextMenu.Items.Insert(i, MainEdit_separatorDictionary)
            i += 1
            menuItem = New MenuItem()
            menuItem.Header = "Add to Narrative"
            txtnotes.SelectionStart = selectionStart
            txtnotes.SelectionLength = txtnotes.SelectedText.Length
            menuItem.CommandTarget = txtnotes
            AddHandler menuItem.Click, AddressOf Me.AddToNarrativeDictNotes_Click
            txtnotes.ContextMenu.Items.Insert(i, menuItem)
            i += 1
        End If

        ' These editing items set a command but no header; WPF MenuItem shows the command's own
        ' text. With no CommandTarget, the commands act on the focused element.
        Dim MainEditPrim_separator As Separator = New Separator()
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_separator)
        i += 1
        Dim MainEditPrim_cut_Click As MenuItem = New MenuItem()
        MainEditPrim_cut_Click.Command = ApplicationCommands.Cut
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_cut_Click)
        i += 1
        Dim MainEditPrim_copy_Click As MenuItem = New MenuItem()
        MainEditPrim_copy_Click.Command = ApplicationCommands.Copy
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_copy_Click)
        i += 1
        Dim MainEditPrim_paste_Click As MenuItem = New MenuItem()
        MainEditPrim_paste_Click.Command = ApplicationCommands.Paste
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_paste_Click)
        i += 1
        Dim MainEditPrim_Separator2 As Separator = New Separator()
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_Separator2)
        i += 1
        Dim MainEditPrim_delete_Click As MenuItem = New MenuItem()
        MainEditPrim_delete_Click.Command = ApplicationCommands.Delete
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_delete_Click)
        i += 1
        Dim MainEditPrim_separator3 As Separator = New Separator()
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_separator3)
        i += 1
        Dim MainEditPrim_selectAll_Click As MenuItem = New MenuItem()
        MainEditPrim_selectAll_Click.Command = ApplicationCommands.SelectAll
        txtnotes.ContextMenu.Items.Insert(i, MainEditPrim_selectAll_Click)
        i += 1

    End Sub
    ''' <summary>
    ''' Builds txtSubject's menu the same way as txtnotes'. Here Add to Dictionary runs
    ''' AddToDict_Click1 and Add to Narrative runs AddToNarrativeDictSubject_Click.
    ''' </summary>
    Private Sub txtSubject_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        Dim i As Integer = 0
        Dim suggestion As String
        txtSubject.ContextMenu.Items.Clear()
        Dim menuItem As MenuItem
        Dim spellError As SpellingError = txtSubject.GetSpellingError(txtSubject.CaretIndex)

        ' The same word-count test as for txtnotes: suggestions appear only when the selection
        ' holds at most one space.
        If txtSubject.SelectedText.Split(" ").Count <= 2 Then
            If Not spellError Is Nothing AndAlso spellError.Suggestions.Count >= 1 Then
                For Each suggestion In spellError.Suggestions
                    menuItem = New MenuItem()
                    menuItem.Header = suggestion
                    menuItem.FontWeight = FontWeights.Bold
                    menuItem.Command = EditingCommands.CorrectSpellingError
                    menuItem.CommandParameter = suggestion
                    menuItem.CommandTarget = txtSubject
                    txtSubject.ContextMenu.Items.Insert(i, menuItem)
                    i += 1
                Next suggestion
                Dim MainEdit_separator As Separator = New Separator()
                txtSubject.ContextMenu.Items.Insert(i, MainEdit_separator)
                i += 1
                menuItem = New MenuItem()
                menuItem.Header = "Ignore All"
                menuItem.Command = EditingCommands.IgnoreSpellingError
                menuItem.CommandTarget = txtSubject
                txtSubject.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            Else
                menuItem = New MenuItem()
                menuItem.Header = "No Suggestions"
                menuItem.IsEnabled = False
                txtSubject.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            End If
        Else
            menuItem = New MenuItem()
            menuItem.Header = "No Suggestions"
            menuItem.IsEnabled = False
            txtSubject.ContextMenu.Items.Insert(i, menuItem)
            i += 1
        End If
        If txtSubject.SelectedText.Split(" ").Count <= 2 Then
            ' -1 here means no spelling error at the caret, so no Add to Dictionary item is added.
            Me.selectionStart = txtSubject.GetSpellingErrorStart(txtSubject.CaretIndex)
            If selectionStart >= 0 Then
                Dim MainEdit_separatorDictionary1 As Separator = New Separator()
                txtSubject.ContextMenu.Items.Insert(i, MainEdit_separatorDictionary1)
                i += 1
                menuItem = New MenuItem()
                menuItem.Header = "Add to Dictionary"
                Globals.SelectSpellingErrorOnClick(menuItem, txtSubject, selectionStart)
                menuItem.Command = EditingCommands.IgnoreSpellingError
                menuItem.CommandTarget = txtSubject
                AddHandler menuItem.Click, AddressOf Me.AddToDict_Click1
                txtSubject.ContextMenu.Items.Insert(i, menuItem)
                i += 1
            End If
        End If

        'Adding narratives to the dictionary
        Me.selectionStart = txtSubject.SelectionStart
        ' The Add to Narrative item appears only when text is selected in txtSubject.
        If txtSubject.SelectedText.Length > 0 Then
            Dim MainEdit_separatorDictionary1 As Separator = New Separator()
            txtSubject.ContextMenu.Items.Insert(i, MainEdit_separatorDictionary1)
            i += 1
            menuItem = New MenuItem()
            menuItem.Header = "Add to Narrative"
            txtSubject.SelectionStart = selectionStart
            txtSubject.SelectionLength = txtSubject.SelectedText.Length
            menuItem.CommandTarget = txtSubject
            AddHandler menuItem.Click, AddressOf Me.AddToNarrativeDictSubject_Click
            txtSubject.ContextMenu.Items.Insert(i, menuItem)
            i += 1
        End If

        Dim MainEditPrim_separator As Separator = New Separator()
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_separator)
        i += 1
        Dim MainEditPrim_cut_Click As MenuItem = New MenuItem()
        MainEditPrim_cut_Click.Command = ApplicationCommands.Cut
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_cut_Click)
        i += 1
        Dim MainEditPrim_copy_Click As MenuItem = New MenuItem()
        MainEditPrim_copy_Click.Command = ApplicationCommands.Copy
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_copy_Click)
        i += 1
        Dim MainEditPrim_paste_Click As MenuItem = New MenuItem()
        MainEditPrim_paste_Click.Command = ApplicationCommands.Paste
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_paste_Click)
        i += 1
        Dim MainEditPrim_Separator2 As Separator = New Separator()
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_Separator2)
        i += 1
        Dim MainEditPrim_delete_Click As MenuItem = New MenuItem()
        MainEditPrim_delete_Click.Command = ApplicationCommands.Delete
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_delete_Click)
        i += 1
        Dim MainEditPrim_separator3 As Separator = New Separator()
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_separator3)
        i += 1
        Dim MainEditPrim_selectAll_Click As MenuItem = New MenuItem()
        MainEditPrim_selectAll_Click.Command = ApplicationCommands.SelectAll
        txtSubject.ContextMenu.Items.Insert(i, MainEditPrim_selectAll_Click)
        i += 1
    End Sub


    ''' <summary>
    ''' Acts only when an entry is selected in the list. It runs the statement stored as
    ''' DeleteIntellisense with the current handler and the selected value. The table returned
    ''' replaces Globals.dtNarratives, so later lookups and F2 use the new rows.
    ''' </summary>
    Private Sub PopDelete_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles PopDelete.PreviewMouseDown
        If Not gvIntellisense.EditValue Is Nothing Then
            ' OleDb binds parameters by position rather than by name, so handler-then-id must
            ' match the order of the placeholders in the statement.
            Dim arrParam() As OleDbParameter = {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
            New OleDbParameter("@Id", gvIntellisense.EditValue)}
            Globals.dtNarratives = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("DeleteIntellisense"), arrParam, True)
            PopupIn.IsOpen = False
        End If
    End Sub

#End Region


End Class
