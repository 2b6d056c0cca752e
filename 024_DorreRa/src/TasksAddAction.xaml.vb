' A WPF dialog, driven through IDialog, that adds a diary action or modifies an existing one for
' the current matter, and can move an existing action to another matter. The constructor records
' the mode and options and prepares a document processor and spell-check dictionaries. The Loaded
' handler starts a one-shot timer whose tick clears the form and loads its data. AfterLoad then
' locks date fields according to delegation and completion. Results go back through DialogResult
' when the window was opened with ShowDialog, and through oTasksAddActionData otherwise. Closing
' releases the dictionaries and the document processor.
Imports System.Windows
Imports KHSkins.KHSkin
Imports KeyhouseData
Imports Microsoft.Win32
Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Set only by the shadowed ShowDialog; the code checks it before assigning DialogResult,
    ''' because WPF throws when DialogResult is set on a window that was not shown modally.
    ''' </summary>
    Dim mbFormIsModal As Boolean = False
    ''' <summary>
    ''' Set together with sMovedToMatter after a successful move in btnCase_Click, recording the
    ''' matter code the action was moved to.
    ''' </summary>
    Dim bMovedToMatter As Boolean = False
    Dim sMovedToMatter As String = ""
    Private WithEvents dtPostLoad As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer started from Window_Loaded so that loading runs after the Loaded event has
    ''' returned.
    ''' </summary>
    Private WithEvents dtWindowLoaded As System.Windows.Forms.Timer
    ''' <summary>
    ''' Forced to 0 by the constructor in ADD mode; otherwise it is the id of the action being
    ''' modified and appears in the header caption.
    ''' </summary>
    Dim actionid As Integer = 0
    Dim dtAttchment As New DataTable
    Dim dtDiaryDelegations As New DataTable
    Dim dtDelegations As New DataTable
    Dim ClickState As Integer = 0
    Dim _NextActionDt As New System.Data.DataTable
    Private _IsClose As Object = True
    Dim _CursorPosition As String = String.Empty
    Dim selectionStart As Integer = 0
    Dim _CurrentText As String = String.Empty
    Dim _exit As Boolean = True
    Dim _txtDocubleClick As String = String.Empty
    Dim UnCheckedComplete As Boolean = True
    ''' <summary>
    ''' The delegated fee earner and FNCode passed to the constructor; AfterLoad compares them with
    ''' each other and with the current handler to decide whether the due date stays editable.
    ''' </summary>
    Dim _DelegatedFE As String = String.Empty
    Dim _FNCode As String = String.Empty
    Dim _FromPage As String = String.Empty
    ''' <summary>
    ''' "C" means the action is completed, and AfterLoad then disables both date fields.
    ''' </summary>
    Dim _Completed As String = String.Empty
    Dim _fromDate As String = String.Empty
    Dim Arrangement As String = String.Empty
    Dim ChargeArrangement As String = String.Empty
    Private msOriginalSubject As String = String.Empty

    Private Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    'Diary/Wip
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' In ADD mode cancelling goes through CancelAction; in other modes a result is set only
        ' when FromWhat is 0, that is, when the constructor's FromAcc argument was left at its
        ' default.
        If ActionStatus = "ADD" Then
            CancelAction()
        Else
            If FromWhat = 0 Then
                Me.MyDialogResult = False
                If Me.mbFormIsModal Then
                    Me.DialogResult = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Intentionally empty: nothing extra happens when the dialog is accepted.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' For a closed matter, ClosedCaseCheck(False) runs and the case description is blanked.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            ClosedCaseCheck(False)
            Me.lblCaseDescription.Text = ""
        End If

        ' The due date is locked only when all four hold: there is a delegated fee earner, it
        ' differs from FNCode, FNCode is not the current handler, and the global setting does not
        ' let users change others' due dates.
        If (_DelegatedFE <> String.Empty) AndAlso (_DelegatedFE <> _FNCode) AndAlso (_FNCode <> CurrentUser.msCurrentHandler) And Globals.AllowUsersChangeOthersActionDueDate = False Then
            Me.txtDueDate.IsEnabled = False
        End If
        If _Completed = "C" Then
            Me.txtDueDate.IsEnabled = False
            Me.txtDate.IsEnabled = False
        End If

        ' The Checked and Unchecked handlers are attached here rather than in XAML, so a check
        ' state set while the form is loading does not raise PComplete_Checked; both events go to
        ' the same handler.
        AddHandler Me.PComplete.Checked, AddressOf Me.PComplete_Checked
        AddHandler Me.PComplete.Unchecked, AddressOf Me.PComplete_Checked
    End Sub

    Public Property oCDI As CaseDiaryItem = Nothing
    Public Property oCaseDiaryItemSource As CaseDiaryItemSource = Nothing

    ''' <summary>
    ''' Fields that don't need controls are set before InitializeComponent, and control settings
    ''' only after it. In ADD mode the id argument is ignored and the category becomes "A".
    ''' </summary>
    Public Sub New(ByVal actionstatus1 As String, ByVal id As Integer, Optional ByVal StatusUpdate1 As StatusUpdateType = StatusUpdateType.Action, Optional ByVal FromAcc As Integer = 0, Optional ByVal DelegatedFE As String = "",
                   Optional ByVal FNCODE As String = "", Optional ByVal FromPage As String = "", Optional ByVal Completed As String = "", Optional ByVal FromDate As String = "", Optional ByVal ToDate As String = "", Optional ByVal ActionType As String = "", Optional ByVal ShowAttachment As Boolean = False)

        BusyOrNot.SetBusy()

        ClickState = 1
        _DelegatedFE = DelegatedFE
        _FNCode = FNCODE
        _FromPage = FromPage
        _Completed = Completed

        If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Dispatcher Is Nothing Then
            ' Invoke at Background priority blocks until the dispatcher has worked through its
            ' pending higher-priority items, so queued UI work runs before construction continues.
            System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function() 7))
        End If

        StatusUpdate = StatusUpdate1
        ActionStatus = actionstatus1
        If actionstatus1 = "ADD" Then
            category = "A"
            id = 0
        End If
        actionid = id
        FromWhat = FromAcc
        moDocumentProcessor = New DocumentProcessor
        moDocumentProcessor.OwnerWindow = Me
        ' Each dialog gets its own temp folder for the document processor, which Window_Closing
        ' disposes.
        moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)

        InitializeComponent()
        Me.bLinkLogRegisteredPost.IsVisible = Globals.UseLogRegisteredPost
        Me.dpActionPostTime.IsEnabled = Globals.TimeRecorder
        ' A per-handler custom dictionary, named after the current handler code, is added to the
        ' three text boxes only if the file exists. Window_Closing removes these entries again.
        If KHNetworkSecurity.NetworkSecurity.FileExists(Globals.EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex") Then
            Me.txtnotes.SpellCheck.CustomDictionaries.Add(New Uri(Globals.EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex"))
            Me.txtOtherNotes.SpellCheck.CustomDictionaries.Add(New Uri(Globals.EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex"))
            Me.txtSubject.SpellCheck.CustomDictionaries.Add(New Uri(Globals.EvlavelTempFolderPath & "\" & CurrentUser.msCurrentHandler & "_Dictionary.lex"))
        End If
        If StatusUpdate1 = StatusUpdateType.PhoneMessage Then
            ' Phone messages collapse the subject row by giving it zero height.
            Me.lItemSubject.Height = New GridLength(0.0)                  'hide the  subject label.
        End If
        If Not Globals.CanMaintainUndertakings Then
            Me.Cundertaking.IsEnabled = False
        End If

        If Not Globals.CanUncompleteActions Then
            Me.PComplete.IsEnabled = False
        End If

        ' Dates arrive as strings and are parsed with CDate, so they must be in a form the current
        ' culture accepts. The end date and time are applied only if a start date is also given,
        ' and focus moves to the subject only when both are given.
        If FromDate <> String.Empty Then
            _fromDate = FromDate
            txtDate.EditValue = CDate(FromDate)
            txtStartTime.Text = Globals.ConvertToShortTime(FromDate)
            If ToDate <> String.Empty Then
                txtDueDate.EditValue = CDate(ToDate)
                txtEndTime.Text = Globals.ConvertToShortTime(ToDate)
                txtSubject.Focus()
            End If
        End If

        ' Index 2 is the third tab, the attachment tab.
        If ShowAttachment Then tasktab.SelectedIndex = 2

    End Sub
    'close dictionary loading if the user close the dialog and before hide the taskTimeRecorder
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        If Not moDocumentProcessor Is Nothing Then moDocumentProcessor.KillMyTimers(True)
    End Sub 'KillMyTimers

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Custom dictionary entries are removed one at a time from the front until each list is
        ' empty.
        While Me.txtnotes.SpellCheck.CustomDictionaries.Count > 0
            Me.txtnotes.SpellCheck.CustomDictionaries.RemoveAt(0)
        End While

        While Me.txtOtherNotes.SpellCheck.CustomDictionaries.Count > 0
            Me.txtOtherNotes.SpellCheck.CustomDictionaries.RemoveAt(0)
        End While

        While Me.txtSubject.SpellCheck.CustomDictionaries.Count > 0
            Me.txtSubject.SpellCheck.CustomDictionaries.RemoveAt(0)
        End While

        If Not Me.Owner Is Nothing Then
            ' Errors from focusing the owner are swallowed so that closing still goes on.
            Try
                Me.Owner.Focus()
            Catch
            End Try
        End If
        Me.KillMyTimers(True)
        If Not moDocumentProcessor Is Nothing Then
            moDocumentProcessor.KillMyTimers(True)
            moDocumentProcessor.Dispose()
            moDocumentProcessor = Nothing
        End If
        _IsClose = False
    End Sub


    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        BusyOrNot.SetBusy()

        ' The Cut or Copy button glyph follows the last clipboard mode recorded in
        ' CACommon._CopyOrCut.
        If CACommon._CopyOrCut = "Cut" Then
            Dim sUri As New Uri("pack://application:,,,/Images/Cut1.png", UriKind.Absolute)
            Dim bCutGlyph As New System.Windows.Media.Imaging.BitmapImage(sUri)
            bCut.Glyph = bCutGlyph
        ElseIf CACommon._CopyOrCut = "Copy" Then
            Dim sUri As New Uri("pack://application:,,,/Images/CopyIcon1.png", UriKind.Absolute)
            Dim bCopyGlyph As New System.Windows.Media.Imaging.BitmapImage(sUri)
            bcopy.Glyph = bCopyGlyph
        End If

        If Me.ActionStatus = "ADD" Then
            Me.txtCase.Text = Globals.oMainWindow.moCurrentMatter.MatterCode
        ElseIf Me.ActionStatus = "Modify" Then
            If Globals.oMainWindow.moCurrentMatter.Closed Then
                ' The caption differs only by the resource used: ActionDetails for a closed
                ' matter, ChangeActionString otherwise, with the action id as the last argument.
                oDlg.FormHeaderCaption.Text = ResCode.GetResourceString("ChangeAction", ResCode.GetResourceString("ActionDetails"), Me.actionid.ToString)
            Else
                oDlg.FormHeaderCaption.Text = ResCode.GetResourceString("ChangeAction", ResCode.GetResourceString("ChangeActionString"), Me.actionid.ToString)
            End If
        End If
        ' Any earlier timer is stopped and dropped before a new one is made, so a repeated Loaded
        ' event never leaves two ticks pending.
        If Not Me.dtWindowLoaded Is Nothing Then
            Me.dtWindowLoaded.Stop()
            Me.dtWindowLoaded = Nothing
        End If
        Me.dtWindowLoaded = New System.Windows.Forms.Timer
        ' A 1 ms interval makes the tick fire on the next message-loop pass, after the window has
        ' been laid out.
        Me.dtWindowLoaded.Interval = 1
        Me.dtWindowLoaded.Start()
    End Sub

    Private Sub dtWindowLoaded_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtWindowLoaded.Tick
        ' The timer is stopped first so the tick body runs once per start.
        If Not Me.dtWindowLoaded Is Nothing Then
            Me.dtWindowLoaded.Stop()
            Me.dtWindowLoaded = Nothing
        End If
        ' Failures during loading are logged, and the window stays open.
        Try
            clear()
            Me.LoadData()
            ActionPlay()
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Intentionally empty: no window state is saved.
    ''' </summary>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Renames the document behind the first row of the attachment grid. The database record is
    ''' updated first; then the file on disk is renamed, unless blob storage is in use.
    ''' </summary>
    Public Sub RenameDocumentName()
        Dim sCurrentFilePath As String = ""
        Dim sFileName As String = ""
        Dim lTrackReference As Integer = 0
        Dim sDocument2 As String = ""
        Dim sDocument3 As String = ""
        Dim sDocumentDate As String = ""
        Dim sDocClass As String = ""

        sCurrentFilePath = gvDiaryAttachment.GetCellValue(0, "FILEPATH").ToString
        ' The file name is the text after the last backslash. The base-name logic below expects
        ' that name to contain a dot, because Substring(0, -1) would throw.
        sFileName = sCurrentFilePath.Substring(sCurrentFilePath.LastIndexOf("\") + 1)
        lTrackReference = gvDiaryAttachment.GetCellValue(0, "TRACKREFERENCE").ToString
        sDocumentDate = gvDiaryAttachment.GetCellValue(0, "DATEENTERED").ToString
        sDocClass = gvDiaryAttachment.GetCellValue(0, "DOCCLASS").ToString

        Dim oDoc As New NSDocItem
        oDoc.TrackReference = lTrackReference
        oDoc.FilePath = sCurrentFilePath
        oDoc.Type = Globals.Get3CharFileType(oDoc.FilePath)
        oDoc.DocumentName = txtSubject.Text.Trim
        sDocument2 = oDoc.DocumentName

        Dim sReName As String = ""
        Dim sCurrentFolderPath As String = ""
        sCurrentFolderPath = sCurrentFilePath

        Dim sNewFileName As String = ""
        sNewFileName = sFileName

        ' Naming method "T" uses the track reference alone. For example, C:\Docs\letter.docx with
        ' reference 1234 gives C:\Docs\1234.docx, and sDocument3 is "1234.docx". String.Replace
        ' works on the whole path, not only on the file-name part.
        If Globals.msDocumentNamingMethod = "T" Then
            sReName = sCurrentFolderPath.Replace(sNewFileName.Substring(0, sNewFileName.LastIndexOf(".")), lTrackReference.ToString)
            sDocument3 = sReName.Substring(sReName.LastIndexOf("\") + 1)
        ElseIf oDoc.DocumentName = sFileName Then
            sDocument3 = "***NOCHANGE***"
        Else
            sDocument2 = Globals.MakeFilePathEvenSafer(sDocument2)
            ' Otherwise the new base name is the filtered subject plus "_" and the track
            ' reference, for example "Reply_1234.docx" for reference 1234.
            sReName = sCurrentFolderPath.Replace(sNewFileName.Substring(0, sNewFileName.LastIndexOf(".")), sDocument2 & "_" & lTrackReference.ToString)
            sDocument3 = sReName.Substring(sReName.LastIndexOf("\") + 1)
        End If

        Dim sResult As String = ""
        Dim paramResult As New System.Data.OleDb.OleDbParameter("@Result", sResult)

        Dim oParams() As System.Data.OleDb.OleDbParameter = {
        New System.Data.OleDb.OleDbParameter("@TrackReference", lTrackReference.ToString),
        New System.Data.OleDb.OleDbParameter("@Document", oDoc.DocumentName),
        New System.Data.OleDb.OleDbParameter("@DocumentDate", sDocumentDate),
        New System.Data.OleDb.OleDbParameter("@ClassCode", sDocClass),
        New System.Data.OleDb.OleDbParameter("@Subject", txtSubject.Text),
        New System.Data.OleDb.OleDbParameter("@DocumentPath", sDocument3),                   ' sDocument3 changed from sReName
        paramResult}

        ' @Result is an output parameter of up to 255 characters, holding the stored path name
        ' that the database returns.
        paramResult.Direction = ParameterDirection.Output
        paramResult.Size = 255

        ' The database is updated before the file on disk; a rename that fails below is shown, but
        ' the record keeps the new name of a file that was never renamed.
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateDocManagerDoc"), oParams, True)

        Try
            If Not Globals.UseAzureBlobStorage Then
                If Not sDocument3 = "***NOCHANGE***" Then
                    If KHNetworkSecurity.NetworkSecurity.FileExists(sCurrentFilePath) Then
                        ' A returned "***NOCHANGE***" shows the path-length message and leaves the
                        ' method, which also skips the UpdateMetaData call at the end.
                        If paramResult.Value = "***NOCHANGE***" Then
                            Dim Button As List(Of String) = New List(Of String)
                            Button.Add(KHSkins.KHSkin.GetResourceString("OkButton",
                                                               New String() {}))
                            Globals.ShowMessage(Window.GetWindow(Me),
                                ResCode.GetResourceString("FilePathlimitExceeded",
                                                          New String() {}),
                                ResCode.GetResourceString("Tasks",
                                                          New String() {}), MessageDialog.IconType.Exclamation, Button, Nothing, 1)
                            Exit Sub
                        ElseIf sDocument3 = paramResult.Value Then
                            FileSystem.Rename(sCurrentFilePath, sReName)
                        Else
                            ' When the database returns a name that differs from the one sent,
                            ' that name replaces sDocument3 in the target path before the rename.
                            sReName = sReName.Replace(sDocument3, paramResult.Value)
                            FileSystem.Rename(sCurrentFilePath, sReName)
                        End If
                    Else
                        Dim Button As List(Of String) = New List(Of String)
                        Button.Add(KHSkins.KHSkin.GetResourceString("OkButton",
                                                           New String() {}))
                        Globals.ShowMessage(Window.GetWindow(Me),
                            ResCode.GetResourceString("FileNotFound",
                                                      New String() {}),
                            ResCode.GetResourceString("Tasks",
                                                      New String() {}), MessageDialog.IconType.Exclamation, Button, Nothing, 1)
                    End If
                End If
            End If
        Catch ex As Exception
            DorreRa.Application.ApplicationExceptionHandler(Me, ex)
        End Try

        ' Metadata for the track reference is updated after any rename attempt, including when the
        ' file was missing or an exception was handled.
        KHNetworkSecurity.NetworkSecurity.UpdateMetaData(lTrackReference, 0)

    End Sub

    ''' <summary>
    ''' Shadows the base ShowDialog only to record that the window is modal before showing it.
    ''' </summary>
    Public Shadows Function ShowDialog() As Boolean
        Me.mbFormIsModal = True
        Return (MyBase.ShowDialog.Value)

    End Function

    Private Sub btnCase_Click(sender As Object, e As RoutedEventArgs) Handles btnCase.Click
        If Me.ActionStatus = "ADD" Then
            LoadCasePopup()
        Else
            Dim o As Int32 = 0
            Dim m As String = ""
            ' MoveActionsTo returns the new item id in o and the target matter code in m through
            ' ByRef arguments; nothing below runs if the move fails.
            If DiaryItem.MoveActionsTo(DiaryItem.ProcessActionIDList(Me.actionid.ToString()), Window.GetWindow(Me), o, m) Then
                Me.bMovedToMatter = True
                Me.sMovedToMatter = m
                ' The main window switches matter only when the target differs from the current
                ' one, so ForceNewMatterSelected is not called needlessly.
                If Not Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = m Then
                    Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = m
                    Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                End If
                MyDialogResult = True
                If mbFormIsModal Then
                    Me.DialogResult = True
                End If
                Dim oCDP As CaseDiaryPage = Nothing
                Dim oControl As Object = Nothing
                ' TryCast keeps the first CaseDiaryPage found among the centre page's children;
                ' later matches are ignored.
                For Each oControl In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If oCDP Is Nothing Then oCDP = TryCast(oControl, CaseDiaryPage)
                Next
                If Not oCDP Is Nothing Then
                    If oCDP.Visibility = Visibility.Visible Then
                        ' A visible diary page is refreshed, the moved item is selected by its new
                        ' id, and it is reopened for editing.
                        oCDP.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
                        oCDP.SelectDiaryItem(Convert.ToInt64(o))
                        oCDP.ModifySelectedAction()
                    End If
                End If
                ' A modeless caller has no DialogResult to read, so the result, notes and subject
                ' go back through oTasksAddActionData's result event.
                If mbFormIsModal = False Then
                    If Not oTasksAddActionData Is Nothing Then
                        oTasksAddActionData.DialogResult = True
                        oTasksAddActionData.Text1 = txtnotes.Text
                        oTasksAddActionData.Subject = txtSubject.Text
                        oTasksAddActionData.oTaskAddActionResult.RaiseResult(oTasksAddActionData)
                    End If
                End If
                ' The data object is disposed and cleared in both the modal and modeless cases
                ' before the window closes.
                If Not oTasksAddActionData Is Nothing Then oTasksAddActionData.Dispose()
                oTasksAddActionData = Nothing
                Me.Close()
            End If
        End If
    End Sub

End Class
