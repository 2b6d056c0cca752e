' Records a new telephone message against a case, or edits an existing one, and saves it to the
' diary, optionally emailing it to the chosen handler and to the people picked from the notify
' list. The constructor runs LoadData, which fills the handler and notify lookups and then either
' prefills a new entry or loads the existing action by its id. Save and Email both check the case
' code through ValidateCaseCode and open the matter search when the code is unknown. They then
' call InsertDiary, which sets actionid from an output parameter; InsertDiaryDelegation and the
' phone log selection read that id, so InsertDiary must run first. The message box has a rebuilt
' spell-check context menu, a per-handler custom dictionary file and a narrative autocomplete
' popup. The key and popup handlers share _CurrentText, selectionStart and _txtDocubleClick to
' decide what text the popup inserts.
#Region "Imports..."

Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Xml
Imports DevExpress.Xpf.Editors
Imports KeyhouseData
Imports DevExpress.Xpf.Grid.TreeList
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Globalization
Imports DevExpress.Xpf.Core.Native
Imports KHNetworkSecurity

#End Region ' Imports...

''' <summary>
''' Dialog window that plugs into the application's IDialog contract. Most IDialog members are empty
''' here; the work happens in the event handlers below.
''' </summary>
Public Class AddPhoneLogWindow

#Region "Variables..."
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
#End Region ' Variables...
    Private actionid As Integer
    ''' <summary>
    ''' Fallback date that InsertDiary uses when txtDate has no value. It is set to now for new
    ''' entries and to the stored DATE for edits.
    ''' </summary>
    Private Exdate As DateTime

    ''' <summary>
    ''' Start time sent as DYSTARTTIME. InsertDiary replaces it with txtEndTime whenever that box is
    ''' not empty.
    ''' </summary>
    Private Extime As String
    ''' <summary>
    ''' Team of the selected handler, read from column 3 of the lookup row. It feeds TEAMCODE and
    ''' the delegation "team" attribute.
    ''' </summary>
    Private lkTeam As String
    ''' <summary>
    ''' Handler email address, read from column 6 of the lookup row. SendMail appends the notify
    ''' addresses to it in place.
    ''' </summary>
    Private SendTo As String
    ''' <summary>
    ''' "ADD" and "ADDCASE" mean a new entry, and any other value means an edit. LoadData,
    ''' InsertDiary, Save and Email all branch on it.
    ''' </summary>
    Private ActionStatus As String
    ''' <summary>
    ''' Semicolon-joined codes of the checked notify nodes. It builds up while nodes are checked, is
    ''' copied into txtNotify when the popup closes, and then starts again from empty.
    ''' </summary>
    Private _code As Object = ""
    ''' <summary>
    ''' "Y" when the loaded record's handler is retired. In that case the handler is shown read-only
    ''' and _FeCode is saved instead of the lookup value.
    ''' </summary>
    Private _Retired As String
    Private _FeCode As String
    ''' <summary>
    ''' Set to False once the window starts closing, so that txtCase losing focus during the close
    ''' does not open the matter search.
    ''' </summary>
    Private _IsClose As Object = True
    ''' <summary>
    ''' Caret position captured by the key and mouse handlers. The popup insert handlers use it to
    ''' work out where text is removed and inserted.
    ''' </summary>
    Private selectionStart As Integer = 0
    ''' <summary>
    ''' Letters typed since the last word break, built from key names, so they are upper case. Once
    ''' it is longer than 2 characters the narrative list is filtered by it.
    ''' </summary>
    Private _CurrentText As String = ""
    ''' <summary>
    ''' False right after Escape has closed the narrative popup. The window KeyDown then swallows
    ''' that Escape once instead of closing the window.
    ''' </summary>
    Private _exit As Boolean = True
    ''' <summary>
    ''' "Message" when the popup was opened by double-clicking the message box. In that mode a
    ''' chosen narrative is inserted after the selection instead of replacing the typed fragment.
    ''' </summary>
    Private _txtDocubleClick As String = ""
