' Handles double-clicks on the attachment grid and validates the manage-file form. The
' double-click handler reads the row's FILEPATH and TYPE and picks a route: WAV recordings go to
' an external dictation player named in the console settings, FOL entries are opened as folders
' through Process.Start, and anything else goes to a DocumentProcessor that is created once and
' kept for reuse. Each failure path either shows a message box and returns, or is logged by the
' outer Catch. ValidateMandatoryField checks fields in a fixed order; on a failure it writes
' lblError, selects the matching tab and focuses the control.
Imports DevExpress.Xpf.Grid
Imports KHCommonControls.SharedProc
Imports KHNetworkSecurity.NetworkSecurity
Imports obdanor
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Diagnostics
Imports PhoenixBS.KeyhouseIntegration

Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

    '''<summary>
    ''' Open file or folder on user doulbe click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AttachmentView_RowDoubleClick(ByVal sender As Object, e As RowDoubleClickEventArgs) Handles AttachmentView.RowDoubleClick

        'Abort of no left mouse button detected.
        If e.ChangedButton <> MouseButton.Left Then
            ' Only left-button double-clicks open items; right or middle double-clicks do nothing.
            Return
        End If
        Dim hitInfo As TableViewHitInfo = Nothing
        Try
            ' TryCast gives Nothing when the hit is not a table-view hit, and an exception while
            ' reading it also ends the handler quietly.
            hitInfo = TryCast(e.HitInfo, TableViewHitInfo)
        Catch
            Return
        End Try
        If hitInfo Is Nothing Then
            'Don't open details pages for group rows.
            Return
        End If
        'MANAGE FILES - Attachment View - On Double click on file open in word
        'on double click of any attchment open file
        Dim filePath As String
        Try
            ' VB treats Nothing and an empty string as equal here, so an empty FILEPATH skips
            ' every branch and falls through to the FileNotFound message after the If block.
            filePath = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "FILEPATH")
            If filePath <> Nothing Then
                ' TYPE for this check comes from the focused row, not hitInfo.RowHandle; a WAV
                ' match always ends in a Return, so the folder and document branches below are
                ' never reached for it.
                If gvDiaryAttachment.GetFocusedRowCellValue("TYPE") = "WAV" Then
                    'change path here to read console value
                    Dim dictationPlayer As String = DBCode.moKHD.GetConsoleValue("Dictation", "Player")
                    ' The checks run in order: a player is configured, the player file exists, the
                    ' recording exists; the first one that fails shows its message and returns.
                    If dictationPlayer = "" Then
                        Dim msgButtonText As New List(Of String)
                        msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me) _
                                               , ResCode.GetResourceString("ConfigureConsoleFile") _
                                               , ResCode.GetResourceString("Tasks") _
                                               , MessageIcons.IconType.Question _
                                               , msgButtonText _
                                               , Nothing _
                                               , 1)
                        Return
                    ElseIf Not FileExists(dictationPlayer) Then
                        Dim msgButtonText As New List(Of String)
                        msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me) _
                                               , ResCode.GetResourceString("InstallDictation") _
                                               , ResCode.GetResourceString("Tasks") _
                                               , MessageIcons.IconType.Question _
                                               , msgButtonText _
                                               , Nothing _
                                               , 1)
                        Return
                    ElseIf Not FileExists(filePath) Then

                        Dim msgButtonText As New List(Of String)
                        msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me) _
                                               , ResCode.GetResourceString("FileNotFound") _
                                               , ResCode.GetResourceString("ErrorHeader") _
                                               , MessageIcons.IconType.Critical _
                                               , msgButtonText _
                                               , Nothing _
                                               , 1)
                        Return
                    Else
                        ' Open dictation through third party dictation player
                        Dim errString As String = ""
                        Dim bOK As Boolean = False
                        Dim process_output As String = ""
                        Dim myProcess As Process = Nothing

                        ' Existence is tested again inside a Try, so an exception leaves bOK False
                        ' and no process is started.
                        Try
                            bOK = FileExists(dictationPlayer)
                        Catch
                        End Try

                        If bOK Then
                            Try
                                myProcess = New Process
                                myProcess.StartInfo.FileName = dictationPlayer
                                myProcess.StartInfo.UseShellExecute = True
                                myProcess.StartInfo.RedirectStandardOutput = False
                                ' The trimmed path is wrapped in quotes and followed by /p, e.g.
                                ' C:\Rec\a b.wav becomes "C:\Rec\a b.wav" /p, so a path with
                                ' spaces reaches the player as one argument.
                                myProcess.StartInfo.Arguments = """" & filePath.Trim & """ /p"
                                myProcess.Start()
                                ' Dispose frees only this Process object's resources; the launched
                                ' player keeps running.
                                myProcess.Dispose()
                            Catch ex As Exception
                                bOK = False
                                If myProcess IsNot Nothing Then
                                    Try : myProcess.Dispose() : Catch : End Try
                                End If
                                ' The message box shows the full exception text, then a blank
                                ' line, then the message on its own.
                                errString = ex.ToString & vbNewLine & vbNewLine & ex.Message
                                Application.LogHandledError(ex)
                                Dim msgButtonText As New List(Of String)
                                msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Globals.ShowMessage(Window.GetWindow(Me) _
                                                       , errString _
                                                       , ResCode.GetResourceString("ErrorHeader") _
                                                       , MessageIcons.IconType.Critical _
                                                       , msgButtonText _
                                                       , Nothing _
                                                       , 1)
                            End Try
                        End If
                        Return
                    End If
                End If
                ' "FOL" rows are folders; the path comes from the focused row's FILEPATH and is
                ' checked with DirectoryExists before Process.Start opens it.
                If gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "TYPE") = "FOL" Then
                    Dim fileLocation = gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH")
                    If DirectoryExists(fileLocation) Then
                        Process.Start(fileLocation)
                    Else
                        Dim msgButtonText As New List(Of String)
                        msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me) _
                                               , ResCode.GetResourceString("FolderNotExists", fileLocation) _
                                               , ResCode.GetResourceString("HeaderError") _
                                               , MessageIcons.IconType.Critical _
                                               , msgButtonText _
                                               , Nothing _
                                               , 1)
                    End If
                    Return
                Else
                    ' Existence is tested on the trimmed path, while the DocItem below is given
                    ' FILEPATH exactly as stored in the grid.
                    If FileExists(filePath.Trim) Then
                        'Open File
                        Dim documentsList As New List(Of DocItem)
                        Dim FileData As New DocItem

                        ' A one-item list is built from the clicked row. TYPE is trimmed and
                        ' upper-cased, so " doc " becomes "DOC"; a Nothing TYPE makes ToString
                        ' throw, which the outer Catch logs.
                        FileData.IMDocID = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "IMDocID")
                        FileData.FilePath = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "FILEPATH")
                        FileData.Type = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "TYPE").ToString.Trim.ToUpper
                        FileData.DocumentName = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "NAME")
                        FileData.TrackReference = gvDiaryAttachment.GetCellValue(hitInfo.RowHandle, "TRACKREFERENCE")
                        documentsList.Add(FileData)
                        ' The processor is created on first use and kept in moDocumentProcessor,
                        ' so its owner window and temp folder are set once and reused on later
                        ' opens.
                        If moDocumentProcessor Is Nothing Then
                            moDocumentProcessor = New DocumentProcessor
                            moDocumentProcessor.OwnerWindow = Me
                            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                        End If

                        ' Matter code and document list are reassigned on every open because the
                        ' same processor instance serves all calls; the matter comes from the main
                        ' window's current matter.
                        moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                        moDocumentProcessor.Documents = documentsList
                        moDocumentProcessor.DocumentOpen()

                    Else
                        Dim msgButtonText As New List(Of String)
                        msgButtonText.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me) _
                                               , ResCode.GetResourceString("FileNotFound") _
                                               , ResCode.GetResourceString("ErrorHeader") _
                                               , MessageIcons.IconType.Critical _
                                               , msgButtonText _
                                               , Nothing _
                                               , 1)
                    End If
                End If
                Return
            End If
            ' Reached only when FILEPATH was empty or Nothing.
            Dim msgButtonText1 As New List(Of String)
            msgButtonText1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me) _
                                 , ResCode.GetResourceString("FileNotFound") _
                                 , ResCode.GetResourceString("ErrorHeader") _
                                 , MessageIcons.IconType.Critical _
                                 , msgButtonText1 _
                                 , Nothing _
                                 , 1)
        Catch ex As Exception
            ' Exceptions anywhere in the handler are logged only; the user sees no message for
            ' them.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mandatory Field for Editiong
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateMandatoryField() As Boolean
        ' Most failures return at once, so only the first problem found is reported in lblError.
        Dim bOK As Boolean = True

        ' Availability is checked only while the item code box is editable. After a non-empty code
        ' passes, the box is locked, so later calls skip this check.
        If txtItemCode.IsEnabled Then
            If Not CheckItemCodeAvailbility() Then
                bOK = False
                Return bOK
            Else
                If Not String.IsNullOrEmpty(txtItemCode.Text) Then
                    txtItemCode.IsEnabled = False
                End If
            End If
        End If

        If bOK Then
            ' Required General-tab fields are checked in the order item code, item type,
            ' description; the first missing one selects that tab and takes focus.
            If txtItemCode.Text.Trim = "" Then     ' Mandatory Item Code
                bOK = False
                lblError.Text = ResCode.GetResourceString("EnterItemCode")
                ' Unlocks the code box so the user can type a code into it.
                txtItemCode.IsEnabled = True
                tbManageFilesGeneral.IsSelected = True
                txtItemCode.Focus()
                Return bOK
            ElseIf lkItemType.EditValue Is Nothing Then     ' Mandatory Item Type
                bOK = False
                lblError.Text = ResCode.GetResourceString("SelectItemType")
                tbManageFilesGeneral.IsSelected = True
                lkItemType.Focus()
                Return bOK
            ElseIf txtDescription.Text.Trim = "" Then     ' Mandatory Description Text
                bOK = False
                lblError.Text = ResCode.GetResourceString("EnterDescription")
                tbManageFilesGeneral.IsSelected = True
                txtDescription.Focus()
                Return bOK
            End If
        End If

        ' Close date and close file number are required only when the file is marked closed.
        If bOK AndAlso rbIsFileClose.IsChecked Then
            If Not txtCloseDate.EditValue.HasValue Then
                bOK = False
                lblError.Text = ResCode.GetResourceString("EnterCloseFileDate")
                tbManageFilesGeneral.IsSelected = True
                txtCloseDate.Focus()
                Return bOK
            ElseIf txtCloseFileNo.Text.Trim = "" Then
                bOK = False
                lblError.Text = ResCode.GetResourceString("EnterCloseFileNumber")
                tbManageFilesGeneral.IsSelected = True
                txtCloseFileNo.Focus()
                Return bOK
            End If
        End If

        ' Accountable items need a fee earner and a deed date. A missing fee earner does not
        ' return, so the deed-date check still runs: if both are missing, the deed-date message
        ' and the deeds tab replace the fee-earner ones; if only the fee earner is missing, the
        ' method ends with False and the fee-earner message.
        If bOK AndAlso chkAccountable.IsChecked Then
            If lkFeeEarner.EditValue = Nothing Then
                bOK = False
                lblError.Text = ResCode.GetResourceString("SelectFeeEarner", FeeEarnerLabel)
                tbManageFilesGeneral.IsSelected = True
                lkFeeEarner.Focus()
            End If
            If Not txtDeedsDate.EditValue.HasValue Then
                bOK = False
                lblError.Text = ResCode.GetResourceString("DeedDateRequired")
                tbManageFiledeeds.IsSelected = True
                txtDeedsDate.Focus()
                Return bOK
            End If
        End If

        If bOK Then
            ' A stale error message is cleared only when every check passed.
            lblError.Text = String.Empty
        End If

        Return bOK
    End Function

End Class
