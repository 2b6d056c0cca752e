' Prepares tracked documents for emailing, opening, printing, PDF conversion and comparison, first
' fetching each one through IManageHandler or the document store into a temp folder. The public
' verb methods only record a verb in msPDVerb and start a one-shot timer. Its tick calls
' DocumentHandler, which takes the Documents list and branches on that verb. DocumentPrepareList
' instead runs PrepareDocsForMailing synchronously and returns attachment paths.
' SharedGetDocument, reached through GetDocument, resolves local paths for the email, open and
' launch paths. The shared compare methods fetch two documents the same way and pass them to Word,
' the WorkShareExe tool or KHLitera.ChangePro.
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows
Imports KHNetworkSecurity

''' <summary>
''' Class that handles Document Emailing and Return Paths ready for attaching to other emails
''' </summary>
''' <remarks></remarks>
Public Class DocumentProcessor
    Implements IDisposable

    ''' <summary>
    ''' The Tick handler is wired through Handles, so assigning a new Timer here attaches
    ''' mdtProcessDocument_Tick automatically and assigning Nothing detaches it. At most one timer
    ''' is live at a time, because every starter method calls KillMyTimers before creating its own.
    ''' </summary>
    Public WithEvents mdtProcessDocument As System.Windows.Forms.Timer
    ''' <summary>
    ''' Verb recorded by the most recent starter method and handed to DocumentHandler on the tick.
    ''' DocumentHandler matches "PrintAsPDF", verbs starting with "ConvertToPDF" or "Email", and
    ''' "Open". Any other text is passed to the shell as a Process verb.
    ''' </summary>
    Public msPDVerb As String = ""
    ''' <summary>
    ''' Folder for the copies made by PrepareDocsForMailing and the Open branch. It is created with
    ''' Globals.CreateATempFolder on first need and then reused. The PrintAsPDF and ConvertToPDF
    ''' branches overwrite it with a fresh folder for each document they handle.
    ''' </summary>
    Public msTempFolder As String = ""
    ''' <summary>
    ''' Documents to act on. DocumentHandler takes this list and sets the field to Nothing, so each
    ''' assignment serves one handler run. PrepareDocsForMailing returns False at once when the
    ''' field is Nothing.
    ''' </summary>
    Public Documents As List(Of NSDocItem)
    ''' <summary>
    ''' Optional owner for dialogs. The tick and DocumentHandler fall back to Globals.oMainWindow
    ''' when it is Nothing, but several message calls pass this field as it stands.
    ''' </summary>
    Public OwnerWindow As Window
    ''' <summary>
    ''' Password for the EmailEncryptedPDF verb. DocumentHandler sets it from the PDFPassword dialog
    ''' and PrepareDocsForMailing reads it. Being Shared, one value serves every instance, and
    ''' DocumentHandler resets it to empty at the start of each email run so an earlier password is
    ''' not carried over.
    ''' </summary>
    Private Shared msPDFPassword As String
    ''' <summary>
    ''' Recipient, subject suffix and body handed to MailOut.OLPrepareTemplateEmail. OverrideSubject
    ''' is appended after a space to the configured subject rather than replacing it.
    ''' </summary>
    Public OverrideSendTo As String = ""
    Public OverrideSubject As String = ""
    Public OverrideBody As String = ""
    ''' <summary>
    ''' Matter used for the email subject lookup, and filled into documents that have no MatterCode
    ''' in the Open and shell branches. The email branch falls back to the main window's current
    ''' matter when this is empty, and clears the field after reading it.
    ''' </summary>
    Public MatterCode As String

    ''' <summary>
    ''' Cached result of the probe in HasLitera: 0 means not yet checked, 1 means installed, 2 means
    ''' absent or the probe failed. Because it is Shared, the probe runs at most once per process.
    ''' </summary>
    Private Shared mnHasLitera As Integer = 0

    ''' <summary>
    ''' Not use IDisposable yet
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the disposed flag is set; nothing is released here, so a pending timer is stopped
        ' only through KillMyTimers.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Not use IDisposable yet
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' If required stop and nullify any timers attached to this class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub KillMyTimers(bClearPreview As Boolean)
        ' Stops the pending timer and drops the reference so no further Tick arrives. Each starter
        ' calls this first, so two queued verbs cannot both fire, and the tick calls it so the
        ' timer fires only once. Failures of either step are ignored.
        If Not mdtProcessDocument Is Nothing Then
            Try
                mdtProcessDocument.Stop()
            Catch ex As Exception
            End Try
            Try
                mdtProcessDocument = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Start emailing documents to the default recipients
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentEmail()
        ' The verb is only recorded here. The 200 ms Windows Forms timer raises Tick through the
        ' message loop after this method and its caller have returned, and the tick then runs
        ' DocumentHandler with this verb.
        KillMyTimers(True)
        Me.msPDVerb = "Email"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            ' Starting the timer failed, so no tick will run and nothing else will restore the
            ' cursor; it is set back to the arrow in case the caller showed a busy cursor.
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Prepare the selected documents for attaching and return their paths
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DocumentPrepareList(sVerb As String) As List(Of String)
        ' Unlike the timer-driven verbs, this runs PrepareDocsForMailing synchronously. It cancels
        ' any pending tick first so that a queued DocumentHandler cannot take Documents while the
        ' paths are being prepared.
        KillMyTimers(True)
        Dim sTheseDocumentPaths As String = String.Empty
        ' A False result covers several cases: a cancelled track-changes prompt, a document with
        ' no resolvable path, a PDF password that could not be applied, or a Nothing Documents
        ' list. In every one of these cases an empty list is returned, never Nothing.
        If Me.PrepareDocsForMailing(sVerb, sTheseDocumentPaths) = False Then Return New List(Of String)

        ' The prepared paths come back joined by vbCrLf. Splitting on both CR and LF with
        ' RemoveEmptyEntries drops the empty piece between each pair, so "C:\T\a.DOCX" & vbCrLf &
        ' "C:\T\a.pdf" yields exactly two entries.
        Dim oFinalResults As New List(Of String)

        'parse the document paths in sTheseDocumentPaths to the list.
        For Each sThisDocPath As String In sTheseDocumentPaths.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            oFinalResults.Add(sThisDocPath)
        Next

        Return oFinalResults
    End Function
    ''' <summary>
    ''' Start emailing documents to the default recipients
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentEmailEncryptedPDF()
        ' The password dialog for this verb appears only when the tick reaches DocumentHandler,
        ' not when this method is called.
        KillMyTimers(True)
        Me.msPDVerb = "EmailEncryptedPDF"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Start emailing selected documents as pdf to the default recipients
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentEmailPDF()
        ' For EmailPDF, PrepareDocsForMailing passes every copied document to ConvertToPDF. The
        ' track-changes setting comes from the stored preference or from the prompt.
        KillMyTimers(True)
        Me.msPDVerb = "EmailPDF"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Start emailing both versions of selected documents to the default recipients
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentEmailBoth()
        ' For EmailBoth, the copied original is always listed. The PDF is listed as well when
        ' ConvertToPDF returns a path different from the copy.
        KillMyTimers(True)
        Me.msPDVerb = "EmailBoth"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is killed before any work starts. Otherwise a slow handler, or a modal dialog
    ''' pumping messages, could let a second tick re-enter DocumentHandler.
    ''' </summary>
    Private Sub mdtProcessDocument_Tick(sender As Object, e As EventArgs) Handles mdtProcessDocument.Tick
        KillMyTimers(True)
        Dim oOwner As Window
        If OwnerWindow Is Nothing Then
            oOwner = Globals.oMainWindow
        Else
            oOwner = OwnerWindow
        End If
        DocumentHandler(Me.msPDVerb, oOwner)
    End Sub

    ''' <summary>
    ''' Start opening selected documents
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentOpen()
        ' Open fetches documents with GetDocument in edit mode, so editable IManageHandler
        ' documents are checked out, and then launches each through Globals.LaunchDocument.
        KillMyTimers(True)
        Me.msPDVerb = "Open"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Start printing selected documents
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentPrint()
        ' Print has no branch of its own in DocumentHandler. It falls to the final Else, where
        ' "Print" becomes the shell verb for each document, while MSG and OFT files are opened as
        ' mail items instead.
        KillMyTimers(True)
        Me.msPDVerb = "Print"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Start converting selected documents to PDF, then print them
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentPrintAsPDF()
        ' PrintAsPDF copies each document into its own temp folder and converts the copy without
        ' track changes. It then sends the PDF to the shell "print" verb and waits for that
        ' process to exit before moving to the next document.
        KillMyTimers(True)
        Me.msPDVerb = "PrintAsPDF"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Start converting selected documents to PDF, then open them
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocumentConvertToPDF()
        ' ConvertToPDF converts a temp copy of each document without track changes and opens the
        ' resulting PDF with the shell "open" verb, without waiting.
        KillMyTimers(True)
        Me.msPDVerb = "ConvertToPDF"
        Try
            Me.mdtProcessDocument = New System.Windows.Forms.Timer
            Me.mdtProcessDocument.Interval = 200
            Me.mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the extension of a document name
    ''' </summary>
    ''' <param name="sDocumentName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDocumentExtension(sDocumentName As String) As String
        ' Returns the extension in upper case without the dot. Only the part after the last
        ' backslash is examined, so a dot in a folder name is ignored: "C:\v1.2\notes" gives ""
        ' and "C:\x\a.b.docx" gives "DOCX". Null or empty input also gives "".
        If String.IsNullOrEmpty(sDocumentName) = True Then Return ""
        Dim nPathSep As Integer = sDocumentName.LastIndexOf("\")
        If nPathSep > -1 Then
            sDocumentName = sDocumentName.Substring(nPathSep + 1)
        End If
        Dim lastpos As Integer = sDocumentName.LastIndexOf(".")
        If lastpos < 0 Then Return ""
        Return sDocumentName.Substring(lastpos + 1).ToUpper
    End Function

    ''' <summary>
    ''' This function
    ''' - Takes the docitem paths
    ''' - Copies them to the temp folder
    ''' - Changes them to PDFs if necessary
    ''' - Returns the paths to the documents suitable for attaching to emails
    ''' </summary>
    ''' <param name="sVerb">e.g. EmailPDF</param>
    ''' <param name="sAllPaths">string that will output to the path list</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PrepareDocsForMailing(ByVal sVerb As String, ByRef sAllPaths As String) As Boolean
        ' Makes three passes over Documents. The first resolves every FilePath via GetDocument;
        ' the second re-resolves IManageHandler documents and deletes stale temp copies under the
        ' computed names; the third copies and converts each file into msTempFolder and appends
        ' its path to sAllPaths. The track-changes choice is made once, between the second and
        ' third passes. A True result can still carry fewer paths than documents.
        Dim sPath As String = "" ' Full path of the document.
        Dim sDocName As String = ""
        Dim sFileExtension As String = "" ' Extension of the filename as uppercase.

        ' These defaults apply when GetGlobalOutlookSettings returns no row or unreadable values:
        ' the track reference is kept in file names and DocumentName is not used.
        Dim bUseTrackRefInEmails As Boolean = True
        Dim bIncludeTrackChanges As Boolean = False
        Dim bPrompt As Boolean = True
        Dim bUseDocName As Boolean = False
        Dim bUseDocNameLoadedDoc As Boolean = False

        ' Clearing the output first means every False return leaves sAllPaths empty, including the
        ' early exit for a Nothing Documents list.
        sAllPaths = "" ' Reset the string sent to the function

        ' Counts how often a base name is reused within this call, so the third pass can append "
        ' (n)" when track references are left out of names. Keys compare without regard to case,
        ' so "Memo" and "MEMO" count as the same name.
        Dim dictDocumentName As Dictionary(Of String, DocDuplicator) = New Dictionary(Of String, DocDuplicator)(StringComparer.OrdinalIgnoreCase)

        Me.KillMyTimers(True)

        ' Determine if the track reference and the document name should be used in emails.
        Dim ds As System.Data.DataSet = Nothing
        Try
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetGlobalOutlookSettings")
            If ds Is Nothing = False Then
                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    With ds.Tables(0).Rows(0)
                        Try
                            ' Not is applied to the stored value, so only a false setting clears
                            ' bUseTrackRefInEmails. DBNull, or a value that will not convert,
                            ' throws into the empty Catch and leaves the default True.
                            If CBool(Not .Item("UseTrackrefInEmails")) Then
                                bUseTrackRefInEmails = False
                            End If
                        Catch
                        End Try
                        Try
                            If CType(.Item("UseDocumentName"), Boolean) = True Then
                                bUseDocName = True
                            End If
                        Catch
                        End Try
                    End With
                End If
                ds.Dispose()
                ds = Nothing
            End If
        Catch
        End Try

        Dim oDox As List(Of NSDocItem) = Nothing
        oDox = Me.Documents
        ' Exit Function in a Boolean function returns False, and sAllPaths has already been
        ' emptied above.
        If oDox Is Nothing Then Exit Function

        Dim nDocCount As Integer = oDox.Count
        Dim sStatusText As String = String.Empty

        'first loop to check whether or not the filepath is known, and if not retrieve it
        For Each doc As NSDocItem In oDox
            ' Access is logged for each tracked document (TrackReference not 0) before its path is
            ' resolved, even when a later step aborts the batch.
            If doc.TrackReference <> 0 Then
                DocumentListItem.LogAccess(doc.TrackReference, "Email Document")
            End If
            ' bForPreview True means IManageHandler documents are fetched rather than checked out.
            ' The status text is discarded here. The returned path, which can be a MoveActionTemp
            ' copy when UseAzureBlobStorage is set, replaces FilePath; an empty result surfaces
            ' later as a False return.
            doc.FilePath = Me.GetDocument(doc, True, sStatusText)
        Next

        ' Now check the documents requested and clear any old copies from the temp folder
        For Each oDoc As NSDocItem In oDox

            Dim sIMDocID As String = ""
            sDocName = ""
            ' Get the full path (document location) of the document.
            If IManageHandler.bImanageActive Then
                Dim ErrorString As String = String.Empty
                ' Any document whose matter fails CheckImanageMatter aborts the whole batch before
                ' anything is copied.
                If Not IManageHandler.CheckImanageMatter(oDoc.MatterCode, ErrorString) Then
                    sAllPaths = String.Empty
                    Return False
                End If
                Try
                    sIMDocID = oDoc.IMDocID
                Catch ex As Exception
                    sAllPaths = String.Empty
                    Return False
                End Try
                ' A tracked document that is not yet in IManageHandler is stored there first, so
                ' it can be fetched under the new ID below.
                If sIMDocID = "" AndAlso oDoc.TrackReference > 0 Then
                    'attempt to store the file in imanage
                    Dim nTrackRef As Integer = oDoc.TrackReference
                    sIMDocID = IManageHandler.StoreFile(nTrackRef.ToString)
                End If
            Else
                sIMDocID = ""
            End If
            If sIMDocID <> "" Then
                ' The below should have been calculated when we checked-in an uploaded document,
                ' but, for some reason this does not always work.
                If String.IsNullOrEmpty(msTempFolder) = True Then msTempFolder = Globals.CreateATempFolder(False)

                ' Only the Open verb checks out an editable document, falling back to a plain
                ' fetch if the checkout throws. The mailing verbs always fetch a copy.
                If sVerb = "Open" And oDoc.IsReadOnly = False Then

                    Try
                        sDocName = IManageHandler.CheckoutDocument(sIMDocID, msTempFolder)
                    Catch
                        Try
                            sDocName = IManageHandler.GetIMDocument(sIMDocID, msTempFolder)
                        Catch
                            sDocName = ""
                        End Try
                    End Try
                Else
                    Try
                        sDocName = IManageHandler.GetIMDocument(sIMDocID, msTempFolder)
                    Catch
                        sDocName = ""
                    End Try
                End If
                ' FilePath is overwritten with the fetched path. When both fetches failed it
                ' becomes "", which makes the check below abort the batch.
                oDoc.FilePath = sDocName
            End If

            ' Check the document came from the imanage server.
            sPath = ""
            Try
                sPath = oDoc.FilePath
            Catch ex As Exception
                sAllPaths = ""
                Return False
            End Try
            If sPath = "" Then
                sAllPaths = ""
                Return False
            End If

            ' Work out the name of the document in the temp folder.
            Dim sFullDocName As String = ""
            Try
                ' LastIndexOf returns -1 for a path with no backslash, so the whole path becomes
                ' the name. A path that ends in a backslash leaves "" and aborts the batch.
                sFullDocName = sPath.Substring(sPath.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sFullDocName = "" Then
                sAllPaths = ""
                Return False
            End If

            sFileExtension = ""
            Try
                sFileExtension = sFullDocName.Substring(sFullDocName.LastIndexOf(".") + 1).ToUpper
            Catch
            End Try

            ' DocumentName is used only when the global setting asks for it and this document
            ' actually has one. Otherwise the stored file name is adapted instead.
            If String.IsNullOrEmpty(oDoc.DocumentName) = True Then
                bUseDocNameLoadedDoc = False
            Else
                bUseDocNameLoadedDoc = bUseDocName
            End If
            ' Example with UseDocumentName on: DocumentName "Lease", TrackReference 57 and stored
            ' file "x.docx" give the MakeFilePathEvenSafer form of "Lease" followed by "_57.DOCX"
            ' when track references are kept. When they are not kept, the "_57" part is omitted.
            ' The extension is taken from the stored file and upper-cased.
            If bUseDocNameLoadedDoc = True Then
                sFullDocName = Globals.MakeFilePathEvenSafer(oDoc.DocumentName)
                If bUseTrackRefInEmails = True Then
                    sFullDocName = sFullDocName & "_" & oDoc.TrackReference.ToString
                End If
                If sFileExtension <> "" Then
                    sFullDocName = sFullDocName & "." & sFileExtension
                End If

            Else
                ' Example with track references off: a stored name "Lease_57.docx" for
                ' TrackReference 57 becomes "Lease.DOCX". "Lease_v2.docx" keeps its full name, and
                ' so does "Lease_58.docx" for TrackReference 57.
                If bUseTrackRefInEmails = False Then
                    If sFullDocName.LastIndexOf("_") <> -1 Then
                        Dim nLastIndex As Integer = -1
                        Try
                            ' The "_" suffix is dropped only when everything after the last
                            ' underscore, extension excluded, converts to an Integer equal to
                            ' TrackReference. Text that does not convert leaves -1, and the name is kept whole.
                            nLastIndex = CType(Path.GetFileNameWithoutExtension(sFullDocName).Substring(Path.GetFileNameWithoutExtension(sFullDocName).LastIndexOf("_") + 1), Integer)
                        Catch
                        End Try
                        If nLastIndex = oDoc.TrackReference Then
                            sFullDocName = Path.GetFileNameWithoutExtension(sFullDocName)
                            sFullDocName = sFullDocName.Substring(0, sFullDocName.LastIndexOf("_"))

                            If sFileExtension <> "" Then
                                sFullDocName = sFullDocName & "." & sFileExtension
                            End If
                        End If
                    End If
                End If
            End If

            ' This pass only clears leftovers from earlier runs under the same computed name. The
            ' " (n)" variants assigned in the third pass are deleted there, just before each copy
            ' is made.
            If String.IsNullOrEmpty(msTempFolder) = True Then msTempFolder = Globals.CreateATempFolder(False)
            If NetworkSecurity.FileExists(msTempFolder & "\" & sFullDocName) = True Then
                NetworkSecurity.DeleteFileHard(msTempFolder & "\" & sFullDocName)
            End If
        Next

        ' Ask whether track changes should be included when word documents are converted to PDF.
        Dim sPDFPassword As String = String.Empty
        If oDox.Count > 0 Then
            Dim bHasWordDocument As Boolean = False
            ' A Word file is recognised by a .doc or .docx extension on the resolved FilePath, in
            ' any letter case. Only when the batch holds one is the track-changes preference read
            ' or asked for.
            For Each oCheckDoc As NSDocItem In oDox
                Try
                    Select Case System.IO.Path.GetExtension(oCheckDoc.FilePath).ToLower
                        Case ".doc", ".docx"
                            bHasWordDocument = True
                    End Select
                Catch ex As Exception
                End Try
            Next

            ' The password is read once for the whole batch from the shared field set by
            ' DocumentHandler. An empty value means the PDFs are listed without one being applied.
            If sVerb = "EmailEncryptedPDF" Then
                sPDFPassword = msPDFPassword
            End If

            If bHasWordDocument = True Then
                ' This loads the stored user preference. When prompting is on, for the three PDF
                ' email verbs, the dialog answer below replaces bIncludeTrackChanges.
                PDFMustIncludeTrackChanges(bIncludeTrackChanges, bPrompt)
                ' With prompting off the selector is "", so no case matches and the stored
                ' preference stands. Verbs outside the three PDF-producing email verbs are never
                ' prompted, and they do not use the value.
                Select Case If(bPrompt, sVerb, String.Empty)
                    Case "EmailPDF", "EmailBoth", "EmailEncryptedPDF"
                        Dim oOptions As List(Of String)
                        Dim bRemember As Boolean = False
                        oOptions = New List(Of String)
                        oOptions.Add(ResCode.GetResourceString("IncludeTrackChangesYes"))
                        oOptions.Add(ResCode.GetResourceString("IncludeTrackChangesNo"))
                        oOptions.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                        Dim nResult As Integer
                        Dim bOption As Boolean = False
                        ' The code treats a result of 1 as the include option and 3 as cancel; any
                        ' other value counts as exclude.
                        nResult = Globals.ShowMessageWithOptions(OwnerWindow, ResCode.GetResourceString("IncludeTrackChanges"), ResCode.GetResourceString("IncludeTrackChangesHeader"), MessageDialog.IconType.Question, oOptions, Nothing, 2, False, True, bOption, bRemember, True)
                        ' Cancelling drops the whole batch. At this point only stale copies have
                        ' been deleted; nothing has been copied or converted yet.
                        If nResult = 3 Then
                            sAllPaths = ""
                            Return False
                        End If
                        ' Ticking remember stores the answer in EmailPDFWithTrackChanges and turns
                        ' prompting off through EmailPDFWithTrackChangesPrompt. These are the same
                        ' keys that PDFMustIncludeTrackChanges reads on the next run.
                        If bRemember = True Then
                            If nResult = 1 Then
                                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChanges", "True")
                                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChangesPrompt", "False")
                            Else
                                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChanges", "False")
                                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChangesPrompt", "False")
                            End If
                        End If
                        If nResult = 1 Then
                            bIncludeTrackChanges = True
                        Else
                            bIncludeTrackChanges = False
                        End If
                End Select
            End If
        End If

        ' Now loop the documents requested
        For Each oDoc As NSDocItem In oDox

            ' Get the full path of the document.
            sPath = ""
            ' The third pass repeats the path and name checks, so a document whose FilePath became
            ' unreadable or empty still aborts the whole batch.
            Try
                sPath = oDoc.FilePath
            Catch ex As Exception
                sAllPaths = ""
                Return False
            End Try
            If sPath = "" Then
                sAllPaths = ""
                Return False
            End If

            ' Work out the path of the document and copy it to the temp folder.
            Dim sFullDocName As String = ""
            Try
                sFullDocName = sPath.Substring(sPath.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sFullDocName = "" Then
                sAllPaths = ""
                Return False
            End If

            sFileExtension = ""
            Try
                sFileExtension = sFullDocName.Substring(sFullDocName.LastIndexOf(".") + 1).ToUpper
            Catch
            End Try

            ' The naming below matches the second pass, with one addition. When track references
            ' are left out, a repeated base name gets " (n)" from dictDocumentName, so two
            ' attachments cannot overwrite each other in msTempFolder.
            If String.IsNullOrEmpty(oDoc.DocumentName) = True Then
                bUseDocNameLoadedDoc = False
            Else
                bUseDocNameLoadedDoc = bUseDocName
            End If
            If bUseDocNameLoadedDoc = True Then
                sFullDocName = Globals.MakeFilePathEvenSafer(oDoc.DocumentName)
                If bUseTrackRefInEmails = True Then
                    sFullDocName = sFullDocName & "_" & oDoc.TrackReference.ToString
                Else
                    ' Need to check if the filename is in the dictionary.
                    If dictDocumentName.ContainsKey(oDoc.DocumentName) = True Then
                        ' Filename exists find latest entry and increase.
                        Dim oDD As DocDuplicator = dictDocumentName(oDoc.DocumentName)
                        ' Example: three documents whose DocumentName is "Memo" give the
                        ' MakeFilePathEvenSafer form of "Memo" for the first. The second and third
                        ' get " (k)" and " (k+1)" appended, where k is one more than the counter a
                        ' new DocDuplicator starts with.
                        oDD.LastIndex += 1
                        sFullDocName = Globals.MakeFilePathEvenSafer(oDoc.DocumentName) & " (" & oDD.LastIndex.ToString & ")"
                    Else
                        ' Filename not found so add to the dictionary.
                        Dim oDD As New DocDuplicator
                        ' The key is the raw DocumentName, compared without regard to case.
                        dictDocumentName.Add(oDoc.DocumentName, oDD)
                        sFullDocName = Globals.MakeFilePathEvenSafer(oDoc.DocumentName)
                    End If
                End If
                If sFileExtension <> "" Then
                    sFullDocName = sFullDocName & "." & sFileExtension
                End If

            Else
                If bUseTrackRefInEmails = False Then
                    If sFullDocName.LastIndexOf("_") <> -1 Then
                        Dim nLastIndex As Integer = -1
                        Try
                            nLastIndex = CType(Path.GetFileNameWithoutExtension(sFullDocName).Substring(Path.GetFileNameWithoutExtension(sFullDocName).LastIndexOf("_") + 1), Integer)
                        Catch
                        End Try
                        ' Here the dictionary key is the name after the "_<TrackReference>" suffix
                        ' is removed. So "Memo_5.docx" and "Memo_9.docx", with TrackReferences 5
                        ' and 9, both reduce to "Memo" and the second one gets " (n)". Names whose
                        ' suffix does not match keep their full name and are not counted.
                        If nLastIndex = oDoc.TrackReference Then
                            sFullDocName = Path.GetFileNameWithoutExtension(sFullDocName)
                            sFullDocName = sFullDocName.Substring(0, sFullDocName.LastIndexOf("_"))

                            ' Need to check if the filename is in the dictionary.
                            If dictDocumentName.ContainsKey(sFullDocName) = True Then
                                ' Filename exists find latest entry and increase.
                                Dim oDD As DocDuplicator = dictDocumentName(sFullDocName)
                                oDD.LastIndex += 1
                                sFullDocName = sFullDocName & " (" & oDD.LastIndex.ToString & ")"
                            Else
                                ' Filename not found so add to the dictionary.
                                Dim oDD As New DocDuplicator
                                dictDocumentName.Add(sFullDocName, oDD)
                            End If

                            If sFileExtension <> "" Then
                                sFullDocName = sFullDocName & "." & sFileExtension
                            End If
                        End If
                    End If
                End If
            End If

            ' From here a failure affects only this document: it is left out of sAllPaths and the
            ' loop goes on. The checks above it, and a PDF password that cannot be applied, abort
            ' the whole list instead.
            Try
                ' Any file already in msTempFolder under the final name is deleted first, so
                ' FileCopy writes a fresh copy.
                If String.IsNullOrEmpty(msTempFolder) = True Then msTempFolder = Globals.CreateATempFolder(False)
                If NetworkSecurity.FileExists(msTempFolder & "\" & sFullDocName) = True Then
                    NetworkSecurity.DeleteFileHard(msTempFolder & "\" & sFullDocName)
                End If

                ' Copy the file to the temp folder and convert it to PDF if required.
                If sVerb = "EmailPDF" Then
                    ' Email as PDF.
                    NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)

                    ' ConvertToPDF receives the copy under its final name, so the PDF's name
                    ' follows the attachment naming above. The path that ConvertToPDF returns is
                    ' the one listed.
                    sPath = msTempFolder & "\" & sFullDocName
                    sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, bIncludeTrackChanges)

                    ' Paths are joined with vbCrLf and have no trailing separator;
                    ' DocumentPrepareList relies on this when it splits the text.
                    If sAllPaths <> "" Then
                        sAllPaths &= vbCrLf
                    End If
                    sAllPaths &= sPath

                ElseIf sVerb = "EmailEncryptedPDF" Then
                    ' Email as PDF.
                    NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)

                    sPath = msTempFolder & "\" & sFullDocName

                    Dim bIncludeTC As Boolean = False
                    Dim bIsPDF As Boolean = False
                    Try
                        ' PDFs are listed unconverted. Word files are converted with the batch's
                        ' track-changes choice, and every other type is converted with track
                        ' changes off.
                        Select Case System.IO.Path.GetExtension(sPath).ToLower
                            Case ".doc", ".docx"
                                bIncludeTC = True
                            Case ".pdf"
                                bIsPDF = True
                        End Select
                    Catch ex As Exception

                    End Try
                    If bIsPDF = False Then
                        If bIncludeTC = True Then
                            sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, bIncludeTrackChanges)
                        Else
                            sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, False)
                        End If
                    End If

                    If String.IsNullOrEmpty(sPath) = False Then
                        Try
                            ' When the converted file is missing or the password is empty, the
                            ' path is still listed as it stands.
                            If File.Exists(sPath) AndAlso String.IsNullOrEmpty(sPDFPassword) = False Then
                                Try
                                    LanneVan.Pose.SetPDFPassword(sPath, sPDFPassword)
                                Catch ex As Exception
                                    Application.LogHandledError(ex)
                                    Dim oPWL As List(Of String) = New List(Of String)
                                    oPWL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    Globals.ShowMessage(OwnerWindow, "The system was unable to apply the password to the PDF.", "Cannot Email Encrypted PDF", MessageDialog.IconType.Exclamation, oPWL, Nothing, 1)
                                    sAllPaths = ""
                                    Return False
                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    If sAllPaths <> "" Then
                        sAllPaths &= vbCrLf
                    End If
                    sAllPaths &= sPath

                ElseIf sVerb = "EmailBoth" Then
                    ' Email both PDF & original.
                    NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)

                    sPath = msTempFolder & "\" & sFullDocName

                    ' The copied original is listed before ConvertToPDF runs, so a conversion that
                    ' throws still leaves the original in the list.
                    If sAllPaths <> "" Then
                        sAllPaths &= vbCrLf
                    End If
                    sAllPaths &= sPath

                    sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, bIncludeTrackChanges)

                    ' A second entry is added only when ConvertToPDF returns a path other than the
                    ' copy, so the same file is never listed twice.
                    If sPath <> (msTempFolder & "\" & sFullDocName) Then

                        If sAllPaths <> "" Then
                            sAllPaths &= vbCrLf
                        End If
                        sAllPaths &= sPath

                    End If

                Else
                    ' Email original.
                    Try
                        ' Check to see if the file exists in temp path.
                        If NetworkSecurity.FileExists(msTempFolder & "\" & sFullDocName) = True Then
                            ' The other verbs list the copied original unchanged. This delete
                            ' repeats the one above, and the inner Catch skips only the current
                            ' document.
                            NetworkSecurity.DeleteFileHard(msTempFolder & "\" & sFullDocName)
                        End If
                        NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)
                        sPath = msTempFolder & "\" & sFullDocName

                        If sAllPaths <> "" Then
                            sAllPaths &= vbCrLf
                        End If
                        sAllPaths &= sPath

                    Catch ex As Exception
                        ' Continue with next office document
                    End Try
                End If
            Catch
                ' Continue with next office document
            End Try
        Next
        ' True only means the batch was not aborted. sAllPaths may still hold fewer paths than
        ' there were documents, or none at all.
        Return True
    End Function

    ''' <summary>
    ''' Carry out the requested action on the documents
    ''' </summary>
    Private Sub DocumentHandler(sVerb As String, oOwner As Window)
        ' Branches on the verb. PrintAsPDF and verbs starting with ConvertToPDF are handled and
        ' return early; verbs starting with Email build one template email; Open launches through
        ' Globals.LaunchDocument; any other verb goes to the shell for each document. In the Open
        ' and shell branches, the first document that cannot be resolved or launched ends the run
        ' after its message.
        Dim ds As System.Data.DataSet = Nothing
        KillMyTimers(True)
        If oOwner Is Nothing Then
            oOwner = Globals.oMainWindow
        End If

        Dim oDox As List(Of NSDocItem) = Nothing
        oDox = Me.Documents
        ' Clearing the field makes this run the owner of the list. Later calls to
        ' PrepareDocsForMailing or to this handler see Nothing until a caller assigns Documents
        ' again.
        Me.Documents = Nothing

        Dim sStatusText As String = String.Empty

        If sVerb = "PrintAsPDF" Then
            Try
                'first loop to check whether or not the filepath is known, and if not retrieve it
                For Each doc As NSDocItem In oDox
                    Dim sPath As String = "" ' Full path of the document.
                    Dim sFullDocName As String = "" ' Full name of the document.
                    Dim sFileExtension As String = "" ' Extension of the filename as uppercase.

                    If doc.TrackReference <> 0 Then
                        DocumentListItem.LogAccess(doc.TrackReference, "Print Document As PDF")
                    End If

                    ' Check the document came from the imanage server.

                    Try
                        ' This branch reads FilePath directly instead of calling GetDocument. An
                        ' unreadable or empty path ends the whole run, leaving any later documents
                        ' unprinted.
                        sPath = doc.FilePath
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    If sPath = "" Then Exit Sub
                    ' Work out the path of the document and copy it to the temp folder.
                    Try
                        sFullDocName = sPath.Substring(sPath.LastIndexOf("\") + 1)
                    Catch ex As Exception
                    End Try
                    If sFullDocName = "" Then Exit Sub

                    Try
                        sFileExtension = sFullDocName.Substring(sFullDocName.LastIndexOf(".") + 1).ToUpper
                    Catch
                    End Try
                    ' Example: DocumentName "Bill", TrackReference 42 and stored file "a.docx"
                    ' give the MakeFilePathEvenSafer form of "Bill" followed by "_42.DOCX". The
                    ' track reference is kept in this branch whatever the email settings say.
                    sFullDocName = Globals.MakeFilePathEvenSafer(doc.DocumentName) & "_" & doc.TrackReference.ToString & "." & sFileExtension


                    Try
                        'create the temp path and copy the document to it & convert to pdf
                        msTempFolder = Globals.CreateATempFolder(False)
                        If NetworkSecurity.FileExists(msTempFolder & "\" & sFullDocName) = True Then
                            NetworkSecurity.DeleteFileHard(msTempFolder & "\" & sFullDocName)
                        End If
                        ' With UseAzureBlobStorage set, the copy is taken by TrackReference and
                        ' Version instead of from FilePath, so the printed file is that stored
                        ' version.
                        If Globals.UseAzureBlobStorage = False Then
                            NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)
                        Else
                            NetworkSecurity.FileCopy(doc.TrackReference, doc.Version, msTempFolder & "\" & sFullDocName)
                        End If

                        sPath = msTempFolder & "\" & sFullDocName

                        Dim oL As List(Of String) = New List(Of String)
                        oL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ' nStep records how far the work got (0 for the existence check, 1 for
                        ' conversion, 2 for printing), so each Catch can show the message that
                        ' matches the step that failed.
                        Dim nStep As Integer

                        Try
                            nStep = 0
                            If System.IO.File.Exists(sPath) = True Then
                                Try
                                    nStep = 1
                                    ' Conversion here is done without track changes, regardless of
                                    ' the email preference.
                                    sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, False)
                                    If System.IO.File.Exists(sPath) = False Then
                                        Dim sMsg As String = "The system was unable to convert the file you tried to Print to PDF"
                                        Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                    Else
                                        nStep = 2
                                        Dim oPDF As System.Diagnostics.Process = Nothing
                                        Try
                                            ' With UseShellExecute and the "print" verb, the PDF
                                            ' goes to whichever program the system associates with
                                            ' printing PDFs. WaitForExit in the Finally block
                                            ' holds this loop until that process ends, so
                                            ' documents print one after another.
                                            oPDF = New System.Diagnostics.Process
                                            With oPDF
                                                .StartInfo.FileName = sPath
                                                .StartInfo.Verb = "print" 'This allows us to print the document directly

                                                .StartInfo.UseShellExecute = True
                                                .StartInfo.RedirectStandardOutput = False
                                                .Start()
                                            End With
                                        Catch ex As Exception
                                            Dim sMsg As String = "The system was unable to Print the PDF." & vbCrLf & vbCrLf & "You may need to repair or re-install the software you use" & vbCrLf & "for reading PDF documents."
                                            Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                        Finally
                                            If oPDF Is Nothing = False Then
                                                Try : oPDF.WaitForExit() : Catch : End Try
                                                Try : oPDF.Dispose() : Catch : End Try
                                            End If
                                        End Try
                                    End If
                                Catch ex As Exception
                                    Select Case nStep
                                        Case 1
                                            Dim sMsg As String = "The system was unable to convert the file you tried to Print to PDF"
                                            Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                        Case 2
                                            Dim sMsg As String = "The system was unable to Print the PDF." & vbCrLf & vbCrLf & "You may need to repair or re-install the software you use" & vbCrLf & "for reading PDF documents."
                                            Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                    End Select
                                End Try
                            Else
                                Dim sMsg As String = "The system was unable to find the file you tried to Print"
                                Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                            End If
                        Catch ex As Exception
                            Select Case nStep
                                Case 0
                                    Dim sMsg As String = "The system was unable to find the file you tried to Print"
                                    Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                Case 1
                                    Dim sMsg As String = "The system was unable to convert the file you tried to Print to PDF"
                                    Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                                Case 2
                                    Dim sMsg As String = "The system was unable to Print the PDF." & vbCrLf & vbCrLf & "You may need to repair or re-install the software you use" & vbCrLf & "for reading PDF documents."
                                    Globals.ShowMessage(OwnerWindow, sMsg, "Cannot Print as PDF", MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                            End Select
                        End Try
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try

                Next
                Exit Sub
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If

        ' IndexOf returns 0 only when the text occurs at the very start, so any verb beginning
        ' with "ConvertToPDF" takes this branch.
        If sVerb.IndexOf("ConvertToPDF") = 0 Then
            Try
                'first loop to check whether or not the filepath is known, and if not retrieve it
                If oDox Is Nothing = False Then
                    For Each doc As NSDocItem In oDox
                        Dim sPath As String = "" ' Full path of the document.
                        Dim sFullDocName As String = "" ' Full name of the document.
                        Dim sFileExtension As String = "" ' Extension of the filename as uppercase.

                        If doc.TrackReference <> 0 Then
                            DocumentListItem.LogAccess(doc.TrackReference, "Convert Document To PDF")
                        End If
                        ' Check the document came from the imanage server.
                        Try
                            sPath = doc.FilePath
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        If sPath = "" Then Exit Sub
                        ' Work out the path of the document and copy it to the temp folder.
                        Try
                            sFullDocName = sPath.Substring(sPath.LastIndexOf("\") + 1)
                        Catch ex As Exception
                        End Try
                        If sFullDocName = "" Then Exit Sub

                        Try
                            sFileExtension = sFullDocName.Substring(sFullDocName.LastIndexOf(".") + 1).ToUpper
                        Catch
                        End Try
                        sFullDocName = Globals.MakeFilePathEvenSafer(doc.DocumentName) & "_" & doc.TrackReference.ToString & "." & sFileExtension

                        Try
                            'create the temp path and copy the document to it & convert to pdf
                            msTempFolder = Globals.CreateATempFolder(False)
                            If NetworkSecurity.FileExists(msTempFolder & "\" & sFullDocName) = True Then
                                NetworkSecurity.DeleteFileHard(msTempFolder & "\" & sFullDocName)
                            End If
                            ' The store copy by TrackReference and Version is used only for
                            ' tracked documents. Untracked ones are copied from FilePath even when
                            ' blob storage is on.
                            If Globals.UseAzureBlobStorage = True And doc.TrackReference <> 0 Then
                                'attempt to copy the version of the file rather than the pointer to the file in the data store as this may have changed
                                NetworkSecurity.FileCopy(doc.TrackReference, doc.Version, msTempFolder & "\" & sFullDocName)
                            Else
                                NetworkSecurity.FileCopy(sPath, msTempFolder & "\" & sFullDocName)
                            End If
                            sPath = msTempFolder & "\" & sFullDocName

                            sPath = DocumentListItem.ConvertToPDF(sPath, msTempFolder, sFileExtension, False)

                            'open
                            With New System.Diagnostics.Process
                                ' The shell opens the PDF in its associated viewer. The Process
                                ' object is disposed at once without waiting, and a failure is
                                ' logged before the loop moves on to the next document.
                                .StartInfo.FileName = sPath
                                .StartInfo.UseShellExecute = True
                                .StartInfo.Verb = "open"
                                .Start()
                                .Dispose()
                            End With

                        Catch ex As Exception
                            Application.LogHandledError(ex)
                        End Try
                    Next
                End If
                Exit Sub
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If

        ' All four email verbs start with "Email" and share this branch. EmailEncryptedPDF shows
        ' the password dialog first.
        If sVerb.IndexOf("Email") = 0 Then

            msPDFPassword = String.Empty
            If sVerb = "EmailEncryptedPDF" Then
                Dim oPDFPW As PDFPassword = Nothing
                Try
                    oPDFPW = New PDFPassword()
                    If OwnerWindow Is Nothing = False Then
                        oPDFPW.Owner = OwnerWindow
                    Else
                        oPDFPW.Owner = CType(Globals.oMainWindow, Window)
                    End If
                    ' ShowDialog blocks until the dialog closes. If creating or showing it throws,
                    ' the empty Catch leaves msPDFPassword empty and the email run continues.
                    oPDFPW.ShowDialog()
                    ' Cancelling the dialog ends the run without emailing.
                    If oPDFPW.Cancelled = False Then
                        msPDFPassword = oPDFPW.Password
                    Else
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
            End If

            Try
                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Document Email Handling", Nothing)
            Catch
            End Try

            'delete any temp stuff left in the folder this may be left-over from an upload
            Try
                ' SharedGetDocument places blob-storage copies in MoveActionTemp, so emptying it
                ' before the documents are fetched again removes copies left by earlier actions.
                Globals.ClearFolder(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), False)
            Catch
            End Try

            'first loop to check whether or not the filepath is known, and if not retrieve it
            For Each doc As NSDocItem In oDox
                If doc.TrackReference <> 0 Then
                    DocumentListItem.LogAccess(doc.TrackReference, "Email Document")
                End If
                ' This is the same first pass as in PrepareDocsForMailing. The resolved paths are
                ' written back into the NSDocItem objects that are later handed to
                ' OLPrepareTemplateEmail.
                doc.FilePath = Me.GetDocument(doc, True, sStatusText)
            Next

            Try
                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Retrieved Documents", Nothing)
            Catch
            End Try

            Dim sMatterCode As String = ""
            If String.IsNullOrEmpty(Me.MatterCode) = True Then
                ' Clearing MatterCode after it is read stops a later run of this processor from
                ' reusing the matter chosen for this email.
                sMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            Else
                sMatterCode = Me.MatterCode
            End If
            Me.MatterCode = String.Empty

            ' The site PREFIX is passed, together with the matter code, to the GetSubjectLine
            ' lookup below.
            Dim sPrefix As String = DBCode.moKHD.GetSAMValue("Site", "PREFIX")

            ' GetPrivateProfileString fills a fixed 256-character buffer and returns how many
            ' characters it copied, so Substring(0, count) trims the space padding. For example, a
            ' setting of "1" returns 1 and leaves the text "1".
            Dim sSetSubject As String = Space(256)
            Dim nLenSetSubject As Integer = 256
            ' The first emails.ini tried is the one beside the console ini, found by replacing
            ' "console.ini" in EvlavelConsole. The executable folder's emails.ini is the fallback,
            ' and it is read with a default of "0".
            Dim numChars2 As Integer = Globals.GetPrivateProfileString("EmailSettings", "SetSubject", "", sSetSubject, nLenSetSubject, Replace(DBCode.moKHD.EvlavelConsole, "console.ini", "emails.ini"))
            Try
                sSetSubject = sSetSubject.Substring(0, numChars2)
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sSetSubject) = True Then sSetSubject = ""
            If sSetSubject = "" Then

                sSetSubject = Space(256)
                nLenSetSubject = 256
                numChars2 = Globals.GetPrivateProfileString("EmailSettings", "SetSubject", "0", sSetSubject, nLenSetSubject, DBCode.moKHD.EvlavelExePath & "\emails.ini")
                Try
                    sSetSubject = sSetSubject.Substring(0, numChars2)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sSetSubject) = True Then sSetSubject = ""
            End If

            Dim sSubject As String
            ' Only a SetSubject of "1" enables a configured subject; any other value, including
            ' the "0" default, leaves the subject empty. SubjectLine is read from the same two
            ' files, in the same order.
            If sSetSubject = "1" Then
                sSubject = Space(256)
                nLenSetSubject = 256
                numChars2 = Globals.GetPrivateProfileString("EmailSettings", "SubjectLine", "", sSubject, nLenSetSubject, Replace(DBCode.moKHD.EvlavelConsole, "console.ini", "emails.ini"))
                Try
                    sSubject = sSubject.Substring(0, numChars2)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sSubject) = True Then sSubject = ""
                If sSubject = "" Then

                    sSubject = Space(256)
                    nLenSetSubject = 256
                    numChars2 = Globals.GetPrivateProfileString("EmailSettings", "SubjectLine", "", sSubject, nLenSetSubject, DBCode.moKHD.EvlavelExePath & "\emails.ini")
                    Try
                        sSubject = sSubject.Substring(0, numChars2)
                    Catch ex As Exception
                    End Try
                    If String.IsNullOrEmpty(sSubject) = True Then sSubject = ""

                End If
            Else
                sSubject = ""
            End If

            ' The configured SubjectLine is sent to GetSubjectLine along with the matter code and
            ' prefix. The first row's SubjectLine replaces it; a missing row, or a value that will
            ' not convert, keeps the configured text.
            If sSubject <> "" Then
                'get the values from the table for matter code /  default subject & override if it is set
                'construct the email subject
                ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetSubjectLine", sMatterCode, sPrefix, sSubject)
                If ds Is Nothing = False Then
                    If ds.Tables Is Nothing = False AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows Is Nothing = False AndAlso ds.Tables(0).Rows.Count > 0 Then
                        Try
                            sSubject = CType(ds.Tables(0).Rows(0)("SubjectLine"), String)
                        Catch
                        End Try
                    End If
                    ds.Dispose()
                    ds = Nothing
                End If
            End If
            ' Line breaks are flattened so the subject stays on one line: "A" & vbCrLf & "B"
            ' becomes "A B", while a lone CR or LF is simply removed, so "A" & vbLf & "B" becomes
            ' "AB".
            sSubject = sSubject.Replace(vbCrLf, " ").Replace(vbCr, "").Replace(vbLf, "")

            ' The override is appended after a space even when the subject is empty, so an empty
            ' configured subject with OverrideSubject "Draft" gives " Draft".
            If Me.OverrideSubject <> "" Then
                sSubject &= " " & OverrideSubject
            End If

            Try
                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Preparing Template Email", Nothing)
            Catch
            End Try

            ' The resolved documents, verb and matter code go to MailOut.OLPrepareTemplateEmail,
            ' which builds the email. This branch does nothing further apart from logging.
            MailOut.OLPrepareTemplateEmail(OverrideSendTo, "", "", sSubject, OverrideBody, MailOut.MailPriority.Normal, 0, sMatterCode, "EMI", oDox, sVerb, False)

            Try
                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Document Email Prepared", Nothing)
            Catch
            End Try

        ElseIf sVerb = "Open" Then

            'delete any temp stuff left in the folder this may be left-over from an upload
            Try
                Globals.ClearFolder(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), False)
            Catch
            End Try

            For Each doc As NSDocItem In oDox
                If doc.TrackReference <> 0 Then
                    DocumentListItem.LogAccess(doc.TrackReference, "Open Document")
                End If
                sStatusText = String.Empty
                ' A document missing a MatterCode inherits this processor's before it is fetched,
                ' so SharedGetDocument checks that matter against IManageHandler.
                If String.IsNullOrEmpty(doc.MatterCode) = True AndAlso String.IsNullOrEmpty(Me.MatterCode) = False Then
                    'fill in the missing matter code
                    doc.MatterCode = Me.MatterCode
                End If

                ' bForPreview False lets an editable IManageHandler document be checked out. A
                ' non-empty sStatusText means the lookup already failed, and that text is what the
                ' user sees.
                Dim sSourceFile As String = Me.GetDocument(doc, False, sStatusText)
                Dim bStop As Boolean = False
                Dim sErr As String = ""

                If String.IsNullOrEmpty(sStatusText) = False Then
                    bStop = False
                Else
                    Try
                        sStatusText = String.Empty
                        ' bStop is True only when the source file exists. When it does not, this
                        ' FileExists overload fills sStatusText with the reason.
                        bStop = NetworkSecurity.FileExists(sSourceFile, sStatusText)
                    Catch
                    End Try
                End If
                Dim oProcess As Process = Nothing
                If bStop = True Then
                    Try
                        If String.IsNullOrEmpty(Me.msTempFolder) = True Then Me.msTempFolder = Globals.CreateATempFolder(False)

                        ' LaunchDocument receives the matter, track reference and version
                        ' alongside the path, plus the owner window resolved at the top of this
                        ' method.
                        Globals.LaunchDocument(sSourceFile, doc.MatterCode, doc.TrackReference, doc.Version, oOwner, True, True)
                    Catch ex As Exception
                        bStop = False
                        If oProcess Is Nothing = False Then
                            Try : oProcess.Dispose() : Catch : End Try
                        End If
                        sErr = ex.ToString & vbCrLf & vbCrLf & ex.Message
                    End Try
                End If
                If bStop = False Then
                    ' Documents with an IMDocID get no message here, but the run still ends at the
                    ' first failure.
                    If String.IsNullOrEmpty(doc.IMDocID) = True Then
                        Dim oL As List(Of String) = New List(Of String)
                        oL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        If String.IsNullOrEmpty(sStatusText) = True Then
                            ' When no status text was produced, the message is built from the last
                            ' database error code and text held by DBCode.
                            sStatusText = ResCode.GetResourceString("CannotOpenFile", DBCode.mnLastErrorCode.ToString, DBCode.msLastError)
                        End If
                        If String.IsNullOrEmpty(sErr) = False Then
                            sStatusText &= vbCrLf & vbCrLf & sErr
                        End If
                        Dim nRes As Integer = Globals.ShowMessage(Me.OwnerWindow, sStatusText, ResCode.GetResourceString("CannotOpenFileHeader"), MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                    End If

                    Exit Sub
                End If
            Next
        Else
            'delete any temp stuff left in the folder this may be left-over from an upload
            Try
                Globals.ClearFolder(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), False)
            Catch
            End Try

            For Each doc As NSDocItem In oDox
                If doc.TrackReference <> 0 Then
                    DocumentListItem.LogAccess(doc.TrackReference, "Launch Document (default action / open)")
                End If

                sStatusText = String.Empty
                ' Unlike Open, this branch fetches with bForPreview True, so IManageHandler
                ' documents are not checked out. The MatterCode fill-in below happens after the
                ' fetch here.
                Dim sSourceFile As String = Me.GetDocument(doc, True, sStatusText)

                Dim bStop As Boolean = False
                Dim sErr As String = ""
                If String.IsNullOrEmpty(doc.MatterCode) = True AndAlso String.IsNullOrEmpty(Me.MatterCode) = False Then
                    'fill in the missing matter code
                    doc.MatterCode = Me.MatterCode
                End If
                If String.IsNullOrEmpty(sStatusText) = False Then
                    bStop = False
                Else
                    Try
                        bStop = NetworkSecurity.FileExists(sSourceFile, sStatusText)
                    Catch
                    End Try
                End If
                Dim oProcess As Process = Nothing
                If bStop = True Then
                    Dim sExt As String
                    Try
                        sExt = GetDocumentExtension(sSourceFile)
                        ' MSG and OFT files, matched by upper-case extension, are opened as mail
                        ' items so the two named properties can be set on them. Every other file
                        ' is handed to the shell with the verb itself, for example "Print".
                        If sExt <> "MSG" And sExt <> "OFT" Then
                            oProcess = New Process
                            With oProcess
                                .StartInfo.FileName = sSourceFile
                                .StartInfo.Verb = sVerb
                                .StartInfo.UseShellExecute = True
                                .StartInfo.RedirectStandardOutput = False
                                .Start()
                            End With
                            ' The Process object is disposed straight after Start without waiting,
                            ' so the launched program carries on independently.
                            oProcess.Dispose()
                        Else
                            'handling for email objects
                            'get outlook if it's available
                            Dim oOutlookApp As Object = Nothing

                            Try
                                ' If this throws, oOutlookApp stays Nothing and the late-bound
                                ' calls below throw inside their own Try blocks. oMailItem then
                                ' stays Nothing, and only the navigation log records that the item
                                ' was not loaded.
                                oOutlookApp = MailOut.StartOutlook(6, True)
                            Catch
                            End Try

                            Try
                                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Got Outlook Application", Nothing)
                            Catch
                            End Try

                            Dim oMailItem As Object = Nothing

                            'try to unblock the file in case it has been downloaded from the net
                            Try
                                ' Resetting the attributes to Normal clears flags such as
                                ' read-only before the item is opened and saved.
                                NetworkSecurity.FileSetAttributes(sSourceFile, System.IO.FileAttributes.Normal)
                            Catch
                            End Try

                            Try
                                Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Show Mail Item", Nothing)
                            Catch
                            End Try

                            'make the mail item from template or open the selected file in outlook
                            Try
                                ' An OFT file creates a new item from the template; an MSG file is
                                ' opened from the Session as a shared item.
                                If sExt = "OFT" Then
                                    oMailItem = oOutlookApp.CreateItemFromTemplate(sSourceFile)
                                Else
                                    oMailItem = oOutlookApp.Session.OpenSharedItem(sSourceFile)
                                End If
                            Catch ex As Exception
                            End Try

                            Try
                                If oMailItem Is Nothing = True Then
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Mail Item not loaded", Nothing)
                                Else
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Mail Item shown", Nothing)
                                End If
                            Catch
                            End Try
                            'make sure the case reference property is set and the tag is set on the item
                            If oMailItem Is Nothing = False Then
                                Try
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Set Mail Item properties and Save mail item", Nothing)
                                Catch
                                End Try
                                ' Both named properties are set and the item is saved. A failure
                                ' in either call, or in Save, throws to the outer Catch, which
                                ' ends the run and shows the error.
                                oMailItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", doc.MatterCode)
                                oMailItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", doc.TrackReference.ToString)
                                oMailItem.Save()
                                Try
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Render Framework after saving mail item", Nothing)
                                Catch
                                End Try
                                Globals.FWDoEvents()

                                Try
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Activate mail item's inspector", Nothing)
                                Catch
                                End Try
                                Dim ins As Object = Nothing
                                Try
                                    ins = oMailItem.GetInspector
                                Catch
                                End Try
                                ' The inspector is activated only when GetInspector returned one.
                                ' BringToFore is still called when it did not, and its failure is
                                ' ignored.
                                If ins Is Nothing = False Then
                                    Try
                                        ins.Activate()
                                        Try
                                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Render Framework after activating inspector", Nothing)
                                        Catch
                                        End Try
                                        Globals.FWDoEvents()

                                    Catch
                                    End Try
                                End If

                                Try
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Try to bring Inspector to the fore", Nothing)
                                Catch
                                End Try
                                Try
                                    MailOut.BringToFore(ins)
                                Catch
                                End Try
                                Try
                                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Brought inspector to the fore", Nothing)
                                Catch
                                End Try

                                If oMailItem Is Nothing = False Then
                                    ' The item and inspector COM references are released
                                    ' explicitly. The two collections around
                                    ' WaitForPendingFinalizers then let any remaining runtime
                                    ' wrappers finish, so this process does not keep the mail
                                    ' application's objects alive.
                                    Try : System.Runtime.InteropServices.Marshal.ReleaseComObject(oMailItem) : Catch : End Try
                                    Try : oMailItem = Nothing : Catch : End Try
                                End If

                                If ins Is Nothing = False Then
                                    Try : System.Runtime.InteropServices.Marshal.ReleaseComObject(ins) : Catch : End Try
                                    Try : ins = Nothing : Catch : End Try
                                End If

                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.Collect()

                            End If
                        End If
                    Catch ex As Exception
                        bStop = False
                        If oProcess Is Nothing = False Then
                            Try : oProcess.Dispose() : Catch : End Try
                        End If
                        sErr = ex.ToString & vbCrLf & vbCrLf & ex.Message
                    End Try
                End If
                If bStop = False Then
                    If String.IsNullOrEmpty(doc.IMDocID) = True Then
                        Dim oL As List(Of String) = New List(Of String)
                        oL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        If String.IsNullOrEmpty(sStatusText) = True Then
                            sStatusText = ResCode.GetResourceString("CannotOpenFile", DBCode.mnLastErrorCode.ToString, DBCode.msLastError)
                        End If
                        If String.IsNullOrEmpty(sErr) = False Then
                            sStatusText &= vbCrLf & vbCrLf & sErr
                        End If
                        Dim nRes As Integer = Globals.ShowMessage(Me.OwnerWindow, sStatusText, ResCode.GetResourceString("CannotOpenFileHeader"), MessageDialog.IconType.Exclamation, oL, Nothing, 1)
                    End If

                    Exit Sub
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' This public sub creates a word document that is the difference 
    ''' between the two other word documents passed in to it.
    ''' It also starts the app to show it.
    ''' </summary>
    ''' <param name="oDoc1"></param>
    ''' <param name="oDoc2"></param>
    ''' <remarks></remarks>
    Public Shared Sub CompareWithWord(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window)

        ' For each document, GetIMDocument fetches it into sTempFolder when IManageHandler is
        ' active and an IMDocID exists. Otherwise the FilePath file name is used and a copy is
        ' placed in sTempFolder: from the store by TrackReference and Version when there is no
        ' IMDocID, or from FilePath when the IManageHandler fetch returned nothing. Any failed
        ' step exits silently without comparing.
        BusyOrNot.SetBusy()

        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            ' A matter rejected by CheckImanageMatter stops the compare before anything is fetched
            ' for that document.
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath1 = "" Then Exit Sub
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                ' sDocPath1 is empty here only when there is no IMDocID, so the copy comes from
                ' the store. Otherwise the IManageHandler fetch returned nothing, and the file at
                ' FilePath is copied instead.
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If
                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then

            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath2 = "" Then Exit Sub
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If

                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2

        ' A new Word instance is created from its COM class and cast to the interop Application.
        ' This method leaves it running and visible for the user.
        Dim aw As Microsoft.Office.Interop.Word.Application = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))), Microsoft.Office.Interop.Word.Application)
        Dim oD1 As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oD2 As Microsoft.Office.Interop.Word.Document = Nothing

        ' The major version is the part of Version before the first dot, so "16.0" gives 16. Below
        ' 14, Word is quit without saving and the user is told the comparison cannot be made.
        If System.Convert.ToInt32(aw.Version.ToString.Split(New Char() {"."c})(0)) < 14 Then
            CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Dim oL As List(Of String) = New List(Of String)
            oL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nRes As Integer = Globals.ShowMessage(m_oME, ResCode.GetResourceString("CannotCompareWordVersion", DBCode.mnLastErrorCode.ToString, DBCode.msLastError), ResCode.GetResourceString("CannotCompareWordVersionHeader"), MessageDialog.IconType.Exclamation, oL, Nothing, 1)
        Else
            ' Open the two word docs
            oD1 = aw.Documents.Open(sOldDocNamePath)
            oD2 = aw.Documents.Open(sNewDocNamePath)

            ' Compare
            Dim oCompareDoc As Microsoft.Office.Interop.Word.Document = CType(aw, Microsoft.Office.Interop.Word._Application).CompareDocuments(oD1, oD2, Microsoft.Office.Interop.Word.WdCompareDestination.wdCompareDestinationNew,
                                Microsoft.Office.Interop.Word.WdGranularity.wdGranularityWordLevel,
                                True, True, True, True, True, True, True, True, True, True, "", True)

            ' With wdCompareDestinationNew the comparison is created as a new document. The two
            ' sources are then closed unsaved, and RemoveEvlavelProperties runs on the comparison
            ' before Word is made visible.
            aw.ActiveWindow.ShowSourceDocuments = Microsoft.Office.Interop.Word.WdShowSourceDocuments.wdShowSourceDocumentsBoth

            ' Close up the word doc's
            CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

            NSDocItem.RemoveEvlavelProperties(oCompareDoc)
            aw.Visible = True
        End If


    End Sub
    ''' <summary>
    ''' Fetches both documents into sTempFolder the same way CompareWithWord does, then runs the
    ''' WorkShareExe tool hidden with /original, /modified and /outfile. It waits through
    ''' WaitForProcessToExit and opens the WDF result with its associated program. It returns
    ''' without comparing when no tool is found or either fetch fails.
    ''' </summary>
    Public Shared Sub CompareWithWorkshare(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window)
        BusyOrNot.SetBusy()
        Dim sExe As String = WorkShareExe()

        If sExe = "" Then Exit Sub

        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath1 = "" Then Exit Sub
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If

                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then

            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath2 = "" Then Exit Sub
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If
                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        'Do Not Convert PDF Formats to Word Perform the Comparison on the PDF instead.
        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2

        ' The output name adds the current time as yyyyMMddHHmmss, fourteen digits, so compares in
        ' different seconds get different files. A leftover file with the same name is deleted
        ' first, and a failed delete abandons the compare.
        Dim sWDFPath As String = sTempFolder & "\WSCompare" & Format(Date.Now, "yyyyMMddHHmmss") & ".WDF"
        Try
            If NetworkSecurity.FileExists(sWDFPath) = True Then
                NetworkSecurity.DeleteFileHard(sWDFPath)
            End If
        Catch
            Exit Sub
        End Try
        Dim processInfo As ProcessStartInfo = New ProcessStartInfo()
        processInfo.FileName = sExe
        processInfo.Arguments = " /original=" & ControlChars.Quote & sOldDocNamePath & ControlChars.Quote & " /modified=" & ControlChars.Quote & sNewDocNamePath & ControlChars.Quote & " /outfile=" & ControlChars.Quote & sWDFPath & ControlChars.Quote
        processInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' UseShellExecute False starts the executable directly with its arguments. Each path is
        ' wrapped in quotes so spaces in folder or file names survive.
        processInfo.UseShellExecute = False
        Dim pp As Process = Nothing
        Try
            pp = Process.Start(processInfo)
        Catch
        End Try
        If pp Is Nothing = False Then
            Try
                WaitForProcessToExit.DoWaitForProcessToExit(pp, m_oME)
            Catch
            End Try
        End If
        ' Close and Dispose also run when Start failed and pp is Nothing; the exceptions that
        ' follow are swallowed by their Catch blocks.
        Try
            pp.Close()
        Catch
        End Try
        Try
            pp.Dispose()
        Catch
        End Try
        pp = Nothing
        ' The result is opened only if the tool actually wrote the file; the shell picks the
        ' program registered for .WDF.
        If NetworkSecurity.FileExists(sWDFPath) = True Then
            processInfo = New ProcessStartInfo()
            processInfo.FileName = sWDFPath
            processInfo.WindowStyle = ProcessWindowStyle.Normal
            processInfo.UseShellExecute = True
            pp = Nothing
            pp = Process.Start(processInfo)
        End If

    End Sub
    ''' <summary>
    ''' Uses the same fetch as the other compares, but the result is an RTF named LTCompare plus the
    ''' time as yyyyMMddHHmmss, written by KHLitera.ChangePro. It is opened only when CompareAndSave
    ''' reports no positive error and the file exists.
    ''' </summary>
    Public Shared Sub CompareWithLitera(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window)

        BusyOrNot.SetBusy()

        ' After its first call, HasLitera answers from the cache. A new ChangePro below still
        ' checks LiteraIsInstalled before comparing.
        If DocumentProcessor.HasLitera = False Then Exit Sub

        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""
        Dim sDocNamePathResult As String

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath1 = "" Then Exit Sub
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If

                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Exit Sub
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Exit Sub
            End Try
            If sDocNamePath2 = "" Then Exit Sub
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Exit Sub

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Exit Sub
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If

                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2
        sDocNamePathResult = sTempFolder & "\LTCompare" & Format(Date.Now, "yyyyMMddHHmmss") & ".RTF"

        Try
            If NetworkSecurity.FileExists(sDocNamePathResult) = True Then
                NetworkSecurity.DeleteFileHard(sDocNamePathResult)
            End If
        Catch
            Exit Sub
        End Try
        Dim objChanges As KHLitera.ChangePro = Nothing

        'try to instantiate the litera class
        Try
            ' ChangePro is disposed on every exit path once it has been created.
            objChanges = New KHLitera.ChangePro
            If objChanges.LiteraIsInstalled = False Then
                Try : objChanges.Dispose() : Catch : End Try
                Try : objChanges = Nothing : Catch : End Try
                Exit Sub
            End If
        Catch ex As Exception
            If objChanges Is Nothing = False Then
                Try : objChanges.Dispose() : Catch : End Try
                Try : objChanges = Nothing : Catch : End Try
            End If
            Exit Sub
        End Try

        Dim nErr As Integer = 0

        Try
            ' CompareAndSave returns the path it wrote, and that returned value is the one checked
            ' and opened. A thrown exception is recorded as error 5, which the positive-code check
            ' treats as a failure.
            sDocNamePathResult = objChanges.CompareAndSave(sOldDocNamePath, sNewDocNamePath, sDocNamePathResult)
            nErr = objChanges.LastErrorCode
        Catch ex As Exception
            nErr = 5
        End Try

        'clean up the class
        If objChanges Is Nothing = False Then
            Try : objChanges.Dispose() : Catch : End Try
            Try : objChanges = Nothing : Catch : End Try
        End If

        ' A LastErrorCode of zero or below counts as success, provided a path came back and the
        ' file exists.
        If nErr <= 0 AndAlso String.IsNullOrEmpty(sDocNamePathResult) = False Then
            'show
            If NetworkSecurity.FileExists(sDocNamePathResult) = True Then
                Dim processInfo As ProcessStartInfo = New ProcessStartInfo()
                processInfo.FileName = sDocNamePathResult
                processInfo.WindowStyle = ProcessWindowStyle.Normal
                processInfo.UseShellExecute = True
                Dim pp As Process = Process.Start(processInfo)
            End If
        End If
    End Sub
    ''' <summary>
    ''' This does the same fetch and compare as CompareWithWorkshare, but writes the result to
    ''' "&lt;safe DocumentName of document 2&gt;_Compare.DOC" in sTempFolder and returns its path instead
    ''' of opening it. Any failure returns an empty string.
    ''' </summary>
    Public Shared Function CompareWorksharewithReturn(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window) As String
        'will return the path to the compare document

        BusyOrNot.SetBusy()

        ' With no tool found, the empty string is returned before any file is fetched.
        Dim sExe As String = WorkShareExe()

        If sExe = "" Then Return ""

        'first get the paths to the two documents, etc.
        'this should be an existing file or files provided by the calling function
        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Return ""
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Return ""
            End Try
            If sDocNamePath1 = "" Then Return ""
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Return ""

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If

                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Return ""
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then

            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Return ""
            End Try
            If sDocNamePath2 = "" Then Return ""
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Return ""

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If
                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        'Do Not Convert PDF Formats to Word Perform the Comparison on the PDF instead.
        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2
        ' The result name depends only on the second document's DocumentName, so repeating a
        ' compare against the same second document deletes and replaces the earlier result.
        Dim sDocNamePathResult As String = sTempFolder & "\" & Globals.MakeFilePathEvenSafer(oDoc2.DocumentName) & "_Compare.DOC"
        Try
            If NetworkSecurity.FileExists(sDocNamePathResult) = True Then
                NetworkSecurity.DeleteFileHard(sDocNamePathResult)
            End If
        Catch
            Return ""
        End Try

        Dim processInfo As ProcessStartInfo = New ProcessStartInfo()
        processInfo.FileName = sExe
        processInfo.Arguments = " /original=" & ControlChars.Quote & sOldDocNamePath & ControlChars.Quote & " /modified=" & ControlChars.Quote & sNewDocNamePath & ControlChars.Quote & " /outfile=" & ControlChars.Quote & sDocNamePathResult & ControlChars.Quote
        processInfo.WindowStyle = ProcessWindowStyle.Hidden
        processInfo.UseShellExecute = False
        Dim pp As Process = Nothing
        Try
            pp = Process.Start(processInfo)
        Catch
        End Try
        If pp Is Nothing = False Then
            Try
                ' The path is returned only after the tool process has exited and the file exists.
                ' A process that never started writes no file, so the result is empty.
                WaitForProcessToExit.DoWaitForProcessToExit(pp, m_oME)
            Catch
            End Try
        End If
        Try
            pp.Close()
        Catch
        End Try
        Try
            pp.Dispose()
        Catch
        End Try

        pp = Nothing
        If NetworkSecurity.FileExists(sDocNamePathResult) = False Then Return ""
        Return sDocNamePathResult
    End Function
    ''' <summary>
    ''' This writes "&lt;safe DocumentName of document 2&gt;_Compare.RTF" through KHLitera and returns
    ''' its path. It returns an empty string for any failure, a positive error code, an empty
    ''' returned path or a missing file.
    ''' </summary>
    Public Shared Function CompareLiterawithReturn(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window) As String

        BusyOrNot.SetBusy()

        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        ' HasLitera is checked before fetching, so no temp copies are made when the comparison
        ' cannot run.
        If DocumentProcessor.HasLitera = False Then Return String.Empty

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Return String.Empty
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Return String.Empty
            End Try
            If sDocNamePath1 = "" Then Return String.Empty
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Return String.Empty

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If
                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Return String.Empty
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then

            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Return String.Empty
            End Try
            If sDocNamePath2 = "" Then Return String.Empty
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Return String.Empty

            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If
                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2
        Dim sDocNamePathResult As String

        sDocNamePathResult = sTempFolder & "\" & Globals.MakeFilePathEvenSafer(oDoc2.DocumentName) & "_Compare.RTF"
        Try
            If NetworkSecurity.FileExists(sDocNamePathResult) = True Then
                NetworkSecurity.DeleteFileHard(sDocNamePathResult)
            End If
        Catch
            Return String.Empty
        End Try
        Dim objChanges As KHLitera.ChangePro = Nothing

        Try
            objChanges = New KHLitera.ChangePro
            If objChanges.LiteraIsInstalled = False Then
                Try : objChanges.Dispose() : Catch : End Try
                Try : objChanges = Nothing : Catch : End Try
                Return String.Empty
            End If
        Catch ex As Exception
            If objChanges Is Nothing = False Then
                Try : objChanges.Dispose() : Catch : End Try
                Try : objChanges = Nothing : Catch : End Try
            End If
            Return String.Empty
        End Try

        Dim nErr As Integer = 0

        Try
            ' As in CompareWithLitera, a thrown exception becomes error 5. Each of the three
            ' checks below maps its failure to the empty string.
            sDocNamePathResult = objChanges.CompareAndSave(sOldDocNamePath, sNewDocNamePath, sDocNamePathResult)
            nErr = objChanges.LastErrorCode
        Catch ex As Exception
            nErr = 5
        End Try

        'clean up the class
        If objChanges Is Nothing = False Then
            Try : objChanges.Dispose() : Catch : End Try
            Try : objChanges = Nothing : Catch : End Try
        End If

        If nErr > 0 Then Return String.Empty
        If String.IsNullOrEmpty(sDocNamePathResult) = True Then Return String.Empty
        If NetworkSecurity.FileExists(sDocNamePathResult) = False Then Return String.Empty

        Return sDocNamePathResult

    End Function
    ''' <summary>
    ''' The Word comparison is saved as "&lt;safe DocumentName of document 2&gt;_Compare.DOC" and its
    ''' path returned. If the direct compare throws, a second attempt compares plain-text copies; if
    ''' that also fails, an empty string is returned.
    ''' </summary>
    Public Shared Function CompareWordwithReturn(oDoc1 As NSDocItem, oDoc2 As NSDocItem, sTempFolder As String, m_oME As Window) As String
        'will return the path to a SaveAs of the compare document

        BusyOrNot.SetBusy()

        Dim sDocPath1 As String = ""
        Dim sDocName1 As String = ""
        Dim sDocPath2 As String = ""
        Dim sDocName2 As String = ""
        Dim sDocNamePath1 As String = ""
        Dim sDocNamePath2 As String = ""

        sDocPath1 = ""
        sDocName1 = ""
        sDocNamePath1 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc1.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath1 = oDoc1.IMDocID
            Catch ex As Exception
                Return ""
            End Try
        Else
            sDocPath1 = ""
        End If
        If sDocPath1 <> "" Then
            sDocNamePath1 = IManageHandler.GetIMDocument(sDocPath1, sTempFolder)
        End If
        If sDocNamePath1 = "" Then
            ' Check the document came from the imanage server.
            Try
                sDocNamePath1 = oDoc1.FilePath
            Catch ex As Exception
                Return ""
            End Try
            If sDocNamePath1 = "" Then Return ""
            Try
                sDocName1 = sDocNamePath1.Substring(sDocNamePath1.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName1 = "" Then Return ""
            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName1) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName1)
                End If
                If String.IsNullOrEmpty(sDocPath1) = True Then
                    If NetworkSecurity.FileExists(oDoc1.TrackReference, oDoc1.Version, oDoc1.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc1.TrackReference, oDoc1.Version, sTempFolder & "\" & sDocName1)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath1, sTempFolder & "\" & sDocName1)
                End If

                sDocNamePath1 = sTempFolder & "\" & sDocName1
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        sDocPath2 = ""
        sDocName2 = ""
        sDocNamePath2 = ""

        'get the cached copy of the document from the temp folder
        If IManageHandler.bImanageActive Then
            Dim ErrorString As String = String.Empty
            If Not IManageHandler.CheckImanageMatter(oDoc2.MatterCode, ErrorString) Then
                Return String.Empty
            End If
            Try
                sDocPath2 = oDoc2.IMDocID
            Catch ex As Exception
                Return ""
            End Try
        Else
            sDocPath2 = ""
        End If
        If sDocPath2 <> "" Then
            sDocNamePath2 = IManageHandler.GetIMDocument(sDocPath2, sTempFolder)
        End If
        If sDocNamePath2 = "" Then

            ' Check the document came from the imanage server.
            Try
                sDocNamePath2 = oDoc2.FilePath
            Catch ex As Exception
                Return ""
            End Try
            If sDocNamePath2 = "" Then Return ""
            Try
                sDocName2 = sDocNamePath2.Substring(sDocNamePath2.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
            If sDocName2 = "" Then Return ""
            Try
                If NetworkSecurity.FileExists(sTempFolder & "\" & sDocName2) = True Then
                    NetworkSecurity.DeleteFileHard(sTempFolder & "\" & sDocName2)
                End If
                If String.IsNullOrEmpty(sDocPath2) = True Then
                    If NetworkSecurity.FileExists(oDoc2.TrackReference, oDoc2.Version, oDoc2.FilePath) = True Then
                        NetworkSecurity.FileCopy(oDoc2.TrackReference, oDoc2.Version, sTempFolder & "\" & sDocName2)
                    Else
                        Return String.Empty
                    End If
                Else
                    NetworkSecurity.FileCopy(sDocNamePath2, sTempFolder & "\" & sDocName2)
                End If
                sDocNamePath2 = sTempFolder & "\" & sDocName2
            Catch ex As Exception
                Return String.Empty
            End Try
        End If

        Dim sOldDocNamePath As String = sDocNamePath1
        Dim sNewDocNamePath As String = sDocNamePath2

        Dim aw As Microsoft.Office.Interop.Word.Application = Nothing
        Dim oD1 As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oD2 As Microsoft.Office.Interop.Word.Document = Nothing
        ' Each attempt uses its own Word instance. The first instance is quit before the text
        ' fallback creates a fresh one.
        aw = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))), Microsoft.Office.Interop.Word.Application)
        If System.Convert.ToInt32(aw.Version.ToString.Split(New Char() {"."c})(0)) < 14 Then
            CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Dim oL As List(Of String) = New List(Of String)
            oL.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nRes As Integer = Globals.ShowMessage(m_oME, ResCode.GetResourceString("CannotCompareWordVersion", DBCode.mnLastErrorCode.ToString, DBCode.msLastError), ResCode.GetResourceString("CannotCompareWordVersionHeader"), MessageDialog.IconType.Exclamation, oL, Nothing, 1)
            Return ""
        End If

        Try
            ' Alerts are turned off and files are opened with OpenNoRepairDialog so that no Word
            ' dialog blocks this unattended compare.
            aw.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone
            oD1 = aw.Documents.OpenNoRepairDialog(sOldDocNamePath)
            oD2 = aw.Documents.OpenNoRepairDialog(sNewDocNamePath)

            CType(aw, Microsoft.Office.Interop.Word._Application).CompareDocuments(oD1, oD2,
                                        Microsoft.Office.Interop.Word.WdCompareDestination.wdCompareDestinationNew,
                                        Microsoft.Office.Interop.Word.WdGranularity.wdGranularityWordLevel, True, True, True,
                                         True, True, True, True, True, True, True, "", True)

            aw.ActiveWindow.ShowSourceDocuments = Microsoft.Office.Interop.Word.WdShowSourceDocuments.wdShowSourceDocumentsBoth
            CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD1 = Nothing
            CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD2 = Nothing

            'need to resave as word document to ensure that compare can then be retrieved via exchange again for 'compare documents...'
            Dim sDocNamePathResult As String = sTempFolder & "\" & Globals.MakeFilePathEvenSafer(oDoc2.DocumentName) & "_Compare.DOC"
            ' After the sources are closed, the comparison is the active document. It is saved as
            ' a Word document named from the second document's DocumentName, then closed. Word
            ' quits only when no documents remain open in that instance.
            CType(aw.ActiveDocument, Microsoft.Office.Interop.Word._Document).SaveAs(sDocNamePathResult, SaveFormsData:=False)
            CType(aw.ActiveDocument, Microsoft.Office.Interop.Word._Document).Close(False)

            If aw.Documents.Count = 0 Then CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

            Return sDocNamePathResult
        Catch ex As Exception
        End Try

        ' Reached only when the first attempt threw. Any source still open is closed unsaved and
        ' Word is quit before the text fallback.
        If oD1 Is Nothing = False Then
            Try : CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges) : Catch : End Try
            oD1 = Nothing
        End If
        If oD2 Is Nothing = False Then
            Try : CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges) : Catch : End Try
            oD2 = Nothing
        End If
        If aw Is Nothing = False Then
            CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            aw = Nothing
        End If

        'fall back to comparing text copies of the documents
        aw = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))), Microsoft.Office.Interop.Word.Application)
        Try
            aw.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone

            oD1 = aw.Documents.OpenNoRepairDialog(sOldDocNamePath)
            ' Each source is saved as plain text next to itself, so "C:\T\a.docx" gives
            ' "C:\T\a.docx.txt". The text copy is then reopened, so this compare sees text only
            ' and ignores formatting.
            CType(oD1, Microsoft.Office.Interop.Word._Document).SaveAs(sOldDocNamePath & ".txt", Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatText)
            CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD1 = aw.Documents.OpenNoRepairDialog(sOldDocNamePath & ".txt")

            oD2 = aw.Documents.OpenNoRepairDialog(sNewDocNamePath)
            CType(oD2, Microsoft.Office.Interop.Word._Document).SaveAs(sNewDocNamePath & ".txt", Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatText)
            CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD2 = aw.Documents.OpenNoRepairDialog(sNewDocNamePath & ".txt")

            CType(aw, Microsoft.Office.Interop.Word._Application).CompareDocuments(oD1, oD2,
                                        Microsoft.Office.Interop.Word.WdCompareDestination.wdCompareDestinationNew,
                                        Microsoft.Office.Interop.Word.WdGranularity.wdGranularityWordLevel, True, True, True,
                                         True, True, True, True, True, True, True, "", True)

            aw.ActiveWindow.ShowSourceDocuments = Microsoft.Office.Interop.Word.WdShowSourceDocuments.wdShowSourceDocumentsBoth
            CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD1 = Nothing
            CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            oD2 = Nothing

            'need to resave as word document to ensure that compare can then be retrieved via exchange again for 'compare documents...'
            Dim sDocNamePathResult As String = sTempFolder & "\" & Globals.MakeFilePathEvenSafer(oDoc2.DocumentName) & "_Compare.DOC"
            CType(aw.ActiveDocument, Microsoft.Office.Interop.Word._Document).SaveAs(sDocNamePathResult, SaveFormsData:=False)
            CType(aw.ActiveDocument, Microsoft.Office.Interop.Word._Document).Close(False)

            If aw.Documents.Count = 0 Then CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

            Return sDocNamePathResult
        Catch ex As Exception
        End Try

        If oD1 Is Nothing = False Then
            Try : CType(oD1, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges) : Catch : End Try
            oD1 = Nothing
        End If
        If oD2 Is Nothing = False Then
            Try : CType(oD2, Microsoft.Office.Interop.Word._Document).Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges) : Catch : End Try
            oD2 = Nothing
        End If
        If aw Is Nothing = False Then
            CType(aw, Microsoft.Office.Interop.Word._Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            aw = Nothing
        End If
        ' Both attempts failed, so once Word has been closed the caller gets an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' The flag is set to 2 before probing, so a constructor that throws is recorded as absent and
    ''' never retried. Only a successful LiteraIsInstalled check sets 1, and later calls just read
    ''' the cached value.
    ''' </summary>
    Public Shared ReadOnly Property HasLitera() As Boolean
        Get
            Dim objChanges As KHLitera.ChangePro = Nothing
            If mnHasLitera = 0 Then
                mnHasLitera = 2
                Try
                    objChanges = New KHLitera.ChangePro
                    If objChanges.LiteraIsInstalled = True Then
                        mnHasLitera = 1
                    End If
                Catch
                End Try
            End If
            If objChanges Is Nothing = False Then
                Try : objChanges.Dispose() : Catch : End Try
                Try : objChanges = Nothing : Catch : End Try
            End If
            If mnHasLitera = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tries the console setting Case/WorkShareExe first, then the second console setting, then
    ''' Program Files (the x86 folder on a 64-bit system). Whichever value is found must be an
    ''' existing folder, not a file path, and any failed check returns "".
    ''' </summary>
    Public Shared Function WorkShareExe() As String
        'will iterate the relevant locations in the program files folder to find the workshare exe.
        Dim sExe As String = ""
        Dim sDelta As String = ""

        'first look for the specific worksharemodules path
        Try
            sDelta = DBCode.moKHD.GetConsoleValue("Case", "WorkShareExe")
        Catch ex As Exception
            sDelta = ""
        End Try
        If String.IsNullOrEmpty(sDelta) = True Then
            'then just look for the workshare folder in the console.
            Try
                sDelta = DBCode.moKHD.GetConsoleValue("Workshare", "ExePath")
            Catch ex As Exception
                sDelta = ""
            End Try
        End If

        If String.IsNullOrEmpty(sDelta) = True Then
            'otherwise look in the program files / program files x86
            Try
                If Environment.Is64BitOperatingSystem = True Then
                    sDelta = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
                Else
                    sDelta = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                End If
            Catch
                Return ""
            End Try
            If String.IsNullOrEmpty(sDelta) = True Then Return ""
        End If

        'check the folder exists
        Try
            If NetworkSecurity.DirectoryExists(sDelta) = False Then Return ""

        Catch
            Return ""
        End Try

        'make sure our path now ends in a back slash
        Try
            ' A path that already ends with a backslash is kept as it is; otherwise one is added
            ' so that subfolder names can be appended directly.
            If sDelta.Substring(sDelta.Length - 1) <> "\" Then sDelta = sDelta & "\"
        Catch
            Return ""
        End Try

        'is sDelta now ending with the name of the workshare application folder?
        If Right(sDelta, "\workshare\modules\".Length).ToLower <> "\workshare\modules\" AndAlso Right(sDelta, "\workshare\".Length).ToLower <> "\workshare\" Then
            ' Endings are compared in lower case, so a configured path that already ends in the
            ' product folder, or in its Modules subfolder, is accepted whatever its letter case.
            Try
                If NetworkSecurity.DirectoryExists(sDelta & "Workshare") = True Then
                    sDelta = sDelta & "Workshare\"
                Else
                    'must not be a workshare path
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End If

        If Right(sDelta, "\workshare\modules\".Length).ToLower <> "\workshare\modules\" Then
            Try
                If NetworkSecurity.DirectoryExists(sDelta & "Modules\") = True Then
                    sDelta = sDelta & "Modules\"
                Else
                    'must not be a workshare path
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End If
        ' Example: "C:\Program Files (x86)" first gains a trailing backslash. If the product
        ' folder and then its Modules subfolder exist beneath it, both are appended; the trailing
        ' backslash is removed and the executable name added, and the result is returned only if
        ' that file exists.
        sExe = sDelta

        Try
            If String.IsNullOrEmpty(sExe) = True Then Return ""
            'remove the trailing back slash
            Try
                If sExe.Substring(sExe.Length - 1) = "\" Then
                    sExe = sExe.Substring(0, sExe.Length - 1)
                End If
            Catch
                Return ""
            End Try
        Catch
            Return ""
        End Try

        'check that we have the workshare directory.
        Try
            If NetworkSecurity.DirectoryExists(sExe) = False Then Return ""
        Catch
            Return ""
        End Try

        'finally add deltavw.exe (the Workshare compare tool) to the path to check it exists...
        sExe = sExe & "\deltavw.exe"

        'is sExe the full path to the workshare exe.
        Try
            If NetworkSecurity.FileExists(sExe) = False Then Return ""
        Catch
            Return ""
        End Try

        Return sExe

    End Function

    ''' <summary>
    ''' Returns a local path to the document's file, or "" when it cannot be found. ErrorString
    ''' carries the reason when the matter is rejected or the file is missing. IManageHandler
    ''' documents are fetched into sTempFolder and written back to FilePath, being checked out
    ''' unless read-only or fetched for preview; other documents use FilePath as it stands.
    ''' </summary>
    Public Shared Function SharedGetDocument(oDoc As NSDocItem, bForPreview As Boolean, sTempFolder As String, ByRef ErrorString As String) As String

        ErrorString = String.Empty
        Dim sPath As String = "" ' Full path of the document.

        Dim sIMDocID As String = ""

        ' Work out whether it is an imanage document or normal type.
        If IManageHandler.bImanageActive = True Then
            Dim tmpErrorString As String = String.Empty
            ' Only a non-empty MatterCode is checked; a document without one goes straight on to
            ' the IMDocID steps.
            If Not String.IsNullOrEmpty(oDoc.MatterCode) AndAlso Not IManageHandler.CheckImanageMatter(oDoc.MatterCode, tmpErrorString) Then
                ErrorString = ResCode.GetResourceString("IManageLinkFailure", Globals.MatterLabel)
                Return String.Empty
            End If
            Try
                sIMDocID = oDoc.IMDocID
            Catch ex As Exception
                Return ""
            End Try
            If sIMDocID = "" AndAlso oDoc.TrackReference > 0 Then
                'attempt to store the file in imanage
                sIMDocID = IManageHandler.StoreFile(oDoc.TrackReference.ToString)
            End If
        Else
            sIMDocID = ""
        End If

        If sIMDocID <> "" Then
            ' The below should have been calculated when we checked-in an uploaded document,
            ' but, for some reason this does not always work.
            If String.IsNullOrEmpty(sTempFolder) = True Then sTempFolder = Globals.CreateATempFolder(False)

            ' Don't check out iManage docs for preview or if is read only.
            If oDoc.IsReadOnly = True Or bForPreview = True Then
                Try
                    sPath = IManageHandler.GetIMDocument(sIMDocID, sTempFolder)
                Catch ex As Exception
                    sPath = ""
                End Try
            Else
                Try
                    sPath = IManageHandler.CheckoutDocument(sIMDocID, sTempFolder)
                Catch ex As Exception
                    Try
                        sPath = IManageHandler.GetIMDocument(sIMDocID, sTempFolder)
                    Catch ex1 As Exception
                        sPath = ""
                    End Try
                End Try
            End If
            ' A failed fetch stores "" in FilePath, and the fallback below then returns "" as
            ' well.
            oDoc.FilePath = sPath
        End If

        ' Check the document came from the imanage server.
        If String.IsNullOrEmpty(sPath) = True Then
            Try
                sPath = oDoc.FilePath
            Catch ex As Exception
                Return ""
            End Try
            If sPath = "" Then Return ""
        End If

        If String.IsNullOrEmpty(sPath) = False Then
            Try
                ' When the file is not found, a space directly after a slash or backslash is
                ' removed and the check is repeated, so "C:\Docs\ Letter.docx" becomes
                ' "C:\Docs\Letter.docx".
                If NetworkSecurity.FileExists(oDoc.TrackReference, oDoc.Version, sPath) = False Then
                    If sPath.Contains("/ ") = True Then
                        sPath = sPath.Replace("/ ", "/")
                    End If
                    If sPath.Contains("\ ") = True Then
                        sPath = sPath.Replace("\ ", "\")
                    End If
                End If
                If NetworkSecurity.FileExists(oDoc.TrackReference, oDoc.Version, sPath) = True Then

                    ' With blob storage on, a tracked document is copied by TrackReference and
                    ' Version into MoveActionTemp under its file name, and the copy's path is
                    ' returned. If that copy throws, the original path is returned instead. The
                    ' folders are created when missing.
                    If Globals.UseAzureBlobStorage = True Then
                        'copy the file into the temp folder's MoveActionTemp path if we have a track reference
                        If NetworkSecurity.DirectoryExists(Globals.EvlavelTempFolderPath) = False Then
                            NetworkSecurity.DirectoryCreate(Globals.EvlavelTempFolderPath)
                        End If
                        If NetworkSecurity.DirectoryExists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp")) = False Then
                            NetworkSecurity.DirectoryCreate(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"))
                        End If
                        If oDoc.TrackReference <> 0 Then
                            Dim sTempPath As String = sPath
                            Try
                                sTempPath = Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sTempPath))
                                Try
                                    If System.IO.File.Exists(sTempPath) = True Then
                                        NetworkSecurity.DeleteFileHard(sTempPath)
                                    End If
                                Catch
                                End Try

                                NetworkSecurity.FileCopy(oDoc.TrackReference, oDoc.Version, sTempPath)
                                sPath = sTempPath
                            Catch
                            End Try
                        End If
                    End If

                    Return sPath
                Else
                    ' ErrorString gets the missing path after two line breaks, and the method
                    ' returns "". An exception from the checks also ends in "" but leaves
                    ' ErrorString unchanged.
                    ErrorString &= vbCrLf & vbCrLf & sPath
                End If
            Catch ex As Exception

            End Try
        End If

        Return ""

    End Function
    Public Function GetDocument(oDoc As NSDocItem, bForPreview As Boolean, ByRef ErrorString As String) As String
        ' The temp folder is passed by value, so a folder that SharedGetDocument creates for an
        ' IManageHandler fetch is not stored back into msTempFolder.
        Return SharedGetDocument(oDoc, bForPreview, Me.msTempFolder, ErrorString)
    End Function

    ''' <summary>
    ''' Starts from include false and prompt true. Only a stored "true" for
    ''' EmailPDFWithTrackChanges, or a stored "false" for EmailPDFWithTrackChangesPrompt, changes
    ''' them, in any letter case. A missing row, DBNull or a failed query keeps the default for that
    ''' setting.
    ''' </summary>
    Public Shared Sub PDFMustIncludeTrackChanges(ByRef bPDFMustIncludeTrackChanges As Boolean, ByRef bPrompt As Boolean)
        Dim ds As System.Data.DataSet = Nothing
        bPDFMustIncludeTrackChanges = False
        bPrompt = True

        'Read the user settings for including track changes in PDFs and for prompting about it.
        Try
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChanges")
            If ds Is Nothing = False Then
                If ds.Tables Is Nothing = False AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows Is Nothing = False AndAlso ds.Tables(0).Rows.Count > 0 Then

                    If IsDBNull(ds.Tables(0).Rows(0).Item("Value")) = False AndAlso ds.Tables(0).Rows(0).Item("Value").ToString.ToLower = "true" Then
                        bPDFMustIncludeTrackChanges = True
                    End If
                End If
                Try : ds.Dispose() : Catch : End Try
                ds = Nothing
            End If
        Catch
        End Try
        Try
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "EmailPDFWithTrackChangesPrompt")
            If ds Is Nothing = False Then
                If ds.Tables Is Nothing = False AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows Is Nothing = False AndAlso ds.Tables(0).Rows.Count > 0 Then
                    If IsDBNull(ds.Tables(0).Rows(0).Item("Value")) = False AndAlso ds.Tables(0).Rows(0).Item("Value").ToString.ToLower = "false" Then
                        bPrompt = False
                    End If
                End If
                Try : ds.Dispose() : Catch : End Try
                ds = Nothing
            End If
        Catch
        End Try
    End Sub

End Class