#Region "Functions..."

    ''' <summary>
    ''' ActionStatus must be set before LoadData, because LoadData chooses between the new and edit
    ''' paths from it.
    ''' </summary>
    Public Sub New(ByVal status As String)

        ' This call is required by the designer.
        InitializeComponent()
        ActionStatus = status
        LoadData()        ' Add any initialization after the InitializeComponent() call.
        'Increase Performance of SpellCheck
        If NetworkSecurity.FileExists(EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex") Then
            ' The handler's own dictionary file is attached only when it already exists.
            ' AddToDictionary appends to the same path.
            txtMessage.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex"))
        End If
    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' Remove custom dictionary entries
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Detaches every custom dictionary before the window goes. The loop repeats until the
        ' collection is empty, so it covers any number of entries.
        While txtMessage.SpellCheck.CustomDictionaries.Count > 0
            txtMessage.SpellCheck.CustomDictionaries.RemoveAt(0)
        End While

        Me.Owner.Focus()
        KillMyTimers(True)
        ' Stops txtCase_LostFocus from running the case check while the window closes.
        _IsClose = False
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Runs when the chosen handler changes. It refreshes the team and address, reloads the notify
    ''' list for the new handler code, and clears txtNotify because earlier picks came from the
    ''' previous handler's list. Any exception is logged and not shown.
    ''' </summary>
    Private Sub lkFeeEarner_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkFeeEarner.SelectedIndexChanged
        Try
            If lkFeeEarner.SelectedItem Is Nothing Then
                lkTeam = ""
            Else
                lkTeam = lkFeeEarner.SelectedItem(3).ToString.Trim
                SendTo = lkFeeEarner.SelectedItem(6).ToString.Trim
            End If

            Dim sFnCode = lkFeeEarner.EditValue.ToString.Trim
            Dim Params(0) As OleDbParameter
            Params(0) = New OleDb.OleDbParameter("@CODE", sFnCode)

            ' The notify list depends on the handler code, so a different handler gives a
            ' different set of people to notify.
            Dim dtPhoneNotifyList As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetPhoneNotify"), Params)
            lkStatus.ItemsSource = dtPhoneNotifyList
            txtNotify.Text = ""
        Catch exc As Exception
            Application.LogHandledError(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the case code when the box loses focus, except while the window is closing. An empty
    ''' box, or a code for which ValidateCaseCode returns Nothing, opens the matter search and then
    ''' moves focus to the date.
    ''' </summary>
    Private Sub txtCase_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCase.LostFocus
        If _IsClose = True Then
            If Not String.IsNullOrEmpty(txtCase.Text) Then
                Dim _response As String = ValidateCaseCode()

                If _response IsNot Nothing Then
                    If _response = "0" Then

                        LoadCasePopup()
                        txtDate.Focus()

                    End If
                Else
                    LoadCasePopup()
                    txtDate.Focus()
                    Return
                End If
            Else
                LoadCasePopup()
                txtDate.Focus()
                ' An empty code also clears any description left over from an earlier case.
                lblCaseDescription.Text = Nothing
                lblCaseDescription.ToolTip = Nothing
            End If


        End If
    End Sub

    ''' <summary>
    ''' Opens the matter search on demand. Choosing a matter fills txtCase and the description.
    ''' </summary>
    Private Sub btnCase_Click(sender As Object, e As RoutedEventArgs) Handles btnCase.Click
        LoadCasePopup()
    End Sub

    ''' <summary>
    ''' Save runs its checks in a fixed order: the time field, then the case code, then a handler
    ''' (unless the record is retired). After that it writes the diary row and, for new entries, the
    ''' delegation. Finally it shows the saved row in the phone log page and closes the window. Any
    ''' failed step returns and leaves the window open.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        If ValidateInvalidError() Then
            'Validate Case
            If Not String.IsNullOrEmpty(txtCase.Text.Trim()) Then
                Dim _response As String = ValidateCaseCode()

                If _response IsNot Nothing Then
                    If _response = "0" Then
                        LoadCasePopup()
                        Return
                    End If
                Else
                    LoadCasePopup()
                    Return
                End If
            Else
                LoadCasePopup()
                lblCaseDescription.Text = Nothing
                lblCaseDescription.ToolTip = Nothing
                Return
            End If

            'Call Validation for FeeEarner

            If Not _Retired = "Y" Then
                If lkFeeEarner.SelectedItem Is Nothing Then
                    lblErrorMessage.Content = GetResourceString("SelectForWho")
                    Return
                End If
            End If

            If ActionStatus = "ADD" Or ActionStatus = "ADDCASE" Then


                ' InsertDiary shows its own error and returns False, so nothing after it runs when
                ' the write fails.
                If Not InsertDiary() Then Return
                ' Only new entries get a delegation record, and it uses the actionid that
                ' InsertDiary has just set.
                InsertDiaryDelegation()

                Dim moDoc As CentrePhoneLog = Nothing, o As Object = Nothing

                ' Takes the first CentrePhoneLog among the centre page's children. Once one is
                ' found, later children are skipped.
                For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If moDoc Is Nothing Then
                        moDoc = TryCast(o, CentrePhoneLog)
                    End If
                Next
                If moDoc IsNot Nothing Then
                    If moDoc.Visibility = Visibility.Visible Then


                        ' The page is reloaded first so that the new row exists before
                        ' SelectPhoneItem looks it up by actionid.
                        moDoc.ReloadPage()
                        moDoc.SelectPhoneItem(actionid)
                    Else


                        With Globals.oMainWindow
                            ' Switches the main window to the phone log view. The centre children
                            ' are then searched again so that the page shown can be found and the
                            ' row selected.
                            .MainBottomMenu.SetActive("SearchOpenPhoneLog")
                            .MainRibbonBar.grbPhoneLog.SetView("PhoneLog")
                        End With
                    End If

                    For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                        If moDoc Is Nothing Then
                            moDoc = TryCast(o, CentrePhoneLog)
                        End If
                    Next

                    If moDoc.Visibility = Visibility.Visible Then
                        moDoc.SelectPhoneItem(actionid)
                    End If

                Else
                    With Globals.oMainWindow
                        .MainBottomMenu.SetActive("SearchOpenPhoneLog")
                        .MainRibbonBar.grbPhoneLog.SetView("PhoneLog")
                    End With
                    For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                        If moDoc Is Nothing Then
                            moDoc = TryCast(o, CentrePhoneLog)
                        End If
                    Next

                    If moDoc.Visibility = Visibility.Visible Then
                        moDoc.SelectPhoneItem(actionid)
                    End If
                End If
                Me.Close()


            Else
                ' The edit path rewrites the existing diary row and creates no delegation.
                If Not InsertDiary() Then Return
                Dim moDoc As CentrePhoneLog = Nothing, o As Object = Nothing

                For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If moDoc Is Nothing Then
                        moDoc = TryCast(o, CentrePhoneLog)
                    End If
                Next
                If moDoc IsNot Nothing Then
                    If moDoc.Visibility = Visibility.Visible Then


                        moDoc.ReloadPage()
                        moDoc.SelectPhoneItem(actionid)
                    Else


                        With Globals.oMainWindow
                            .MainBottomMenu.SetActive("SearchOpenPhoneLog")
                            .MainRibbonBar.grbPhoneLog.SetView("PhoneLog")
                        End With
                        For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                            If moDoc Is Nothing Then
                                moDoc = TryCast(o, CentrePhoneLog)
                            End If
                        Next
                        If moDoc.Visibility = Visibility.Visible Then
                            moDoc.SelectPhoneItem(actionid)
                        End If
                    End If


                Else
                    With Globals.oMainWindow
                        .MainBottomMenu.SetActive("SearchOpenPhoneLog")
                        .MainRibbonBar.grbPhoneLog.SetView("PhoneLog")
                    End With
                    For Each o In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                        If moDoc Is Nothing Then
                            moDoc = TryCast(o, CentrePhoneLog)
                        End If
                    Next

                    If moDoc.Visibility = Visibility.Visible Then
                        moDoc.SelectPhoneItem(actionid)
                    End If

                End If

                Me.Close()
            End If
        End If


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Clearing the flag before Close keeps txtCase_LostFocus from opening the matter search as
        ' focus leaves.
        _IsClose = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the message like Save does and also emails it. A handler is required first. Notify
    ''' addresses are then worked out, the case is checked, and InsertDiary runs, followed by the
    ''' delegation for new entries and then SendMail. Exceptions go to the application exception
    ''' handler.
    ''' </summary>
    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try

            Dim _FeeEarner As Object
            _FeeEarner = lkFeeEarner.EditValue
            If _FeeEarner Is Nothing Then
                lblErrorMessage.Content = GetResourceString("SelectForWho")
                Exit Sub
            End If

            'To get Email Address of Notified tp users in case of Opened Email
            Dim OpenParams(0) As OleDbParameter
            OpenParams(0) = New OleDb.OleDbParameter("@CODE", _FeeEarner)
            ' The notify list is queried again for the chosen handler, so that the codes in
            ' txtNotify can be mapped to email addresses.
            Dim dtPhoneNotifyList As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetPhoneNotify"), OpenParams)

            ' Example: txtNotify "AB;CD" with rows AB→E1 and CD→E2 gives str "E1;E2". Codes with
            ' no matching row are skipped.
            Dim _EmailIds As String() = txtNotify.Text.Split(";"c)
            Dim str As String = ""
            If dtPhoneNotifyList IsNot Nothing Then
                If dtPhoneNotifyList.Rows.Count > 0 Then
                    For Each Email In _EmailIds
                        For Each dr As DataRow In dtPhoneNotifyList.Rows
                            ' A row can match more than one split entry if txtNotify repeats a
                            ' code, and its address is then added once for each repeat.
                            If dr("Code") = Email Then
                                If str = "" Then
                                    str = dr("Email").ToString.Trim
                                Else
                                    str = str & ";" & dr("Email").ToString.Trim
                                End If
                            End If
                        Next
                    Next
                End If
            End If


            ' Same case check as Save: an empty or unknown code opens the matter search and stops
            ' here.
            If Not String.IsNullOrEmpty(txtCase.Text.Trim()) Then
                Dim _response As String = ValidateCaseCode()

                If _response IsNot Nothing Then
                    If _response = "0" Then
                        LoadCasePopup()
                        Return
                    End If
                Else
                    LoadCasePopup()
                    Return
                End If
            Else
                LoadCasePopup()
                lblCaseDescription.Text = Nothing
                lblCaseDescription.ToolTip = Nothing
                Return
            End If

            If lkFeeEarner.EditValue Is Nothing Then
                lblErrorMessage.Content = GetResourceString("SelectForWho")
            ElseIf txtCaller.Text Is Nothing Then
                lblErrorMessage.Content = GetResourceString("EnterCaller")
            ElseIf txtMessage.Text Is Nothing Then
                lblErrorMessage.Content = GetResourceString("EnterMessage")
            Else
                ' New entries get a delegation before the mail. Edits only rewrite the row and
                ' send.
                If ActionStatus = "ADD" Or ActionStatus = "ADDCASE" Then
                    If Not InsertDiary() Then Exit Sub
                    InsertDiaryDelegation()
                    SendMail(str)
                Else
                    If Not InsertDiary() Then Exit Sub
                    SendMail(str)
                End If
            End If

            Me.Close()
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
        End Try

    End Sub

    Private Sub AddPhoneLog_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded, Me.Loaded

    End Sub

    ''' <summary>
    ''' Moves the codes collected while nodes were checked into txtNotify, then resets the collector
    ''' for the next time the popup opens.
    ''' </summary>
    Private Sub lkStatus_PopupClosing(sender As Object, e As ClosePopupEventArgs) Handles lkStatus.PopupClosing
        txtNotify.Text = ""
        txtNotify.Text = _code
        _code = ""
    End Sub

    ''' <summary>
    ''' Keeps _code in step with the checked nodes, using column 1 of each node's row. Checking
    ''' appends the code; unchecking rebuilds the string without it. Example: _code "A;B;C" with B
    ''' unchecked becomes "A;C".
    ''' </summary>
    Private Sub View_NodeCheckStateChanged(sender As Object, e As TreeListNodeEventArgs)
        Dim _code1 As String = ""
        If e.Node.IsChecked = True Then

            If _code = "" Then
                _code = CType(e.Node.Content, DataRowView).Row.ItemArray(1).ToString.Trim
            Else
                _code = _code + ";" + CType(e.Node.Content, DataRowView).Row.ItemArray(1).ToString.Trim
            End If
        Else
            Dim str As String() = _code.ToString.Split(";"c)
            For Each element As String In str
                If element <> CType(e.Node.Content, DataRowView).Row.ItemArray(1).ToString.Trim Then
                    If _code1 = "" Then
                        _code1 = element
                    Else
                        _code1 = _code1 + ";" + element
                    End If
                End If
            Next
            _code = _code1
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window, except when it has just closed the narrative popup (_exit False).
    ''' That one key press is marked handled and the flag is reset.
    ''' </summary>
    Private Sub AddPhoneLog_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If _exit = True Then
            If e.Key = Key.Escape Then
                Me.Close()
            End If
        Else
            e.Handled = True
            _exit = True
        End If


    End Sub

    ''' <summary>
    ''' Runs when "Add to Dictionary" is clicked. By then the menu item has selected the misspelled
    ''' word, so the selected text is what gets stored.
    ''' </summary>
    Public Sub AddToDict_Click(ByVal o As Object, ByVal rea As RoutedEventArgs)
        AddToDictionary(txtMessage.SelectedText)
    End Sub

    ''' <summary>
    ''' Rebuilds the message box context menu each time it opens. Spelling items come first, then
    ''' Add to Dictionary, Add to Narrative, Cut, Copy, Paste, Delete and Select All. index is the
    ''' next insert position, so items appear in the order they are added.
    ''' </summary>
    Private Sub txtMessage_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        Dim index As Integer = 0

        txtMessage.ContextMenu.Items.Clear()

        ' Gives Nothing when the caret is not inside a misspelled word.
        Dim spellingError As SpellingError = txtMessage.GetSpellingError(txtMessage.CaretIndex)

        ' Split on a space gives at most 2 parts only when the selection has at most one space.
        ' Example: "teh cat" gives 2 and suggestions are offered; "a b c" gives 3 and they are
        ' not.
        If txtMessage.SelectedText.Split(" "c).Count <= 2 Then
            If spellingError IsNot Nothing AndAlso spellingError.Suggestions.Count >= 1 Then

                'do the name suggestions
                For Each suggestion As String In spellingError.Suggestions

                    Dim menuItem As MenuItem = New MenuItem()

                    menuItem.Header = suggestion

                    menuItem.FontWeight = FontWeights.Bold

                    ' CorrectSpellingError replaces the misspelled word with the CommandParameter,
                    ' which is the suggestion shown.
                    menuItem.Command = EditingCommands.CorrectSpellingError

                    menuItem.CommandParameter = suggestion

                    menuItem.CommandTarget = txtMessage

                    txtMessage.ContextMenu.Items.Insert(index, menuItem)

                    index += 1

                Next

                Dim separator As Separator = New Separator()

                txtMessage.ContextMenu.Items.Insert(index, separator)

                index += 1

                Dim menuItemIgnoreAll As MenuItem = New MenuItem()

                menuItemIgnoreAll.Header = "Ignore All"

                menuItemIgnoreAll.Command = EditingCommands.IgnoreSpellingError

                menuItemIgnoreAll.CommandTarget = txtMessage

                txtMessage.ContextMenu.Items.Insert(index, menuItemIgnoreAll)

                index += 1

            Else
                ' Disabled placeholder shown when the word has no suggestions or the caret is on
                ' no error.
                Dim menuNoSuggestions As MenuItem = New MenuItem()

                menuNoSuggestions.Header = "No Suggestions"

                menuNoSuggestions.IsEnabled = False

                txtMessage.ContextMenu.Items.Insert(index, menuNoSuggestions)

                index += 1
            End If
        Else
            Dim menuNoSuggestions As MenuItem = New MenuItem()

            menuNoSuggestions.Header = "No Suggestions"

            menuNoSuggestions.IsEnabled = False

            txtMessage.ContextMenu.Items.Insert(index, menuNoSuggestions)

            index += 1
        End If

        If txtMessage.SelectedText.Split(" "c).Count <= 2 Then

            'Allow insertion of misspelled words 'back' into the spell check library
            selectionStart = txtMessage.GetSpellingErrorStart(txtMessage.CaretIndex)

            ' The start is -1 when the caret is not on a spelling error. Otherwise the word is
            ' selected when the item is clicked, so that AddToDictionary writes that word, and
            ' IgnoreSpellingError drops it from the current check.
            If selectionStart >= 0 Then

                Dim addToDictSeparator As Separator = New Separator()
                txtMessage.ContextMenu.Items.Insert(index, addToDictSeparator)
                index += 1

                Dim addToDictionary As MenuItem = New MenuItem()
                addToDictionary.Header = "Add to Dictionary"
                Globals.SelectSpellingErrorOnClick(addToDictionary, txtMessage, selectionStart)
                addToDictionary.Command = EditingCommands.IgnoreSpellingError
                addToDictionary.CommandTarget = txtMessage
                ' The click handler runs alongside IgnoreSpellingError: the command clears the
                ' mark in this box, and the handler writes the word to the dictionary file.
                AddHandler addToDictionary.Click, New RoutedEventHandler(AddressOf AddToDict_Click)
                txtMessage.ContextMenu.Items.Insert(index, addToDictionary)
                index += 1

            End If
        End If


        'Allow insertion of unmisspelled words into Intellisense (stored against login):
        selectionStart = txtMessage.SelectionStart
        ' Add to Narrative is offered only when some text is selected.
        If txtMessage.SelectedText.Length > 0 Then


            Dim addToNarrativeDict As Separator = New Separator()
            txtMessage.ContextMenu.Items.Insert(index, addToNarrativeDict)
            index += 1

            Dim AddToNarrativeDictOtherNotes As MenuItem = New MenuItem()
            AddToNarrativeDictOtherNotes.Header = "Add to Narrative"
            ' Re-applies the current selection, so the click handler reads the same text that was
            ' selected when the menu opened.
            txtMessage.SelectionStart = selectionStart
            txtMessage.SelectionLength = txtMessage.SelectedText.Length
            AddToNarrativeDictOtherNotes.CommandTarget = txtMessage
            AddHandler AddToNarrativeDictOtherNotes.Click, New RoutedEventHandler(AddressOf Me.AddToNarrativeDictOtherNotes_Click)
            txtMessage.ContextMenu.Items.Insert(index, AddToNarrativeDictOtherNotes)
            index += 1


        End If

        Dim seperator2 As Separator = New Separator()
        txtMessage.ContextMenu.Items.Insert(index, seperator2)
        index += 1

        ' The Cut, Copy, Paste, Delete and Select All items set no header, so WPF takes the label
        ' from the command's own text.
        Dim menuItemCut As MenuItem = New MenuItem()
        menuItemCut.Command = ApplicationCommands.Cut
        txtMessage.ContextMenu.Items.Insert(index, menuItemCut)
        index += 1

        Dim menuItemCopy As MenuItem = New MenuItem()
        menuItemCopy.Command = ApplicationCommands.Copy
        txtMessage.ContextMenu.Items.Insert(index, menuItemCopy)
        index += 1

        Dim menuItemPaste As MenuItem = New MenuItem()
        menuItemPaste.Command = ApplicationCommands.Paste
        txtMessage.ContextMenu.Items.Insert(index, menuItemPaste)
        index += 1

        Dim menuSeparator3 As Separator = New Separator()
        txtMessage.ContextMenu.Items.Insert(index, menuSeparator3)
        index += 1

        Dim menuItemDelete As MenuItem = New MenuItem()
        menuItemDelete.Command = ApplicationCommands.Delete
        txtMessage.ContextMenu.Items.Insert(index, menuItemDelete)
        index += 1

        Dim menuSeparator4 As Separator = New Separator()
        txtMessage.ContextMenu.Items.Insert(index, menuSeparator4)
        index += 1

        Dim menuItemSelectAll As MenuItem = New MenuItem()
        menuItemSelectAll.Command = ApplicationCommands.SelectAll
        txtMessage.ContextMenu.Items.Insert(index, menuItemSelectAll)
        index += 1

    End Sub

    ''' <summary>
    ''' Store custom dictionary entries in the temp folder, one file per handler
    ''' </summary>
    ''' <param name="entry"></param>
    ''' <remarks></remarks>
    Private Sub AddToDictionary(ByVal entry As String)
        ' Appends one line to the handler's .lex file in append mode, creating the file if needed.
        ' The line written is txtMessage's current selection. The same path is attached as a
        ' custom dictionary by the constructor.
        CustomDictionaryChanged = True
        Using writer = New StreamWriter(EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex", True)
            writer.WriteLine(txtMessage.SelectedText)
        End Using
    End Sub

    ''' <summary>
    ''' Double-clicking the message box shows the full narrative list under the caret and records
    ''' the caret. It also sets the "Message" mode so that a pick is inserted after the selection.
    ''' </summary>
    Private Sub txtMessage_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles txtMessage.MouseDoubleClick
        selectionStart = txtMessage.SelectionStart
        _txtDocubleClick = "Message"
        If dtNarratives.DefaultView.Count <> 0 Then
            gvIntellisense.ItemsSource = dtNarratives.DefaultView
            PopupIn.StaysOpen = False
            PopupIn.PlacementTarget = txtMessage
            PopupIn.PlacementRectangle = txtMessage.GetRectFromCharacterIndex(txtMessage.CaretIndex)
            PopupIn.Placement = PlacementMode.Bottom
            PopupIn.IsOpen = True
        End If

    End Sub

    ''' <summary>
    ''' Runs before each key reaches the message box. It keeps _CurrentText, the word being typed,
    ''' and filters the narrative popup by it. PreviewKeyDown fires before the character is
    ''' inserted, so the selectionStart captured at the end is the caret before this key takes
    ''' effect.
    ''' </summary>
    Private Sub txtMessage_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtMessage.PreviewKeyDown
        Try
            _txtDocubleClick = ""
            If dtNarratives Is Nothing Then Exit Sub

            If dtNarratives.Rows.Count = 0 Then Exit Sub
            If e.Key = Key.Space Then
                _CurrentText = ""
            ElseIf (Asc(e.Key.ToString) >= 65 And Asc(e.Key.ToString) < 91) And (e.Key.ToString.Length < 2) Then
                _CurrentText = _CurrentText & e.Key.ToString

            ElseIf e.Key = Key.Back Then
                If _CurrentText <> "" Then
                    If txtMessage.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtMessage.SelectedText.Length Then
                            ' With a selection, Backspace removes that many characters from the
                            ' end of the fragment. Example: "CONT" with 2 selected becomes "CO".
                            ' Without a selection one character is dropped.
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtMessage.SelectedText.Length)
                        End If
                    Else
                        _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - 1)
                    End If
                End If
            ElseIf e.Key = Key.Delete Then
                ' Without a selection Delete removes the character after the caret, so the fragment is kept.
                If _CurrentText <> "" Then
                    If txtMessage.SelectedText.Length > 0 Then
                        If _CurrentText.Length >= txtMessage.SelectedText.Length Then
                            _CurrentText = _CurrentText.Substring(0, _CurrentText.Length - txtMessage.SelectedText.Length)
                        End If
                    End If
                End If
            ElseIf e.Key = Key.Escape Then
                If PopupIn.IsOpen Then
                    PopupIn.IsOpen = False
                    ' Tells the window KeyDown to ignore this Escape, so it closes only the popup
                    ' and not the window.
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
                ' F2 opens the unfiltered list and puts focus on its first item, so that arrows
                ' and Enter work straight away.
                gvIntellisense.ItemsSource = dtNarratives.DefaultView
                PopupIn.StaysOpen = False
                PopupIn.PlacementTarget = txtMessage
                PopupIn.PlacementRectangle = txtMessage.GetRectFromCharacterIndex(txtMessage.CaretIndex)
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

            ' Escape, Enter and F2 are left out so that they do not reopen the popup they just
            ' closed or opened. Example: after C, O, N the fragment "CON" selects narratives
            ' containing "CON".
            If _CurrentText.Length > 2 And e.Key <> Key.Escape And e.Key <> Key.Enter And e.Key <> Key.F2 Then
                Dim foundRows As DataRow() = dtNarratives.Select("Narrative like '%" & _CurrentText.Trim & "%'")

                If foundRows.Count > 0 Then
                    ' Matching rows are copied into a clone of the table, so the popup shows only
                    ' them while dtNarratives stays whole.
                    Dim newTable As DataTable = dtNarratives.Clone
                    Dim intRow As Integer = 0
                    For intRow = 0 To foundRows.Count - 1
                        newTable.ImportRow(foundRows(intRow))
                    Next
                    gvIntellisense.ItemsSource = newTable.DefaultView
                    gvIntellisense.SelectAll()

                    PopupIn.StaysOpen = False
                    PopupIn.PlacementTarget = txtMessage
                    PopupIn.PlacementRectangle = txtMessage.GetRectFromCharacterIndex(txtMessage.CaretIndex)
                    PopupIn.Placement = PlacementMode.Bottom
                    PopupIn.IsOpen = True
                Else
                    ' With no match the popup closes and goes back to the full list for the next
                    ' time it opens.
                    gvIntellisense.ItemsSource = dtNarratives.DefaultView
                    PopupIn.IsOpen = False
                End If
            End If

            selectionStart = txtMessage.SelectionStart
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Double-click inserts the narrative from column 2 of the selected row. The hit test returns
    ''' early unless the click landed on a list item, so double-clicking empty space or a scrollbar
    ''' does nothing.
    ''' </summary>
    Private Sub gvIntellisense_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gvIntellisense.MouseDoubleClick
        Try
            Dim dv As ListBoxEdit = TryCast(sender, ListBoxEdit)
            If dv Is Nothing Then
                Return
            End If

            Dim element As DependencyObject = TryCast(dv.InputHitTest(e.GetPosition(dv)), DependencyObject)

            If element Is Nothing Then
                Return
            End If

            Dim row As ListBoxEditItem = LayoutHelper.FindParentObject(Of ListBoxEditItem)(element)
            If row Is Nothing Then
                Return
            End If
            Dim selectedText As String
            If _txtDocubleClick <> "" Then
                If _txtDocubleClick = "Message" Then
                    selectedText = txtMessage.SelectedText
                    Dim mlength = selectedText.Length
                    ' In "Message" mode the text is inserted after the selection and nothing is
                    ' replaced. Example: selection start 10 with "word" selected inserts at 14.
                    txtMessage.Text = txtMessage.Text.Insert(selectionStart + mlength, gvIntellisense.SelectedItem(2).ToString & " ")
                    txtMessage.Focus()
                    _CurrentText = ""
                    PopupIn.IsOpen = False
                    txtMessage.SelectionStart = selectionStart + mlength + gvIntellisense.SelectedItem(2).ToString.Length + 1
                    _txtDocubleClick = ""
                End If
            Else

                ' Adds 1 for the letter typed after the last PreviewKeyDown captured the caret.
                ' Example: "the co" with the caret at 6, then N makes "the con" and selectionStart
                ' becomes 7. Remove(4, 3) takes out "con", and the narrative plus a space goes in
                ' at 4.
                If selectionStart < txtMessage.Text.Length Then selectionStart += 1
                txtMessage.Text = txtMessage.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                txtMessage.Text = txtMessage.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString & " ")
                txtMessage.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString.Length + 1
                txtMessage.Focus()
                _CurrentText = ""
                PopupIn.IsOpen = False
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enter in the list replaces the typed fragment with the chosen narrative. selectionStart here
    ''' is the caret captured by the Up or Down key that moved focus into the list, when the last
    ''' letter was already in the text. Escape closes the list, returns focus and sets _exit so the
    ''' window stays open.
    ''' </summary>
    Private Sub gvIntellisense_KeyDown(sender As Object, e As KeyEventArgs) Handles gvIntellisense.KeyDown
        Try
            If e.Key = Key.Enter Then

                txtMessage.Text = txtMessage.Text.Remove(selectionStart - _CurrentText.Length, _CurrentText.Length)
                txtMessage.Text = txtMessage.Text.Insert(selectionStart - _CurrentText.Length, gvIntellisense.SelectedItem(2).ToString & " ")
                txtMessage.SelectionStart = selectionStart - _CurrentText.Length + gvIntellisense.SelectedItem(2).ToString.Length + 1
                txtMessage.Focus()
                _CurrentText = ""
                PopupIn.IsOpen = False
            ElseIf e.Key = Key.Escape Then
                PopupIn.IsOpen = False
                txtMessage.Focus()
                _exit = False
            End If
            _txtDocubleClick = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected narrative for the current handler. The statement's result becomes the
    ''' new dtNarratives, so the next popup no longer lists it.
    ''' </summary>
    Private Sub PopDelete_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles PopDelete.PreviewMouseDown
        If gvIntellisense.EditValue IsNot Nothing Then
            Dim params(1) As OleDbParameter
            params(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            params(1) = New OleDbParameter("@Id", gvIntellisense.EditValue)
            dtNarratives = moKHD.FillDataTable(GetSQLStatement("DeleteIntellisense"), params, True)
            PopupIn.IsOpen = False
        End If
    End Sub


    ''' <summary>
    ''' Fills the handler lookup first, because the edit path sets lkFeeEarner.EditValue and needs
    ''' its items loaded. It then decides whether the Email button shows, prefills a new entry or
    ''' loads the existing action, and finally fills the case description. Exceptions are logged.
    ''' </summary>
    Public Sub LoadData()
        Try
            LoadFeeEarn()

            Dim Params(0) As OleDbParameter
            Dim dtCaller As DataTable
            Params(0) = New OleDb.OleDbParameter("@CurrentHandler", CurrentUser.msCurrentHandler.Trim)

            dtCaller = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainGetHandlersDetails"), Params)
            If dtCaller Is Nothing Then
                ' The Email button is hidden when the current handler's details query returns no
                ' table.
                btnEmail.Visibility = Visibility.Hidden
            Else
                If dtCaller.Rows.Count > 0 Then
                    If dtCaller.Rows(0)("EMAIL").ToString.Trim Is Nothing Then
                        btnEmail.Visibility = Visibility.Hidden
                    End If
                End If
            End If
            If ActionStatus = "ADD" Or ActionStatus = "ADDCASE" Then
                ' "ADD" starts with the case code "ZZZZZZ/ZZZZ"; "ADDCASE" starts with the code of
                ' the matter open in the main window.
                txtCase.Text = If(ActionStatus = "ADD", "ZZZZZZ/ZZZZ", Globals.oMainWindow.moCurrentMatter.MatterCode)
                txtDate.EditValue = DateTime.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                txtEndTime.Text = Globals.ConvertToShortTime(DateTime.Now)
                Extime = Globals.ConvertToShortTime(DateTime.Now)
                Exdate = DateTime.Now
                Title = GetResourceString("AddPhoneLog")
            Else
                ' Edit path: loads the single diary row for the current phone action and copies
                ' its fields into the form. TEXT1 goes in as stored, and for entries saved by this
                ' window that already includes the "Caller:" prefix.
                actionid = Globals.oMainWindow.moCurrentAction.PhoneActionID
                Title = GetResourceString("ChangePhoneLog") & " ( " & actionid.ToString & " )"
                Dim dtPhone As New DataTable

                Dim Param(0) As OleDbParameter
                Param(0) = New OleDbParameter("@ACTIONID", actionid)

                dtPhone = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchAllDiary"), Param)

                If dtPhone IsNot Nothing Then
                    If dtPhone.Rows.Count > 0 Then

                        txtCase.Text = dtPhone.Rows(0).Item("CASECODE").ToString.Trim
                        txtCaller.Text = dtPhone.Rows(0).Item("SUBJECT").ToString.Trim

                        If dtPhone.Rows(0).Item("DATE").ToString.Trim IsNot Nothing Then
                            txtDate.EditValue = dtPhone.Rows(0).Item("DATE").ToString.Trim
                            Exdate = dtPhone.Rows(0).Item("DATE").ToString.Trim
                        End If
                        _Retired = dtPhone.Rows(0).Item("Retired").ToString.Trim
                        _FeCode = dtPhone.Rows(0).Item("FNCODE").ToString.Trim
                        ' LoadFeeEarn asks only for handlers with @retired "N", so a retired
                        ' handler is shown as read-only text and the lookup is hidden.
                        If _Retired = "Y" Then

                            txtFeeEarner.Text = dtPhone.Rows(0).Item("Name").ToString()
                            txtFeeEarner.Visibility = System.Windows.Visibility.Visible
                            txtFeeEarner.IsReadOnly = True

                            lkFeeEarner.Visibility = System.Windows.Visibility.Collapsed
                        Else
                            lkFeeEarner.EditValue = dtPhone.Rows(0).Item("FNCODE").ToString.Trim

                            txtFeeEarner.Visibility = System.Windows.Visibility.Collapsed
                            lkFeeEarner.Visibility = System.Windows.Visibility.Visible
                        End If
                        lkFeeEarner.EditValue = dtPhone.Rows(0).Item("FNCODE").ToString.Trim

                        txtEndTime.Text = dtPhone.Rows(0).Item("DYSTARTTIME").ToString.Trim
                        Extime = dtPhone.Rows(0).Item("DYSTARTTIME").ToString.Trim
                        txtMessage.Text = dtPhone.Rows(0).Item("TEXT1").ToString.Trim

                        Dim Priority As String = dtPhone.Rows(0).Item("PRIORITY").ToString.Trim
                        ' Priority letters H, N and L match the radio buttons. Any other value
                        ' leaves all three as their markup sets them.
                        Select Case Priority
                            Case "H"
                                PHigh.IsChecked = True
                            Case "N"
                                PNormal.IsChecked = True
                            Case "L"
                                PLow.IsChecked = True
                        End Select

                        ' STATUS 1 means the call was answered. The string and number comparison
                        ' depends on late-bound conversion.
                        If dtPhone.Rows(0).Item("STATUS").ToString.Trim = 1 Then
                            chAnswered.IsChecked = True
                        Else
                            chAnswered.IsChecked = False
                        End If
                    End If
                End If
            End If
            'If txtCase has a case load up description and make popup not appear: 
            If Not String.IsNullOrEmpty(txtCase.Text) Then
                Dim _response As String = ValidateCaseCode()
                If _response <> Nothing And _response <> "0" Then
                    lblCaseDescription.Text = _response
                    lblCaseDescription.ToolTip = _response
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the handler lookup, then the notify list for the handler code the lookup holds at that
    ''' moment. An empty code is sent when it holds none. lkFeeEarner_SelectedIndexChanged reloads
    ''' the notify list later.
    ''' </summary>
    Private Sub LoadFeeEarn()
        Try

            Dim Params(1) As OleDbParameter
            Dim dt As New DataTable
            Params(0) = New OleDb.OleDbParameter("@mastername", "Handlers")
            Params(1) = New OleDb.OleDbParameter("@retired", "N")
            dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), Params)
            lkFeeEarner.ItemsSource = dt

            Dim _HandlerCode As Object = lkFeeEarner.EditValue

            If _HandlerCode Is Nothing Then
                _HandlerCode = ""
            End If
            Dim NotifyParams(0) As OleDbParameter
            NotifyParams(0) = New OleDb.OleDbParameter("@CODE", _HandlerCode.ToString.Trim)
            Dim dtPhoneNotifyList As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetPhoneNotify"), NotifyParams)
            lkStatus.ItemsSource = dtPhoneNotifyList

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Function InsertDiary() As Boolean
        Try

            Dim PrioirityStatus As String = ""
            If PHigh.IsChecked Then
                PrioirityStatus = "H"
            ElseIf PNormal.IsChecked Then
                PrioirityStatus = "N"
            ElseIf PLow.IsChecked Then
                PrioirityStatus = "L"
            End If
            Dim _Text As String = ""
            If ActionStatus = "ADD" Or ActionStatus = "ADDCASE" Then
                ' New entries store "Caller: <caller> <message>" as TEXT1. Edits store the message
                ' box as is, because the loaded text already holds the prefix.
                _Text = "Caller: " & txtCaller.Text & " " & txtMessage.Text

            Else
                _Text = txtMessage.Text
            End If
            If txtEndTime.Text <> Nothing Then
                Extime = txtEndTime.Text
            End If

            Dim DynamicTime As DateTime

            Dim format As String = "yyyyMMdd HH:mm"
            ' The time box may hold seconds. Example: "14:30" parses with "yyyyMMdd HH:mm", while
            ' "14:30:15" matches the regex and switches the format to "yyyyMMdd HH:mm:ss".
            Dim mtc = System.Text.RegularExpressions.Regex.Matches(txtEndTime.Text, "\d{2}:\d{2}:\d{2}")
            If mtc.Count > 0 Then format += ":ss"
            If txtDate.EditValue Is Nothing Then
                ' The date comes from Exdate when txtDate is empty and from the picker otherwise.
                ' It is joined to the time and parsed with the invariant culture before going to
                ' GetUTCTime.
                DynamicTime = GetUTCTime(DateTime.ParseExact(Exdate.Date.ToString("yyyyMMdd") & " " & txtEndTime.Text, format, System.Globalization.CultureInfo.InvariantCulture))
            Else
                DynamicTime = GetUTCTime(DateTime.ParseExact(txtDate.DateTime.Value.ToString("yyyyMMdd") & " " & txtEndTime.Text, format, System.Globalization.CultureInfo.InvariantCulture))
            End If
            Dim _FeeEarner As String
            ' A retired record keeps its stored handler code. Otherwise the lookup value is used,
            ' and an empty code is sent as DBNull.
            If _Retired = "Y" Then
                _FeeEarner = _FeCode
            ElseIf lkFeeEarner.EditValue Is Nothing Then
                _FeeEarner = ""

            Else
                _FeeEarner = lkFeeEarner.EditValue.ToString.Trim
            End If

            Dim parResult As Int32 = 0
            Dim ResultPar As New OleDbParameter("@Result", parResult)
            ' OleDb binds parameters by position, so the order of this array has to match the
            ' placeholders in both statements. The @ names only label them.
            Dim params(47) As OleDbParameter
            params(0) = New OleDbParameter("@CASECODE", IIf(txtCase.Text Is Nothing, String.Empty, txtCase.Text))
            params(1) = New OleDbParameter("@DATE", DynamicTime)
            params(2) = New OleDbParameter("@STATUS", IIf(chAnswered.IsChecked.Value, 1, 0))
            params(3) = New OleDbParameter("@ACTIONCODE", "PHO")
            params(4) = New OleDbParameter("@ACTIONSTATUS", DBNull.Value)
            params(5) = New OleDbParameter("@ACTIONTYPE", "T")
            params(6) = New OleDbParameter("@PROCESSTYPE", DBNull.Value)
            params(7) = New OleDbParameter("@FNCODE", IIf(String.IsNullOrEmpty(_FeeEarner), DBNull.Value, _FeeEarner))
            params(8) = New OleDbParameter("@TEAMCODE", IIf(lkTeam Is Nothing, DBNull.Value, lkTeam))
            params(9) = New OleDbParameter("@TEXT1", _Text)
            params(10) = New OleDbParameter("@TEXT2", DBNull.Value)
            params(11) = New OleDbParameter("@DELEGATEDFNR", DBNull.Value)
            params(12) = New OleDbParameter("@DELEGATEDDATE", DBNull.Value)
            params(13) = New OleDbParameter("@DELEGATEDBACKDATE", DBNull.Value)
            params(14) = New OleDbParameter("@DEFERRED", DBNull.Value)
            params(15) = New OleDbParameter("@DUEDATE", DBNull.Value)
            params(16) = New OleDbParameter("@PUBLISH", "N")
            params(17) = New OleDbParameter("@DYSTARTTIME", ConvertToShortTime(Extime))
            params(18) = New OleDbParameter("@DYENDTIME", DBNull.Value)
            params(19) = New OleDbParameter("@DURATION", 0)
            params(20) = New OleDbParameter("@ACTIONID", actionid)
            params(21) = New OleDbParameter("@ORGINALACTIONID", 0)
            params(22) = New OleDbParameter("@PRIORITY", PrioirityStatus)
            params(23) = New OleDbParameter("@HIGHLIGHTED", "N")
            params(24) = New OleDbParameter("@MILESTEONETYPE", DBNull.Value)
            params(25) = New OleDbParameter("@ATTACHMENTS", "N")
            params(26) = New OleDbParameter("@PROCESSSTATUS", 0)
            params(27) = New OleDbParameter("@WORKPROCESS", 0)
            params(28) = New OleDbParameter("@BILLABLE", 0)
            params(29) = New OleDbParameter("@BILLDESCRIPTION", DBNull.Value)
            params(30) = New OleDbParameter("@EMAILADDRESS", DBNull.Value)
            params(31) = New OleDbParameter("@ADDRESSTO", DBNull.Value)
            params(32) = New OleDbParameter("@CCTo", DBNull.Value)
            params(33) = New OleDbParameter("@BCCTo", DBNull.Value)
            params(34) = New OleDbParameter("@EMAIL", DBNull.Value)
            params(35) = New OleDbParameter("@SUBJECT", txtCaller.Text.Trim)
            params(36) = New OleDbParameter("@DELEGATIONSTATUS", 0)
            params(37) = New OleDbParameter("@DRAFTBILLNO", DBNull.Value)
            params(38) = New OleDbParameter("@CHEQUEREQNO", DBNull.Value)
            params(39) = New OleDbParameter("@TxmSent", 0)
            params(40) = New OleDbParameter("@Location", DBNull.Value)
            params(41) = New OleDbParameter("@HearingType", DBNull.Value)
            params(42) = New OleDbParameter("@ForCopy", DBNull.Value)
            params(43) = New OleDbParameter("@TxmDate", DBNull.Value)
            params(44) = New OleDbParameter("@TxmSeqNo", DBNull.Value)
            params(45) = New OleDbParameter("@Flag", 0)
            params(46) = New OleDbParameter("@KYC", "N")
            ' The last parameter is an output of size 100. Its value replaces actionid after
            ' either statement runs.
            params(47) = ResultPar
            ResultPar.Size = 100
            ResultPar.Direction = System.Data.ParameterDirection.Output


            If ActionStatus = "ADD" Or ActionStatus = "ADDCASE" Then
                moKHD.ExecuteNonQuery(GetSQLStatement("CCInsertDiaryDetails"), params, True)
            Else
                moKHD.ExecuteNonQuery(GetSQLStatement("CCModifyDiaryDetails"), params, True)
            End If
            actionid = ResultPar.Value
            Return True
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the matter search owned by this window. When a matter is chosen, its code and "name,
    ''' newline, description" fill the case box and label. When the search is closed without a pick,
    ''' both stay unchanged.
    ''' </summary>
    Private Sub LoadCasePopup()
        Dim o As KHWPFMatSearch.MatterListEntry = Nothing
        Globals.DoMatterSearch(Window.GetWindow(Me), o)
        If o IsNot Nothing Then
            txtCase.Text = o.Matter
            lblCaseDescription.Text = o.Name & Environment.NewLine & o.Description
            lblCaseDescription.ToolTip = o.Name & Environment.NewLine & o.Description
        End If
    End Sub

    ''' <summary>
    ''' Builds a single &lt;del&gt; element with attributes, such as actionid, handler, status,
    ''' owner "Y", actiontype "T", fromhandler, deltype "Created" and crruser, and passes its outer
    ''' XML to "XMLDiaryDelegation". It reads actionid, so it must run after InsertDiary. Failures
    ''' are only logged and do not stop the save.
    ''' </summary>
    Public Sub InsertDiaryDelegation()
        Try
            Dim retXml As New XmlDocument()
            Dim ndMain As XmlElement = retXml.CreateElement("del")
            retXml.AppendChild(ndMain)

            Dim attr As XmlAttribute = retXml.CreateAttribute("actionid")
            attr.Value = actionid.ToString
            ndMain.Attributes.SetNamedItem(attr)

            attr = retXml.CreateAttribute("handler")
            attr.Value = IIf(lkFeeEarner.EditValue Is Nothing, String.Empty, lkFeeEarner.EditValue).ToString
            ndMain.Attributes.SetNamedItem(attr)

            ' The team attribute is added only when lkTeam has text, and the delegate attribute
            ' only when a handler is chosen.
            If lkTeam IsNot Nothing AndAlso Not String.IsNullOrEmpty(lkTeam) Then
                attr = retXml.CreateAttribute("team")
                attr.Value = lkTeam
                ndMain.Attributes.SetNamedItem(attr)
            End If
            attr = retXml.CreateAttribute("status")
            attr.Value = IIf(chAnswered.IsChecked.Value, "1", "0")
            ndMain.Attributes.SetNamedItem(attr)
            attr = retXml.CreateAttribute("owner")
            attr.Value = "Y"
            ndMain.Attributes.SetNamedItem(attr)


            If lkFeeEarner.EditValue IsNot Nothing Then
                attr = retXml.CreateAttribute("delegate")
                attr.Value = lkFeeEarner.EditValue
                ndMain.Attributes.SetNamedItem(attr)
            End If

            attr = retXml.CreateAttribute("actiontype")
            attr.Value = "T"
            ndMain.Attributes.SetNamedItem(attr)

            attr = retXml.CreateAttribute("fromhandler")
            attr.Value = CurrentUser.msCurrentHandler
            ndMain.Attributes.SetNamedItem(attr)

            attr = retXml.CreateAttribute("deltype")
            attr.Value = "Created"
            ndMain.Attributes.SetNamedItem(attr)

            attr = retXml.CreateAttribute("crruser")
            attr.Value = CurrentUser.msCurrentHandler
            ndMain.Attributes.SetNamedItem(attr)
            ExecuteNonQueryStayConnected("XMLDiaryDelegation", retXml.OuterXml)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "Name, newline, description" for a known case code and Nothing otherwise. A blank
    ''' code, a Nothing or "0" scalar from ValidateEnteredCase, or an empty details table all give
    ''' Nothing. Callers treat Nothing as unknown and open the matter search.
    ''' </summary>
    Public Function ValidateCaseCode() As String

        Dim _result As String
        ' For strings, <> Nothing means "not empty", so a code made only of spaces takes the Else
        ' branch.
        If txtCase.Text.Trim() <> Nothing Then
            Dim params(0) As OleDbParameter
            params(0) = New OleDbParameter("@Code", txtCase.Text)
            Dim _check As Object = moKHD.ExecuteScalar(GetSQLStatement("ValidateEnteredCase"), params, True)
            If _check IsNot Nothing Then
                If _check <> "0" Then
                    Dim _param(0) As OleDbParameter
                    _param(0) = New OleDbParameter("@Matter", txtCase.Text.Trim())

                    Dim _dtResult As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetMatterDatailsForTimeDayBook"), _param)
                    If _dtResult IsNot Nothing Then
                        If _dtResult.Rows.Count > 0 Then
                            _result = _dtResult.Rows(0)("Name").ToString.Trim & Environment.NewLine & (_dtResult.Rows(0)("MatterDecription").ToString.Trim)
                            Return _result
                        Else
                            _result = Nothing
                        End If

                    Else
                        _result = Nothing
                    End If
                Else
                    _result = Nothing
                End If
            End If
            Return _result
        Else
            _result = Nothing
            Return _result
        End If

    End Function

    ''' <summary>
    ''' Only the time field's validation state is checked. Any validation error on txtEndTime blocks
    ''' the save.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        Dim flag As Boolean = True
        If txtEndTime.HasValidationError Then
            flag = False
        End If

        Return flag
    End Function

    ''' <summary>
    ''' Emails the message to the handler address plus the notify addresses, with the priority from
    ''' the radio buttons. SendTo is changed in place, so each call appends to what earlier calls
    ''' left. Example: SendTo "H" and notify "N1;N2" become "H;N1;N2".
    ''' </summary>
    Public Sub SendMail(ByVal _Sendtotext As String)

        Dim _MailPriority As MailOut.MailPriority

        If PHigh.IsChecked Then
            _MailPriority = MailOut.MailPriority.High
        ElseIf PNormal.IsChecked Then
            _MailPriority = MailOut.MailPriority.Normal
        ElseIf PLow.IsChecked Then
            _MailPriority = MailOut.MailPriority.Low
        End If
        If _Sendtotext <> "" Then
            If SendTo IsNot Nothing Then
                If SendTo <> "" Then
                    SendTo = SendTo & ";" & _Sendtotext
                Else
                    SendTo = _Sendtotext
                End If
            Else
                SendTo = _Sendtotext

            End If

        End If
        'Check if sendTo is not Nothing........
        If SendTo Is Nothing Or SendTo = "" Then
            Dim _Button As New List(Of String)
            _Button.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("EmailWarning", CStr(If(lkFeeEarner.SelectedItem Is Nothing, txtFeeEarner.Text, lkFeeEarner.SelectedItem(2)))), "Sending Failed", MessageDialog.IconType.Warning, _Button, Nothing, 1)
            Exit Sub
        End If


        Dim _Subject As String = ""
        ' The subject is "Phone message from: <caller> Case: <code>" and the body is the message
        ' box text, without the "Caller:" prefix stored in the diary.
        _Subject = "Phone message from: " + txtCaller.Text.Trim + " Case: " & txtCase.Text.Trim
        Dim _Message As String = ""
        _Message = txtMessage.Text
        MailOut.OLNotifyByEmail(SendTo, _Subject, _Message, True, _MailPriority)

    End Sub

    Public Sub AddToNarrativeDictOtherNotes_Click(ByVal o As Object, ByVal rea As RoutedEventArgs)
        AddToNarrative(txtMessage.SelectedText)
    End Sub

    ''' <summary>
    ''' Stores the entry as a narrative for the current handler. The statement's result becomes the
    ''' new dtNarratives, so the autocomplete sees the entry at once.
    ''' </summary>
    Private Sub AddToNarrative(ByVal entry As String)
        Dim params(1) As OleDbParameter
        params(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        params(1) = New OleDbParameter("@key", entry)
        dtNarratives = moKHD.FillDataTable(GetSQLStatement("InsertIntellisense"), params, True)
    End Sub

#End Region ' Functions...

End Class
