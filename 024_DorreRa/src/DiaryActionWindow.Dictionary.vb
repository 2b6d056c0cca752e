' Attaches a captured file to the current diary action, manages the spell-check lexicon and
' suggested narratives for the three note boxes, and handles the email, complete and
' registered-post actions of the window. AddAttachment reserves a track reference, works out where
' the file is stored, inserts the attachment row, saves the document, rebinds the attachment grid
' and then opens the file. The Add to Dictionary menu items lead to the AddToDict_Click handlers,
' which append a word to a per-handler .lex file in the temp folder and register that file again
' on txtnotes, txtSubject and txtOtherNotes. State shared across calls includes moKHD for database
' access, msCurrentHandler, actionid, selectionStart, dtNarratives, CustomDictionaryChanged and
' ClickState, which PComplete_Checked sets and bLogRegisteredPost_ItemClick reads and resets.
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Printing
Imports EvlavelData.DBCode
Imports KHDBModule.EvlavelData
Imports TelleVia
Imports KHNetworkSecurity
Imports DorreRa.MessageDialog
Imports ScanCapture
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class DiaryActionWindow
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Each failure (no storage location, an insert result of "NOCHANGE", or an error or zero
    ''' result while saving) shows a message and returns before the grid is rebound or the file is
    ''' opened.
    ''' </summary>
    Private Sub AddAttachment(_FileName As String)
        ' The value goes into the field nextTrackReferenceNo as well as onto the NSDocItem, so the
        ' stored location, the inserted row and the saved document all use the same reference.
        nextTrackReferenceNo = CLng(moKHD.ExecuteScalar(GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString)
        Dim _doc As New NSDocItem
        _doc.TrackReference = nextTrackReferenceNo
        _doc.FilePath = _FileName
        _doc.Type = Globals.Get3CharFileType(_FileName)
        _doc.IMDocID = ""
        _doc.DocumentName = System.IO.Path.GetFileNameWithoutExtension(_FileName)
        Dim _ClientFileExtension As String
        ' Takes the text after the last dot, e.g. "C:\Scans\memo.wav" gives "wav"; with no dot
        ' LastIndexOf returns -1, so Substring(0) returns the whole path.
        _ClientFileExtension = _FileName.Substring(_FileName.LastIndexOf(".") + 1)

        Dim _evlavelLocationFilePath As String
        _evlavelLocationFilePath = NSDocItem.GetEvlavelLocation(txtCase.Text, _doc.DocumentName, _doc.TrackReference)

        ' A Nothing location means no row has been inserted yet, so returning here leaves the
        ' database unchanged apart from the reference read above.
        If _evlavelLocationFilePath Is Nothing Then
            Dim lstButtons2 As New List(Of String)
            lstButtons2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("ErrorCaptureDocument"), GetResourceString("ErrorHeader"), IconType.Critical, lstButtons2, Nothing, 1)
            Return
        End If

        ' Path.GetExtension includes the leading dot, so ".wav" is appended to the returned
        ' location; a file without an extension keeps the location as it was returned.
        If Not String.IsNullOrEmpty(Path.GetExtension(_FileName)) Then
            _evlavelLocationFilePath = _evlavelLocationFilePath + Path.GetExtension(_FileName).ToString()
        End If

        Dim DocType As String
        Dim isAudioType As String
        DocType = "GEN"
        isAudioType = "N"
        ' The comparison is case-insensitive through UCase, so "wav", "Wav" and "WAV" all mark the
        ' attachment as audio; DocType is "GEN" for every file here.
        If UCase(_ClientFileExtension) = "WAV" Then isAudioType = "Y"

        Dim MakeFileReadonlyWhenComplete As Boolean = False
        ' The read-only system setting is consulted only when Complete is ticked; an unticked or
        ' null checkbox leaves it False.
        If PComplete.IsChecked.GetValueOrDefault() Then
            MakeFileReadonlyWhenComplete = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
        End If

        ' Any return value other than "NOCHANGE" counts as a successful insert, while "NOCHANGE"
        ' falls to the Else branch and the path-limit message; the current handler and the current
        ' time are passed twice, for the creating and the modifying fields.
        If Globals.InsertDiaryAttachment(actionid, nextTrackReferenceNo, txtCase.Text, String.Empty, _doc.DocumentName, _evlavelLocationFilePath, _ClientFileExtension, DocType, DateTime.Now, msCurrentHandler, DateTime.Now, msCurrentHandler, "Y", isAudioType, "Capture", 0, 0, _doc.DocumentText) <> "NOCHANGE" Then
            Try
                Dim _documentName As String = String.Empty
                ' An exception from GetFileName is swallowed and leaves _documentName empty, which
                ' only skips the renaming below.
                Try
                    _documentName = System.IO.Path.GetFileName(_evlavelLocationFilePath)
                Catch ex As Exception

                End Try
                ' Unless the naming method is "T", the document name becomes the stored file name
                ' cut at its last underscore, e.g. "Letter_42.docx" gives "Letter"; a name without
                ' an underscore keeps the earlier name.
                If Not String.IsNullOrEmpty(_documentName) AndAlso msDocumentNamingMethod <> "T" AndAlso _documentName.LastIndexOf("_") > -1 Then
                    _doc.DocumentName = _documentName.Substring(0, _documentName.LastIndexOf("_"))
                End If
                ' Errors while saving, and a save that returns 0, are logged and reported, and the
                ' file is then not opened.
                If _doc.SaveAsEvlavelDocument(txtCase.Text, MakeFileReadonlyWhenComplete) = 0 Then Throw New IOException(GetResourceString("ErrorCaptureDocument"))
            Catch ex As Exception
                Application.LogHandledError(ex)
                Dim lstButtons3 As New List(Of String)
                lstButtons3.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("ErrorCaptureDocument"), GetResourceString("ErrorHeader"), IconType.Critical, lstButtons3, Nothing, 1)
                Return
            End Try

        Else
            Dim lstButtons1 As New List(Of String)
            lstButtons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("FilePathlimitExceeded"), GetResourceString("Tasks"), IconType.Exclamation, lstButtons1, Nothing, 1)
            Return
        End If

        ' Fill up Diary Attachments grid
        DiaryAttachmentgridbind(actionid)

        ' Open the doc using the correct program
        Dim objStartInfo As New ProcessStartInfo
        ' With UseShellExecute the operating system opens the stored file in the program
        ' associated with its extension; this is reached only after the insert and the save have
        ' succeeded.
        objStartInfo.FileName = _evlavelLocationFilePath
        objStartInfo.WindowStyle = ProcessWindowStyle.Normal
        objStartInfo.UseShellExecute = True
        Process.Start(objStartInfo)
    End Sub
    ''' <summary>
    ''' Fills the lkSDLTParameter lookup with the master rows named "SDLTForm", passing an empty
    ''' string for the retired filter; on error the exception is logged and the lookup keeps its
    ''' previous items.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            Dim dtDocs As New DataTable

            ' A VB array bound of 1 gives two slots, indexes 0 and 1.
            Dim iParmams(1) As OleDbParameter
            iParmams(0) = New OleDbParameter("@mastername", "SDLTForm")
            iParmams(1) = New OleDbParameter("@retired", "")

            dtDocs = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), iParmams)
            lkSDLTParameter.ItemsSource = dtDocs
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves a key/value setting for the current handler; any exception is discarded, so callers
    ''' are never told that the write failed.
    ''' </summary>
    Private Sub UpdateUserSettings(key As String, value As String)
        Try
            Dim iParams(2) As OleDbParameter
            iParams(0) = New OleDbParameter(" @Handler", msCurrentHandler)
            iParams(1) = New OleDbParameter("@key", key)
            iParams(2) = New OleDbParameter("@value", value)
            moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), iParams, True)
        Catch ex As Exception
            'DO nothing eg won't allow you to copy and paste, but still lets you type
        End Try
    End Sub

    ''' <summary>
    ''' The table returned by InsertIntellisense replaces dtNarratives, so later readers see that
    ''' result; exceptions are not caught here and reach the click handler.
    ''' </summary>
    Private Sub AddToNarrative(entry As String)
        Dim iParams(1) As OleDbParameter
        iParams(0) = New OleDbParameter("@Handler", msCurrentHandler)
        iParams(1) = New OleDbParameter("@key", entry)
        dtNarratives = moKHD.FillDataTable(GetSQLStatement("InsertIntellisense"), iParams, True)
    End Sub
    ''' <summary>
    ''' Appends the text selected in txtnotes as one line of the handler's lexicon file, creating
    ''' the file if it is absent, then removes and re-adds the same Uri on all three boxes so each
    ''' list holds the file once, registered after the write.
    ''' </summary>
    Private Sub AddToDictionary(entry As String)
        CustomDictionaryChanged = True
        Using r As StreamWriter = New StreamWriter(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex", True)
            r.WriteLine(txtnotes.SelectedText)
        End Using
        txtnotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtnotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
    End Sub
    ''' <summary>
    ''' Same steps as AddToDictionary, but the line written is the selection in txtSubject.
    ''' </summary>
    Private Sub AddToDictionary1(entry As String)
        CustomDictionaryChanged = True
        Using r As StreamWriter = New StreamWriter(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex", True)
            r.WriteLine(txtSubject.SelectedText)
        End Using
        txtnotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtnotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
    End Sub
    ''' <summary>
    ''' Same steps as AddToDictionary, but the line written is the selection in txtOtherNotes, which
    ''' the menu item built in txtOtherNotes_ContextMenuOpening has set to the misspelled word.
    ''' </summary>
    Private Sub AddToDictionary2(entry As String)
        CustomDictionaryChanged = True
        Using r As StreamWriter = New StreamWriter(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex", True)
            r.WriteLine(txtOtherNotes.SelectedText)
        End Using
        txtnotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Remove(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtnotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtOtherNotes.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
        txtSubject.SpellCheck.CustomDictionaries.Add(New Uri(EvlavelTempFolderPath + "\" + msCurrentHandler + "_Dictionary.lex"))
    End Sub

    ''' <summary>
    ''' Each click handler sends the selection of its own box: Click for txtnotes, Click1 for
    ''' txtSubject and Click2 for txtOtherNotes.
    ''' </summary>
    Public Sub AddToDict_Click(o As Object, rea As RoutedEventArgs)
        AddToDictionary(txtnotes.SelectedText)
    End Sub
    Public Sub AddToDict_Click1(o As Object, rea As RoutedEventArgs)
        AddToDictionary1(txtSubject.SelectedText)
    End Sub
    Public Sub AddToDict_Click2(o As Object, rea As RoutedEventArgs)
        AddToDictionary2(txtOtherNotes.SelectedText)
    End Sub

    ''' <summary>
    ''' Rebuilds the menu every time it opens; since the items are cleared first, inserting at the
    ''' running menuIndex appends each item in order.
    ''' </summary>
    Private Sub txtOtherNotes_ContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)
        Dim menuIndex As Integer = 0

        txtOtherNotes.ContextMenu.Items.Clear()

        Dim spelling As SpellingError = txtOtherNotes.GetSpellingError(txtOtherNotes.CaretIndex)
        ' Splitting on single spaces counts words, e.g. "" or "teh" gives 1, "the cat" gives 2 and
        ' "a b c" gives 3; above 2, no suggestions and no Add to Dictionary item are offered.
        Dim words() As String = txtOtherNotes.SelectedText.Split(New Char() {" "c})
        Dim count1 As Integer = words.Count

        If count1 <= 2 Then
            ' Suggestions come from the spelling error at the caret, not from the selection; no
            ' error, or one without suggestions, gives the disabled "No Suggestions" item.
            If spelling IsNot Nothing AndAlso spelling.Suggestions.Count >= 1 Then
                For Each suggestion As String In spelling.Suggestions
                    Dim mi As New MenuItem()
                    mi.Header = suggestion
                    mi.FontWeight = FontWeights.Bold
                    ' CorrectSpellingError with the suggestion as its parameter replaces the
                    ' misspelled text in txtOtherNotes with that suggestion.
                    mi.Command = EditingCommands.CorrectSpellingError
                    mi.CommandParameter = suggestion
                    mi.CommandTarget = txtOtherNotes
                    txtOtherNotes.ContextMenu.Items.Insert(menuIndex, mi)

                    menuIndex += 1
                Next

                ' Add a separator before the Ignore All item
                Dim sep As New Separator()
                txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sep)
                menuIndex += 1

                ' Add the Ignore All item
                Dim miIgnoreAll As New MenuItem()
                miIgnoreAll.Header = "Ignore All"
                miIgnoreAll.Command = EditingCommands.IgnoreSpellingError
                miIgnoreAll.CommandTarget = txtOtherNotes
                txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miIgnoreAll)
                menuIndex += 1
            Else
                ' Add an inert item that notes that there are no suggestions
                Dim mi As New MenuItem()
                mi.Header = "No Suggestions"
                mi.IsEnabled = False
                txtOtherNotes.ContextMenu.Items.Insert(menuIndex, mi)
                menuIndex += 1
            End If
        Else
            ' Add an inert item that notes that there are no suggestions
            Dim mi As New MenuItem()
            mi.Header = "No Suggestions"
            mi.IsEnabled = False
            txtOtherNotes.ContextMenu.Items.Insert(menuIndex, mi)
            menuIndex += 1
        End If
        If count1 <= 2 Then
            ' Add "Add to Dictionary" item
            selectionStart = txtOtherNotes.GetSpellingErrorStart(txtOtherNotes.CaretIndex)
            If selectionStart >= 0 Then
                Dim sep As New Separator()
                txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sep)
                menuIndex += 1

                Dim mi As New MenuItem()
                mi.Header = "Add to Dictionary"

                ' Selecting the misspelled span when the item is clicked makes
                ' txtOtherNotes.SelectedText hold exactly that word, which AddToDictionary2 then
                ' writes to the lexicon.
                Globals.SelectSpellingErrorOnClick(mi, txtOtherNotes, selectionStart)

                ' One click both ignores the error in this box through the command and writes the
                ' word to the lexicon through AddToDict_Click2.
                mi.Command = EditingCommands.IgnoreSpellingError
                mi.CommandTarget = txtOtherNotes
                AddHandler mi.Click, AddressOf AddToDict_Click2
                txtOtherNotes.ContextMenu.Items.Insert(menuIndex, mi)
                menuIndex += 1
            End If
        End If
        ' The selection is read again because the lines above set selectionStart to the spelling
        ' error.
        selectionStart = txtOtherNotes.SelectionStart
        ' Suggested Narrative appears whenever any text is selected, whatever its word count.
        If txtOtherNotes.SelectedText.Length > 0 Then
            Dim sep As New Separator()
            txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sep)
            menuIndex += 1

            Dim mi As New MenuItem()
            mi.Header = "Suggested Narrative"
            mi.ToolTip = "Pick from a list of suggested narratives base on your diary activity"
            txtOtherNotes.SelectionStart = selectionStart
            txtOtherNotes.SelectionLength = txtOtherNotes.SelectedText.Length
            mi.CommandTarget = txtOtherNotes
            ' Clicking sends the current selection of txtOtherNotes to AddToNarrative.
            AddHandler mi.Click, AddressOf AddToNarrativeDictOtherNotes_Click
            txtOtherNotes.ContextMenu.Items.Insert(menuIndex, mi)
            menuIndex += 1
        End If

        ' Always present a separator at the end
        Dim sepx As New Separator()
        ' The edit items below are always added, after the optional sections; with no Header set,
        ' each MenuItem shows the text of its command.
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sepx)
        menuIndex += 1

        ' Add the Cut command object
        Dim miCut As New MenuItem()
        ' These command items have no CommandTarget, so WPF routes them to the element with
        ' keyboard focus.
        miCut.Command = ApplicationCommands.Cut
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miCut)
        menuIndex += 1

        ' Add the Copy command object
        Dim miCopy As New MenuItem()
        miCopy.Command = ApplicationCommands.Copy
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miCopy)
        menuIndex += 1

        ' Add the Paste command object
        Dim miPaste As New MenuItem()
        miPaste.Command = ApplicationCommands.Paste
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miPaste)
        menuIndex += 1

        ' Add a separator before the Delete command item
        Dim sep2 As New Separator()
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sep2)
        menuIndex += 1

        ' Add the Delete command object
        Dim miDelete As New MenuItem()
        miDelete.Command = ApplicationCommands.Delete
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miDelete)
        menuIndex += 1

        ' Add a separator before the Select All comand object
        Dim sep3 As New Separator()
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, sep3)
        menuIndex += 1

        ' Add the Select All command object
        Dim miSelectAll As New MenuItem()
        miSelectAll.Command = ApplicationCommands.SelectAll
        txtOtherNotes.ContextMenu.Items.Insert(menuIndex, miSelectAll)
        menuIndex += 1

    End Sub
    Public Sub AddToNarrativeDictSubject_Click(o As Object, rea As RoutedEventArgs)
        AddToNarrative(txtSubject.SelectedText)
    End Sub
    Public Sub AddToNarrativeDictNotes_Click(o As Object, rea As RoutedEventArgs)
        AddToNarrative(txtnotes.SelectedText)
    End Sub
    Public Sub AddToNarrativeDictOtherNotes_Click(o As Object, rea As RoutedEventArgs)
        AddToNarrative(txtOtherNotes.SelectedText)
    End Sub

    ''' <summary>
    ''' Returns the trimmed diary notes when they are to be included in an email, otherwise an empty
    ''' string.
    ''' </summary>
    Private Function FetchActionTextForEmail() As String
        Dim actionText As String = String.Empty
        ' The local starts True, so a dialog result other than 1 or 2 leaves the diary text out.
        Dim DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt As Boolean = True
        If Globals.DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt Then
            Dim checked As Boolean = False
            Dim messageButtons As New List(Of String)
            messageButtons.Add(Globals.gsYes) ' #1 = yes, include the diary activity text
            messageButtons.Add(Globals.gsNo) ' #2 = no, don't include it
            Select Case ShowMessageWithOptions(Window.GetWindow(Me), GetResourceString("IncludeDiaryTextWhenEmailingAttachments"), _
                                                        GetResourceString("IncludeDiaryTextWhenEmailingAttachmentsHeader"), IconType.Question, _
                                                        messageButtons, Nothing, 2, False, True, False, checked, True)
                Case 1 ' yes include text
                    DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = False
                Case 2 ' no don't include text
                    DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = True
            End Select
            ' When checked is True after the dialog, the answer becomes the stored default and the
            ' prompt flag is cleared, so later calls take the Else branch and do not ask again.
            If checked Then
                Globals.DoNotIncludeDiaryTextWhenEmailingAttachments = DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt
                Globals.DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = False
            End If
        Else
            ' Without a prompt, the stored global choice decides directly.
            DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = Globals.DoNotIncludeDiaryTextWhenEmailingAttachments
        End If
        If Not DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt Then ' if user thinks diary text is safe to email...
            actionText = txtnotes.Text.Trim()
        End If
        Return actionText
    End Function
    Private Sub rcAction_MouseEnter(sender As Object, e As MouseEventArgs) Handles rcAction.MouseEnter
        ' The hint is recomputed on every mouse entry, so it reflects what CACommon.PasteTooltip
        ' returns at that moment.
        bpaste.Hint = CACommon.PasteTooltip()
    End Sub

    ''' <summary>
    ''' Records the new state, sets ClickState to DoubleClick, sets _Completed to "C" or "" and
    ''' re-enables both date boxes when unticked, then saves with PComplete as sender before setting
    ''' ActionStatus to "Modify" and running Window_Loaded and AfterLoad again.
    ''' </summary>
    Private Sub PComplete_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        UnCheckedComplete = PComplete.IsChecked.Value
        ClickState = ClickStateEnum.DoubleClick

        If PComplete.IsChecked.GetValueOrDefault Then
            _Completed = "C"

        Else
            _Completed = ""
            txtDate.IsEnabled = True
            txtDueDate.IsEnabled = True
        End If


        btnSave_Click_1(PComplete, Nothing)

        ActionStatus = "Modify"

        Window_Loaded(Nothing, Nothing)
        AfterLoad()


    End Sub

    Private Sub bLogRegisteredPost_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bLogRegisteredPost.ItemClick
        Try
            Dim dr As DataRow

            ' ClickState is DoubleClick after PComplete_Checked; in that case the item only waits
            ' on the dispatcher and registers nothing.
            If ClickState = ClickStateEnum.SingleClick Then
                ' Registration runs once per attachment row whose TRACKREFERENCE equals the
                ' focused row's, so duplicate rows would register the same reference more than
                ' once.
                For Each dr In dtAttchment.Rows
                    If dr.Item("TRACKREFERENCE") = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE") Then
                        RegisteredPostType.RegisterTrackReference(CInt(gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE")), Window.GetWindow(Me))
                    End If
                Next
            Else
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                    ' Invoke at Background priority blocks until the dispatcher has handled the
                    ' pending work of higher priority, then runs an empty action.
                    System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function() 7))
                End If
            End If
            ' Resetting to SingleClick after either branch means the next click registers the
            ' focused attachment.
            ClickState = ClickStateEnum.SingleClick
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
End Class
