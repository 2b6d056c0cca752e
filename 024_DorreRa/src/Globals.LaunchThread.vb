' Opens one document in the program that suits its extension, then hands control on to the next
' queued launch. Word, Excel and PowerPoint files are opened through COM automation, mail files
' through an Outlook session, dictation files through a configured player, and anything else
' through SimpleLaunch. When UseAzureBlobStorage is set and a track reference is given, the
' document is first copied into a temp folder and that copy is what gets opened. Office documents
' get their tracking properties written and are saved back if needed. Dialogs and the follow-on
' StartNextLaunchThread call go through Dispatcher.Invoke on the WPF application dispatcher, which
' blocks this thread until they have run, and the shared dGenerateOrLaunchFinished records when a
' launch finished.
Imports Microsoft.Office.Interop
Imports KHNetworkSecurity.NetworkSecurity
Imports KHSkins
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Threading
Imports System.Web.HttpUtility
Imports System.Windows
Imports KHAzureFunctions.AzureFunc
Imports EvlavelData


Partial Public Class Globals
    ''' <summary>
    ''' sFile is the path to open and oOwner becomes the parent window for SimpleLaunch and the
    ''' dialogs. sDocMatter and a nonzero nTrackReference are stamped onto mail items.
    ''' nTrackReference, nCurrentVersion and sOriginalFileLocation go to
    ''' SetDocPropsTrackReferenceAndFileLocation for Office files. bRecalculate only affects Excel.
    ''' bBringToFore gates the OLEWindow.BringToFore calls, but Office process windows can still be
    ''' raised through BringWindowToFront whatever its value. A nonzero nTrackReference also
    ''' triggers the temp copy when blob storage is on.
    ''' </summary>
    Public Shared Sub LaunchDocumentThread(sFile As String, sDocMatter As String, oOwner As Window, nTrackReference As Integer,
                                           nCurrentVersion As Integer, sOriginalFileLocation As String,
                                           bRecalculate As Boolean, bBringToFore As Boolean)
        ' Each of these state objects starts as Nothing and is only constructed in the branch that
        ' needs it. Each one carries the request, or its window, to a dialog or password prompt
        ' run on the dispatcher.
        Dim oDocRequest As DocumentRequest = Nothing
        Dim oConsoleMessage As ConfigureConsoleMessageState = Nothing
        Dim oDictationMessage As InstallDictationMessageState = Nothing
        Dim oFileNotFoundMessage As FileNotFoundMessageState = Nothing
        Dim oWordState As OfficePasswordState = Nothing
        Dim oExcelState As ExcelWorkbookState = Nothing
        Dim oExcelReadOnlyMessage As DocumentReadOnlyMessageState = Nothing
        Dim oPresentationReadOnlyMessage As DocumentReadOnlyWarningState = Nothing
        ' DocumentPath on this request may be redirected to the temp copy here and later to an ROR
        ' copy. For that reason, later steps read the path from the request rather than from
        ' sFile.
        oDocRequest = New DocumentRequest(oDocRequest)
        oDocRequest.DocumentPath = sFile
        oDocRequest.ParentWindow = oOwner
        ' The temp copy is made only when blob storage is in use and the track reference is
        ' nonzero. In every other case DocumentPath stays equal to sFile.
        If UseAzureBlobStorage = True And nTrackReference <> 0 Then
            ' Makes sure EvlavelTempFolderPath and its MoveActionTemp subfolder exist. ClearFolder
            ' is then called on that subfolder before each tracked launch, and any exception it
            ' throws is ignored.
            If Not DirectoryExists(EvlavelTempFolderPath) Then
                DirectoryCreate(EvlavelTempFolderPath)
            End If
            If Not DirectoryExists(System.IO.Path.Combine(EvlavelTempFolderPath, "MoveActionTemp")) Then
                DirectoryCreate(System.IO.Path.Combine(EvlavelTempFolderPath, "MoveActionTemp"))
            End If
            Try
                ClearFolder(System.IO.Path.Combine(EvlavelTempFolderPath, "MoveActionTemp"), False)
            Catch

            End Try

            If nTrackReference <> 0 Then
                Dim sTempFile As String = oDocRequest.DocumentPath
                ' If anything in this block throws before DocumentPath is reassigned, the request
                ' keeps sFile. The launch then goes ahead from the original location.
                Try
                    ' Only the file name is kept. For example, sFile "C:\Cases\A\Letter.docx"
                    ' becomes EvlavelTempFolderPath\MoveActionTemp\Letter.docx, so two documents
                    ' with the same name map to the same temp path.
                    sTempFile = Path.Combine(EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sTempFile))
                    ' The FileCopy overload taking the track reference and version is only called
                    ' when nothing is at sTempFile yet. A file already at that path is opened as
                    ' it is.
                    If Not FileExists(sTempFile) Then
                        FileCopy(nTrackReference, nCurrentVersion, sTempFile)
                    End If
                    oDocRequest.DocumentPath = sTempFile
                Catch

                End Try
            End If
        End If
        ' Everything from here runs inside one Try whose Catch is empty. Any failure that escapes
        ' a branch, including the rethrow in the Word branch, falls straight to the final
        ' StartNextLaunchThread call at the end of the method.
        Try
            Dim oApp_W As Word.Application = Nothing
            ' Only the branch matching the extension sets one of these application references. The
            ' blocks after the Select finish the launch with whichever one is not Nothing.
            Dim oApp_E As Excel.Application = Nothing
            Dim oApp_PP As PowerPoint.Application = Nothing
            Dim proc As Process
            Dim oDocProcess As Process = Nothing
            Dim iCurrentSessionID As Integer = 0
            ' dictWordApps is also used by the Excel and PowerPoint branches. It holds the Office
            ' processes of this session that were already running before the launch, keyed by
            ' process ID, so later loops can pick out processes that appeared since. Only one Case
            ' runs, so it starts empty in each branch.
            Dim dictWordApps As Dictionary(Of Integer, Process) = New Dictionary(Of Integer, Process)
            Try
                ' The session ID of this process limits every later process search to the same
                ' Windows session, so Office windows of other logged-on sessions are never raised.
                ' If the ID cannot be read, the launch is abandoned and only the next queued
                ' launch is started.
                oDocProcess = Process.GetCurrentProcess()
                iCurrentSessionID = oDocProcess.SessionId
                oDocProcess.Dispose()
                oDocProcess = Nothing
            Catch
                If oDocProcess IsNot Nothing Then
                    Try
                        oDocProcess.Dispose()
                    Catch ex2 As Exception

                    End Try
                    oDocProcess = Nothing
                End If
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                    'Start another thread after a render to free up the dispatcher
                    System.Windows.Application.Current.Dispatcher.Invoke(
                        Sub()
                            StartNextLaunchThread()
                        End Sub, System.Windows.Threading.DispatcherPriority.Render)
                End If
                Exit Sub
            End Try
            ' The extension is lowercased, so "Letter.DOCX" and "Letter.docx" both take the Word
            ' branch. A path with no extension gives an empty string and falls to Case Else.
            Dim sExtension As String = System.IO.Path.GetExtension(oDocRequest.DocumentPath).ToLower
            Select Case sExtension
                Case ".txt", ".rtf", ".doc", ".docx"
                    ' Dispatcher.Invoke is synchronous, so RequestOfficePassword runs on the UI
                    ' thread and returns before the Open below reads OfficePassword. If the
                    ' password is still empty afterwards, the plain Open overload is used.
                    oWordState = New OfficePasswordState(oWordState)
                    oWordState.PasswordRequest = oDocRequest
                    oWordState.OfficePassword = String.Empty
                    System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oWordState.RequestOfficePassword)
                    Try
                        ' Records the Word processes already running in this session and raises
                        ' their main windows. This happens whatever the value of bBringToFore.
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("winword")
                            If proc.SessionId = iCurrentSessionID Then
                                dictWordApps.Add(proc.Id, proc)
                                BringWindowToFront(proc.MainWindowHandle)
                            End If
                        Next
                    Catch

                    End Try

                    Try
                        ' TryCast gives Nothing when the call fails or returns something that is
                        ' not a Word Application. In that case the file goes to SimpleLaunch
                        ' instead of automation.
                        oApp_W = TryCast(GetOrCreateCOMObject("Word.Application"), Word.Application)
                    Catch

                    End Try

                    Dim oDoc_W As Word.Document
                    If oApp_W IsNot Nothing Then
                        Dim bNeedsSectionLauncher As Boolean = False
                        ' Making Word visible is tried at most twice, one second apart. If both
                        ' attempts fail, the launch carries on with Word in whatever state it is.
                        Try
                            If Not oApp_W.Visible Then
                                oApp_W.Visible = True
                            End If
                        Catch
                            Try
                                System.Threading.Thread.Sleep(1000)
                                If Not oApp_W.Visible Then
                                    oApp_W.Visible = True
                                End If
                            Catch

                            End Try
                        End Try
                        ' If Word is visible and has a window, its active window is raised through
                        ' OLEWindow, but only when bBringToFore is set. If Word has no windows,
                        ' winword processes that are missing from the snapshot are raised instead,
                        ' whatever bBringToFore is.
                        Try
                            If oApp_W.Visible Then
                                If oApp_W.Windows IsNot Nothing Then
                                    If oApp_W.Windows.Count > 0 Then
                                        If oApp_W.ActiveWindow IsNot Nothing Then

                                            If bBringToFore = True Then
                                                OLEWindow.BringToFore(oApp_W.ActiveWindow)
                                            End If
                                        End If
                                    Else
                                        Try
                                            For Each proc In System.Diagnostics.Process.GetProcessesByName("winword")
                                                If proc.SessionId = iCurrentSessionID Then
                                                    ' ContainsKey(...) = Nothing compares a Boolean with
                                                    ' Nothing, which VB treats as False. The test is
                                                    ' therefore true only for process IDs that are not
                                                    ' in the snapshot.
                                                    If dictWordApps.ContainsKey(proc.Id) = Nothing Then
                                                        BringWindowToFront(proc.MainWindowHandle)
                                                    End If
                                                End If
                                            Next
                                        Catch

                                        End Try
                                    End If

                                End If


                            End If
                        Catch ex As Exception
                        End Try
                        Dim oDocs_W As Word.Documents = Nothing
                        oDoc_W = Nothing
                        Try
                            ' Reading the Documents collection also gets a single retry after one
                            ' second. If both reads fail, oDocs_W stays Nothing and no document is
                            ' opened. The read-only check further down then keeps its default.
                            Try
                                oDocs_W = oApp_W.Documents
                            Catch
                                Try
                                    System.Threading.Thread.Sleep(1000)
                                    oDocs_W = oApp_W.Documents
                                Catch

                                End Try
                            End Try
                            If oDocs_W IsNot Nothing Then

                                Try
                                    ' The password collected on the UI thread decides which Open
                                    ' overload is called.
                                    If String.IsNullOrEmpty(oWordState.OfficePassword) Then

                                        oDoc_W = oDocs_W.Open(oWordState.PasswordRequest.DocumentPath)
                                    Else

                                        oDoc_W = oDocs_W.Open(oWordState.PasswordRequest.DocumentPath, PasswordDocument:=oWordState.OfficePassword)
                                    End If
                                Catch ex As Exception
                                    ' After a failed open, the file is checked for encryption
                                    ' first. An encrypted file ends the launch: the Documents
                                    ' reference is released and the finish time is set. Word is
                                    ' quit only if it now holds no documents, which leaves
                                    ' documents the user already had open alone. The next launch
                                    ' is then queued.
                                    Try
                                        If IsOfficeDocumentEncrypted(oWordState.PasswordRequest.DocumentPath) Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDocs_W)
                                            Catch

                                            End Try
                                            oDocs_W = Nothing
                                            Try
                                                ' Quit(False) passes False as SaveChanges.
                                                ' FinalReleaseComObject drops every reference count
                                                ' on the wrapper, whereas the Else path drops one
                                                ' and leaves Word running with its documents.
                                                If oApp_W.Documents.Count = 0 Then
                                                    Try
                                                        oApp_W.Quit(False)
                                                    Catch

                                                    End Try
                                                    Try
                                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oApp_W)
                                                    Catch

                                                    End Try
                                                Else
                                                    Try
                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp_W)
                                                    Catch

                                                    End Try
                                                End If

                                            Catch

                                            End Try
                                            oApp_W = Nothing
                                            dGenerateOrLaunchFinished = DateTime.Now
                                            If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                                                'Start another thread after a render to free up the dispatcher
                                                System.Windows.Application.Current.Dispatcher.Invoke(
                                                    Sub()
                                                        StartNextLaunchThread()
                                                    End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                            End If
                                            Exit Sub

                                        End If
                                    Catch

                                    End Try
                                    ' A failed open of an unencrypted file is retried with
                                    ' OpenAndRepair, and the repaired document is saved over the
                                    ' same path in Word's default format. If either call throws, a
                                    ' plain Open is tried once more after one second, and a
                                    ' failure there leaves oDoc_W as it was.
                                    Try
                                        oDoc_W = oDocs_W.Open(oWordState.PasswordRequest.DocumentPath, OpenAndRepair:=True)
                                        oDoc_W.SaveAs2(oWordState.PasswordRequest.DocumentPath, Word.WdSaveFormat.wdFormatDocumentDefault)
                                    Catch
                                        Try
                                            System.Threading.Thread.Sleep(1000)
                                            oDoc_W = oDocs_W.Open(oWordState.PasswordRequest.DocumentPath)
                                        Catch

                                        End Try
                                    End Try
                                End Try

                            End If
                            ' The rest of this block runs only when a document was actually
                            ' opened. Clearing Final removes the mark-as-final state, so the
                            ' document can be edited and saved.
                            If oDoc_W IsNot Nothing Then
                                Dim bWasFinal As Boolean = False
                                Dim bRecOnly As Boolean = False
                                Try
                                    bWasFinal = oDoc_W.Final
                                Catch

                                End Try
                                If bWasFinal Then
                                    Try
                                        oDoc_W.Final = False
                                    Catch

                                    End Try
                                End If
                                Try
                                    bRecOnly = oDoc_W.ReadOnlyRecommended
                                Catch

                                End Try

                                ' A read-only-recommended document is rewritten without that flag
                                ' in two steps. For "C:\Cases\Letter.docx" it is first saved as
                                ' "C:\Cases\LetterROR.docx". That moves the open document off the
                                ' original file, so DeleteFileHard can remove the original. The
                                ' document is then saved back as "C:\Cases\Letter.docx".
                                If bRecOnly Then
                                    Dim bSaved As Boolean = False
                                    Dim sNewFile As String = String.Empty
                                    Try
                                        sNewFile = Path.Combine(Path.GetDirectoryName(oWordState.PasswordRequest.DocumentPath), Path.GetFileNameWithoutExtension(oWordState.PasswordRequest.DocumentPath) & "ROR" & Path.GetExtension(oWordState.PasswordRequest.DocumentPath))
                                        oDoc_W.SaveAs2(sNewFile, ReadOnlyRecommended:=False)
                                        DeleteFileHard(oWordState.PasswordRequest.DocumentPath)
                                        bSaved = True
                                    Catch

                                    End Try
                                    ' The save back to the original name runs only if the first
                                    ' save and the delete both succeeded.
                                    If bSaved Then
                                        Try
                                            oDoc_W.SaveAs2(oWordState.PasswordRequest.DocumentPath, ReadOnlyRecommended:=False)
                                        Catch

                                        End Try
                                    End If
                                    ' If the original path no longer exists but the ROR copy does,
                                    ' the request is repointed at the ROR copy. The request then
                                    ' names a file that exists on disk.
                                    If Not File.Exists(oWordState.PasswordRequest.DocumentPath) Then
                                        If File.Exists(sNewFile) Then
                                            oWordState.PasswordRequest.DocumentPath = sNewFile
                                        End If
                                    End If
                                End If
                                ' SetDocPropsTrackReferenceAndFileLocation writes the tracking
                                ' values onto the document. Its Boolean result decides whether the
                                ' document is saved below. A failing call is retried once after
                                ' one second, and if both calls fail the result stays False.
                                Try
                                    bNeedsSectionLauncher = SetDocPropsTrackReferenceAndFileLocation(oDoc_W, SiteGuid, nTrackReference, nCurrentVersion,
                                                                                                 sOriginalFileLocation)
                                Catch
                                    Try
                                        System.Threading.Thread.Sleep(1000)
                                        bNeedsSectionLauncher = SetDocPropsTrackReferenceAndFileLocation(oDoc_W, SiteGuid, nTrackReference, nCurrentVersion,
                                                                                                 sOriginalFileLocation)
                                    Catch


                                    End Try
                                End Try

                            End If
                            ' bRO starts as True. When ReadOnly cannot be read, for instance
                            ' because oDoc_W is Nothing and the property access throws, the
                            ' document is treated as read-only and is never saved.
                            Dim bRO As Boolean = True
                            Try
                                bRO = oDoc_W.ReadOnly
                            Catch
                                Try
                                    System.Threading.Thread.Sleep(1000)
                                    bRO = oDoc_W.ReadOnly
                                Catch

                                End Try
                            End Try
                            If Not bRO Then
                                ' A document is saved only if it is writable and the tracking call
                                ' asked for a save. The second Save is not guarded, so if it fails
                                ' the exception reaches the Catch below.
                                If bNeedsSectionLauncher Then
                                    Try
                                        oDoc_W.Save()
                                    Catch
                                        'after a save exception wait for one additional second and save one last time
                                        System.Threading.Thread.Sleep(1000)
                                        oDoc_W.Save()
                                    End Try

                                End If

                            End If

                        Catch ex As Exception
                            ' Handles exceptions from the open and save steps above. The document,
                            ' the Documents collection and Word itself are released, and Word is
                            ' quit without saving, which closes every document in that instance.
                            ' Unless the exception text contains the code tested below, it is
                            ' rethrown to the outer Catch, skipping the finish time. With that
                            ' code, the finish time is set, the next launch is queued and the
                            ' method returns.
                            If oDoc_W IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oDoc_W)
                                Catch
                                End Try
                                oDoc_W = Nothing
                            End If
                            If oDocs_W IsNot Nothing Then
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocs_W)
                                Catch

                                End Try
                                oDocs_W = Nothing
                            End If

                            If oApp_W IsNot Nothing Then
                                Try
                                    oApp_W.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                                Catch
                                End Try
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp_W)
                                Catch

                                End Try
                                oApp_W = Nothing
                            End If
                            ' Collecting here lets the runtime callable wrappers just released for
                            ' Word be cleaned up, rather than lingering until a later collection.
                            System.GC.Collect()
                            If ex.ToString.IndexOf("0x800A1066") = -1 Then
                                Throw ex
                            End If
                            dGenerateOrLaunchFinished = DateTime.Now
                            If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                                'Start another thread after a render to free up the dispatcher
                                System.Windows.Application.Current.Dispatcher.Invoke(
                                    Sub()
                                        StartNextLaunchThread()
                                    End Sub, System.Windows.Threading.DispatcherPriority.Render)
                            End If
                            Exit Sub
                        End Try

                        ' After a normal open, Word is activated, the view fixed up and the active
                        ' document activated. Failures in these steps are ignored, because the
                        ' document is already open by then.
                        Try
                            oApp_W.Activate()
                        Catch
                        End Try
                        Try
                            ' When the window is not split, the view type of the active pane is
                            ' checked, and when it is split, the view of the window is checked. In
                            ' either case, a document showing in Web Layout is switched to Print
                            ' Layout.
                            If oApp_W.ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneNone Then
                                If oApp_W.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdWebView Then
                                    oApp_W.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView
                                End If
                            Else
                                If oApp_W.ActiveWindow.View.Type = Word.WdViewType.wdWebView Then
                                    oApp_W.ActiveWindow.View.Type = Word.WdViewType.wdPrintView
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            oApp_W.ActiveDocument.Activate()
                        Catch

                        End Try
                        ' Only the document and collection references are released here. oApp_W is
                        ' kept for the visibility, activation and release steps after the Select.
                        If oDoc_W IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDoc_W)
                            Catch
                            End Try
                            oDoc_W = Nothing
                        End If
                        If oDocs_W IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocs_W)
                            Catch
                            End Try
                            oDocs_W = Nothing
                        End If
                    Else
                        ' Without a Word automation object, the request path, which may be the
                        ' temp copy, is passed to SimpleLaunch together with the parent window.
                        Try
                            SimpleLaunch(oWordState.PasswordRequest.ParentWindow, oWordState.PasswordRequest.DocumentPath)
                        Catch
                        End Try
                    End If

                    ' Raises the main windows of winword processes that appeared during this
                    ' launch. Processes from the snapshot were already raised at the start of the
                    ' branch.
                    Try
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("winword")
                            If proc.SessionId = iCurrentSessionID Then
                                If dictWordApps.ContainsKey(proc.Id) = Nothing Then
                                    BringWindowToFront(proc.MainWindowHandle)
                                End If
                            End If
                        Next
                    Catch
                    End Try



                Case ".xls", ".xlsx"
                    ' Follows the same flow as the Word branch, with RequestReadOnlyPassword as
                    ' the prompt. If ReadOnlyPassword is still empty after the synchronous Invoke,
                    ' the workbook is opened without a password.
                    oExcelState = New ExcelWorkbookState(oExcelState)
                    oExcelState.ReadOnlyRequest = oDocRequest
                    oExcelState.ReadOnlyPassword = String.Empty
                    System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oExcelState.RequestReadOnlyPassword)
                    Try
                        ' Excel processes of this session go into the same dictWordApps snapshot
                        ' and are raised straight away.
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("excel")
                            If proc.SessionId = iCurrentSessionID Then
                                dictWordApps.Add(proc.Id, proc)
                                BringWindowToFront(proc.MainWindowHandle)
                            End If
                        Next
                    Catch

                    End Try

                    Try
                        ' A failed call or a non-Excel object leaves oApp_E as Nothing, which
                        ' sends the file to SimpleLaunch.
                        oApp_E = TryCast(GetOrCreateCOMObject("Excel.Application"), Excel.Application)
                    Catch

                    End Try

                    If oApp_E IsNot Nothing Then
                        Dim bNeedsSectionLauncher As Boolean = False
                        ' Unlike Word, making Excel visible is tried only once, with no retry.
                        Try
                            If Not oApp_E.Visible Then
                                oApp_E.Visible = True
                            End If
                        Catch
                        End Try
                        Try
                            If oApp_E.Visible Then
                                If oApp_E.Windows IsNot Nothing Then
                                    If oApp_E.Windows.Count > 0 Then
                                        If oApp_E.ActiveWindow IsNot Nothing Then
                                            If bBringToFore = True Then
                                                OLEWindow.BringToFore(oApp_E.ActiveWindow)
                                            End If
                                        End If
                                    Else
                                        Try
                                            For Each proc In System.Diagnostics.Process.GetProcessesByName("excel")
                                                If proc.SessionId = iCurrentSessionID Then
                                                    If dictWordApps.ContainsKey(proc.Id) = Nothing Then

                                                        BringWindowToFront(proc.MainWindowHandle)
                                                    End If
                                                End If
                                            Next
                                        Catch

                                        End Try
                                    End If

                                End If


                            End If
                        Catch ex As Exception
                        End Try
                        Dim oExcel_Workbooks As Excel.Workbooks = Nothing
                        Dim oExcel_Workbook As Excel.Workbook = Nothing
                        Try
                            oExcel_Workbooks = oApp_E.Workbooks
                        Catch ex As Exception

                        End Try

                        ' Open failures are ignored and no repair is attempted. oExcel_Workbook
                        ' then stays Nothing, the whole workbook block is skipped and only the
                        ' Workbooks reference is released.
                        If oExcel_Workbooks IsNot Nothing Then
                            Try
                                If String.IsNullOrEmpty(oExcelState.ReadOnlyPassword) Then
                                    oExcel_Workbook = oExcel_Workbooks.Open(oExcelState.ReadOnlyRequest.DocumentPath)
                                Else
                                    oExcel_Workbook = oExcel_Workbooks.Open(oExcelState.ReadOnlyRequest.DocumentPath,
                                                          Password:=oExcelState.ReadOnlyPassword)
                                End If
                            Catch
                            End Try


                        End If
                        ' Clearing Final lets a workbook that was marked as final be edited and
                        ' saved.
                        If oExcel_Workbook IsNot Nothing Then
                            Dim bWasFinal As Boolean = False
                            Dim bRecOnly As Boolean = False
                            Try
                                bWasFinal = oExcel_Workbook.Final
                            Catch

                            End Try
                            If bWasFinal Then
                                Try
                                    oExcel_Workbook.Final = False
                                Catch

                                End Try
                            End If
                            Try
                                bRecOnly = oExcel_Workbook.ReadOnlyRecommended
                            Catch

                            End Try

                            ' Performs the same ROR rewrite as the Word branch. SaveAs writes the
                            ' temporary copy, so "Book.xlsx" becomes "BookROR.xlsx" in the same
                            ' folder, and SaveAs2 then returns the workbook to the original name.
                            If bRecOnly Then
                                Dim bSaved As Boolean = False
                                Dim sNewFile As String = String.Empty
                                Try
                                    sNewFile = Path.Combine(Path.GetDirectoryName(oExcelState.ReadOnlyRequest.DocumentPath), Path.GetFileNameWithoutExtension(oExcelState.ReadOnlyRequest.DocumentPath) & "ROR" & Path.GetExtension(oExcelState.ReadOnlyRequest.DocumentPath))
                                    oExcel_Workbook.SaveAs(sNewFile, ReadOnlyRecommended:=False)
                                    DeleteFileHard(oExcelState.ReadOnlyRequest.DocumentPath)
                                    bSaved = True
                                Catch

                                End Try
                                If bSaved Then
                                    Try
                                        oExcel_Workbook.SaveAs2(FileName:=oExcelState.ReadOnlyRequest.DocumentPath, ReadOnlyRecommended:=False)
                                    Catch

                                    End Try
                                End If
                                ' Repointing the request at the ROR copy matters here, because the
                                ' reopen step below opens ReadOnlyRequest.DocumentPath.
                                If Not File.Exists(oExcelState.ReadOnlyRequest.DocumentPath) Then
                                    If File.Exists(sNewFile) Then
                                        oExcelState.ReadOnlyRequest.DocumentPath = sNewFile
                                    End If
                                End If
                            End If
                            ' A workbook whose ReadOnly flag is set, or cannot be read, gets a
                            ' message on the UI thread with one OK button caption from the skin
                            ' resources. The message state holds oExcelState, and processing
                            ' continues once the Invoke returns.
                            Dim bRO As Boolean = True
                            Try
                                bRO = oExcel_Workbook.ReadOnly
                            Catch

                            End Try
                            If bRO Then
                                oExcelReadOnlyMessage = New DocumentReadOnlyMessageState(oExcelReadOnlyMessage)
                                oExcelReadOnlyMessage.ReadOnlyPasswordHolder = oExcelState
                                oExcelReadOnlyMessage.ReadOnlyMessages = New List(Of String)
                                oExcelReadOnlyMessage.ReadOnlyMessages.Add(KHSkin.GetResourceString("OkButton"))

                                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                                    System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oExcelReadOnlyMessage.ShowDocumentReadOnlyMessage, System.Windows.Threading.DispatcherPriority.Render)
                                End If
                            End If

                            ' CalculateFullRebuild rebuilds dependencies and recalculates all open
                            ' workbooks, not only this one. This can leave the workbook with
                            ' unsaved changes, which the save test below picks up.
                            If bRecalculate Then
                                Try
                                    oApp_E.CalculateFullRebuild()
                                Catch

                                End Try
                            End If


                            ' This call and the ReadOnly and Saved reads after it are not wrapped
                            ' in a Try. A failure here leaves the Select through the outer Catch
                            ' and goes straight to StartNextLaunchThread, skipping the release
                            ' steps and the finish time.
                            bNeedsSectionLauncher = SetDocPropsTrackReferenceAndFileLocation(oExcel_Workbook, SiteGuid, nTrackReference, nCurrentVersion,
                                                                                                 sOriginalFileLocation)
                            If Not oExcel_Workbook.ReadOnly Then
                                ' A writable workbook is saved when the tracking call asks for it
                                ' or when it has unsaved changes, and VB's Or evaluates both
                                ' sides. Saving is skipped if FullName cannot be read, which
                                ' leaves sName empty.
                                If bNeedsSectionLauncher = True Or oExcel_Workbook.Saved = False Then
                                    Dim sName As String = String.Empty
                                    Try
                                        sName = oExcel_Workbook.FullName
                                    Catch

                                    End Try
                                    If Not String.IsNullOrEmpty(sName) Then
                                        oExcel_Workbook.Save()
                                    End If

                                    Try
                                        ' If FullName after Save differs from the name read
                                        ' before, the workbook is closed without saving and the
                                        ' request path is opened again. The released reference
                                        ' below then refers to that reopened workbook.
                                        If oExcel_Workbook.FullName <> sName Then
                                            Try
                                                oExcel_Workbook.Close(False)
                                            Catch

                                            End Try

                                            Try
                                                oExcel_Workbook = oExcel_Workbooks.Open(oExcelState.ReadOnlyRequest.DocumentPath)
                                            Catch

                                            End Try


                                        End If
                                    Catch

                                    End Try

                                End If
                            End If
                            ' Releases the workbook reference, whichever workbook it ends up
                            ' holding, and then the Workbooks collection. oApp_E is left for the
                            ' steps after the Select.
                            Try
                                Marshal.ReleaseComObject(oExcel_Workbook)
                            Catch

                            End Try
                            oExcel_Workbook = Nothing
                        End If
                        If oExcel_Workbooks IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oExcel_Workbooks)
                            Catch
                            End Try
                            oExcel_Workbooks = Nothing
                        End If

                        ' With the workbook and collection released, a collection lets their
                        ' wrappers go before the application reference is reused after the Select.
                        System.GC.Collect()
                    Else
                        Try
                            SimpleLaunch(oExcelState.ReadOnlyRequest.ParentWindow, oExcelState.ReadOnlyRequest.DocumentPath)
                        Catch

                        End Try

                    End If
                    Try
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("excel")
                            If proc.SessionId = iCurrentSessionID Then
                                If dictWordApps.ContainsKey(proc.Id) = Nothing Then
                                    BringWindowToFront(proc.MainWindowHandle)
                                End If

                            End If
                        Next
                    Catch

                    End Try

                ' The PowerPoint branch has no password prompt and no Final or
                ' read-only-recommended handling. It snapshots and raises powerpnt processes of
                ' this session in the same dictionary.
                Case ".ppt", ".pptx"
                    Try
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("powerpnt")
                            If proc.SessionId = iCurrentSessionID Then
                                dictWordApps.Add(proc.Id, proc)
                                BringWindowToFront(proc.MainWindowHandle)
                            End If
                        Next
                    Catch

                    End Try

                    Try
                        oApp_PP = TryCast(GetOrCreateCOMObject("PowerPoint.Application"), PowerPoint.Application)
                    Catch

                    End Try


                    If oApp_PP IsNot Nothing Then
                        Dim bNeedsSectionLauncher As Boolean = False
                        Try
                            If Not oApp_PP.Visible Then
                                ' PowerPoint's Visible property takes an MsoTriState rather than a
                                ' Boolean, which is why msoTrue is assigned.
                                oApp_PP.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                            End If
                        Catch

                        End Try
                        Dim oPresentations_PP As PowerPoint.Presentations = Nothing
                        Dim oPresentation_PP As PowerPoint.Presentation = Nothing
                        Try
                            oPresentations_PP = oApp_PP.Presentations
                        Catch ex As Exception

                        End Try

                        If oPresentations_PP IsNot Nothing Then
                            Try
                                ' The positional arguments to Presentations.Open are ReadOnly
                                ' msoFalse, Untitled msoFalse and WithWindow msoTrue. The file
                                ' therefore opens editable, under its own name, in a visible
                                ' window. A failure leaves oPresentation_PP as Nothing and skips
                                ' the block below.
                                oPresentation_PP = oPresentations_PP.Open(oDocRequest.DocumentPath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                            Catch
                            End Try

                        End If
                        If oPresentation_PP IsNot Nothing Then
                            Dim bRO As Boolean = True
                            Try
                                bRO = oPresentation_PP.ReadOnly
                            Catch

                            End Try
                            ' A presentation that is read-only, or whose flag cannot be read, gets
                            ' a warning on the UI thread with an OK caption from the skin
                            ' resources. The warning state is given oDocRequest as its window
                            ' information.
                            If bRO Then
                                oPresentationReadOnlyMessage = New DocumentReadOnlyWarningState(oPresentationReadOnlyMessage)
                                oPresentationReadOnlyMessage.ReadOnlyWindowInfo = oDocRequest
                                oPresentationReadOnlyMessage.ReadOnlyWarnings = New List(Of String)
                                oPresentationReadOnlyMessage.ReadOnlyWarnings.Add(KHSkin.GetResourceString("OkButton"))
                                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                                    System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oPresentationReadOnlyMessage.ShowDocumentReadOnlyWarning, System.Windows.Threading.DispatcherPriority.Render)
                                End If
                            End If

                            ' As in Excel, this call and the ReadOnly, Saved and Save calls are
                            ' unguarded. A writable presentation is saved when the call returns
                            ' True or it has unsaved changes, and the save is skipped if FullName
                            ' cannot be read.
                            bNeedsSectionLauncher = SetDocPropsTrackReferenceAndFileLocation(oPresentation_PP, SiteGuid, nTrackReference, nCurrentVersion,
                                                                                                 sOriginalFileLocation)
                            If Not oPresentation_PP.ReadOnly Then
                                If bNeedsSectionLauncher = True Or Not oPresentation_PP.Saved Then
                                    Dim sName As String = String.Empty
                                    Try
                                        sName = oPresentation_PP.FullName
                                    Catch
                                    End Try
                                    If Not String.IsNullOrEmpty(sName) Then
                                        oPresentation_PP.Save()
                                    End If
                                    Try
                                        ' If FullName changes after Save, the presentation is
                                        ' closed and oDocRequest.DocumentPath is reopened with the
                                        ' default Open arguments.
                                        If oPresentation_PP.FullName <> sName Then
                                            Try
                                                oPresentation_PP.Close()
                                            Catch

                                            End Try

                                            Try
                                                oPresentation_PP = oPresentations_PP.Open(oDocRequest.DocumentPath)
                                            Catch

                                            End Try

                                        End If
                                    Catch

                                    End Try

                                End If
                            End If
                            ' Releases the presentation and then the Presentations collection. The
                            ' application reference is finished off after the Select.
                            Try
                                Marshal.ReleaseComObject(oPresentation_PP)
                            Catch

                            End Try
                            oPresentation_PP = Nothing
                        End If
                        If oPresentations_PP IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPresentations_PP)
                            Catch

                            End Try
                            oPresentations_PP = Nothing
                        End If


                        System.GC.Collect()
                    Else
                        Try
                            SimpleLaunch(oDocRequest.ParentWindow, oDocRequest.DocumentPath)
                        Catch

                        End Try
                    End If

                    Try
                        For Each proc In System.Diagnostics.Process.GetProcessesByName("powerpnt")
                            If proc.SessionId = iCurrentSessionID Then
                                If dictWordApps.ContainsKey(proc.Id) = Nothing Then
                                    BringWindowToFront(proc.MainWindowHandle)
                                End If

                            End If
                        Next
                    Catch

                    End Try
                ' Mail files go to the Outlook session returned by MailOut.StartOutlook. If that
                ' gives Nothing, no item is opened, and the method just records the finish time
                ' and queues the next launch.
                Case ".eml", ".msg", ".oft"
                    Dim oOLServer As Object = Nothing

                    Try
                        oOLServer = MailOut.StartOutlook(6, True)
                    Catch

                    End Try
                    Dim iNewItems_OA As Integer = 0
                    If oOLServer IsNot Nothing Then
                        ' When bBringToFore is set, FWDoEvents is called and Outlook's active
                        ' window is raised before the item is opened.
                        If bBringToFore Then
                            FWDoEvents()
                            Dim oRx As Object = Nothing
                            Try
                                oRx = oOLServer.ActiveWindow
                            Catch

                            End Try
                            Try
                                If oRx IsNot Nothing Then
                                    OLEWindow.BringToFore(oRx)
                                End If
                            Catch

                            End Try
                            oRx = Nothing
                        End If
                        ' The file is copied into a new subfolder of CreateATempFolder(False),
                        ' named with a yyyyMMddHHmmss stamp and then "1", because iNewItems_OA is
                        ' incremented only once here. For Letter.eml the copy becomes
                        ' <temp>\<yyyyMMddHHmmss>\1\Letter.eml, and Outlook works on that copy.
                        Dim sTemp As String = CreateATempFolder(False)
                        Dim sRenFile As String = oDocRequest.DocumentPath
                        If DirectoryExists(sTemp) Then
                            iNewItems_OA += 1
                            Dim sTarget_OA As String
                            sTarget_OA = sTemp

                            ' Adds a backslash only if the temp path does not already end with
                            ' one, so the folder names join the same way in both cases.
                            If sTarget_OA.Substring(sTarget_OA.Length - 1, 1) <> "\" Then
                                sTarget_OA = sTarget_OA & "\"
                            End If
                            sTarget_OA = sTarget_OA & DateTime.Now.ToString("yyyyMMddHHmmss")
                            DirectoryCreate(sTarget_OA)
                            sTarget_OA = sTarget_OA & "\"
                            sTarget_OA = sTarget_OA & iNewItems_OA.ToString
                            DirectoryCreate(sTarget_OA)
                            sTarget_OA = sTarget_OA & "\"
                            ' The copy is made only when the path contains a backslash. If the
                            ' copy throws, sRenFile keeps the original path and the original file
                            ' is opened.
                            If sRenFile.LastIndexOf("\") > -1 Then
                                Try
                                    sTarget_OA &= sRenFile.Substring(sRenFile.LastIndexOf("\") + 1)
                                    FileCopy(sRenFile, sTarget_OA)
                                    sRenFile = sTarget_OA
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        Dim oMx As Object = Nothing
                        Try
                            ' Resets the file attributes to Normal before Outlook opens the file,
                            ' clearing any read-only flag. A failure here is ignored.
                            FileSetAttributes(sRenFile, IO.FileAttributes.Normal)
                        Catch
                        End Try
                        Try
                            Dim sRenExtension As String = Path.GetExtension(sRenFile).ToLower
                            ' An .eml file is converted to .msg through an RDO session created by
                            ' RedemptionLoader, which is given Outlook's MAPI session through
                            ' MAPIOBJECT. The .msg is written next to the .eml with the same base
                            ' name, so Letter.eml becomes Letter.msg.
                            If sRenExtension = ".eml" Then
                                Dim NeedsRedemption As Object = Nothing

                                Try
                                    NeedsRedemption = RedemptionInternal.RedemptionLoader.new_RDOSession()
                                Catch

                                End Try
                                If NeedsRedemption IsNot Nothing Then
                                    Try
                                        NeedsRedemption.MAPIOBJECT = oOLServer.Session.MAPIOBJECT
                                    Catch

                                    End Try

                                    Dim sRenMsg As String = IO.Path.Combine(Path.GetDirectoryName(sRenFile), Path.GetFileNameWithoutExtension(sRenFile) & ".msg")
                                    ' An existing .msg that was last accessed earlier than the
                                    ' .eml is deleted and rebuilt. One that is not older is kept;
                                    ' in that case no conversion runs and the .eml itself is
                                    ' opened below.
                                    If File.Exists(sRenMsg) Then
                                        If File.GetLastAccessTime(sRenMsg) < File.GetLastAccessTime(sRenFile) Then
                                            DeleteFileHard(sRenMsg)
                                        End If
                                    End If
                                    If Not File.Exists(sRenMsg) Then
                                        Dim oMsg As Object = Nothing
                                        Try
                                            oMsg = NeedsRedemption.CreateMessageFromMsgFile(sRenMsg)
                                        Catch

                                        End Try
                                        ' sRenFile and sRenExtension switch to the .msg only after
                                        ' Import and Save both succeed. Otherwise the .eml is
                                        ' still the file that gets opened.
                                        If oMsg IsNot Nothing Then
                                            Try
                                                oMsg.Import(sRenFile, 1024)
                                                oMsg.Save()
                                                sRenFile = sRenMsg
                                                sRenExtension = ".msg"
                                            Catch

                                            End Try

                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oMsg)
                                            Catch

                                            End Try
                                            oMsg = Nothing
                                        End If
                                    End If
                                    Try
                                        Marshal.ReleaseComObject(NeedsRedemption)
                                    Catch

                                    End Try
                                    NeedsRedemption = Nothing

                                End If

                            End If


                            ' An .oft file creates a new item from the template, while .msg and
                            ' .eml files are opened with Session.OpenSharedItem. Calls on these
                            ' Object-typed variables are late bound and resolved at run time.
                            If sRenExtension = ".oft" Then
                                oMx = oOLServer.CreateItemFromTemplate(sRenFile)
                            Else
                                oMx = oOLServer.Session.OpenSharedItem(sRenFile)
                            End If

                        Catch

                        End Try
                        If oMx IsNot Nothing Then
                            ' The matter reference and a nonzero track reference are stored as
                            ' named string properties through PropertyAccessor. The item is saved
                            ' only if at least one of them was set. These calls sit outside any
                            ' inner Try, so a failure goes to the outer Catch.
                            If Not String.IsNullOrEmpty(sDocMatter) Then
                                oMx.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", sDocMatter)
                            End If
                            If nTrackReference <> 0 Then
                                oMx.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", nTrackReference.ToString)
                            End If
                            If Not String.IsNullOrEmpty(sDocMatter) Or nTrackReference <> 0 Then
                                oMx.Save
                            End If
                            FWDoEvents()
                            Dim oMxInspector As Object = Nothing
                            Try
                                ' The item's inspector is fetched and activated, so the item opens
                                ' in its own window.
                                oMxInspector = oMx.GetInspector
                            Catch

                            End Try
                            If oMxInspector IsNot Nothing Then
                                Try
                                    oMxInspector.Activate
                                    FWDoEvents()
                                Catch

                                End Try
                            End If
                            ' Here oRx is simply the inspector, which is raised through OLEWindow
                            ' when bBringToFore is set.
                            If bBringToFore Then
                                FWDoEvents()
                                Dim oRx As Object = Nothing
                                Try
                                    oRx = oMxInspector
                                Catch

                                End Try
                                Try
                                    If oRx IsNot Nothing Then
                                        OLEWindow.BringToFore(oRx)
                                    End If
                                Catch

                                End Try
                                oRx = Nothing
                            End If
                            ' Both COM references are released. The GC then runs, waits for
                            ' pending finalizers and runs again, so wrappers freed by finalization
                            ' are collected too.
                            If oMx IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oMx)
                                Catch

                                End Try
                                Try
                                    oMx = Nothing
                                Catch

                                End Try

                            End If
                            If oMxInspector IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oMxInspector)
                                Catch

                                End Try
                                Try
                                    oMxInspector = Nothing
                                Catch

                                End Try

                            End If
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()
                            System.GC.Collect()

                        End If
                    End If
                Case ".dss"
                    ' The player path comes from the console setting Dictation/Player. Three
                    ' checks run in order, and each one ends the launch after a dialog: no player
                    ' configured, player file missing, document missing. Each dialog gets an OK
                    ' caption from the skin resources.
                    Dim sDictationPlayer As String = DBCode.moKHD.GetConsoleValue("Dictation", "Player")
                    If sDictationPlayer = "" Then
                        oConsoleMessage = New ConfigureConsoleMessageState(oConsoleMessage)
                        oConsoleMessage.WindowInfo = oDocRequest
                        oConsoleMessage.TaskMessages = New List(Of String)
                        oConsoleMessage.TaskMessages.Add(KHSkin.GetResourceString("OkButton"))
                        ' The message and StartNextLaunchThread are dispatched only when a
                        ' dispatcher exists, but the method exits here in either case.
                        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                            System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oConsoleMessage.ShowConfigureConsoleMessage, System.Windows.Threading.DispatcherPriority.Render)
                            'Start another thread after a render to free up the dispatcher
                            System.Windows.Application.Current.Dispatcher.Invoke(
                                Sub()
                                    StartNextLaunchThread()
                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                        End If
                        Exit Sub
                    End If
                    If Not FileExists(sDictationPlayer) Then
                        oDictationMessage = New InstallDictationMessageState(oDictationMessage)
                        oDictationMessage.DictationWindowInfo = oDocRequest
                        oDictationMessage.DictationMessages = New List(Of String)
                        oDictationMessage.DictationMessages.Add(KHSkin.GetResourceString("OkButton"))
                        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                            System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oDictationMessage.ShowInstallDictationMessage, System.Windows.Threading.DispatcherPriority.Render)
                            'Start another thread after a render to free up the dispatcher
                            System.Windows.Application.Current.Dispatcher.Invoke(
                                Sub()
                                    StartNextLaunchThread()
                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                        End If
                        Exit Sub
                    End If
                    If Not FileExists(oDocRequest.DocumentPath) Then
                        oFileNotFoundMessage = New FileNotFoundMessageState(oFileNotFoundMessage)
                        oFileNotFoundMessage.FileNotFoundWindowInfo = oDocRequest
                        oFileNotFoundMessage.FileNotFoundMessages = New List(Of String)
                        oFileNotFoundMessage.FileNotFoundMessages.Add(KHSkin.GetResourceString("OkButton"))
                        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                            System.Windows.Application.Current.Dispatcher.Invoke(AddressOf oFileNotFoundMessage.ShowFileNotFoundMessage, System.Windows.Threading.DispatcherPriority.Render)
                            'Start another thread after a render to free up the dispatcher
                            System.Windows.Application.Current.Dispatcher.Invoke(
                                Sub()
                                    StartNextLaunchThread()
                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                        End If
                        Exit Sub
                    End If
                    Dim bPlayerExists As Boolean = False
                    ' FileExists is called again inside a Try, so an exception there counts as no
                    ' player and nothing is started.
                    Try
                        bPlayerExists = FileExists(sDictationPlayer)
                    Catch

                    End Try
                    Dim oPlayerProcess As Process = Nothing
                    If bPlayerExists Then
                        Try
                            ' The player is started through the shell. Its arguments are the
                            ' trimmed document path in quotes followed by /p, so "
                            ' C:\Dictation\note.dss " gives "C:\Dictation\note.dss" /p. Disposing
                            ' the Process only releases this object's handle and does not stop the
                            ' player.
                            oPlayerProcess = New Process
                            oPlayerProcess.StartInfo.FileName = sDictationPlayer
                            oPlayerProcess.StartInfo.UseShellExecute = True
                            oPlayerProcess.StartInfo.RedirectStandardOutput = False
                            oPlayerProcess.StartInfo.Arguments = """" & oDocRequest.DocumentPath.ToString.Trim & """ /p"
                            oPlayerProcess.Start()
                            oPlayerProcess.Dispose()
                        Catch ex As Exception
                            bPlayerExists = False
                            If oPlayerProcess IsNot Nothing Then
                                Try
                                    oPlayerProcess.Dispose()
                                Catch

                                End Try
                            End If
                        End Try
                    End If
                    oPlayerProcess = Nothing
                ' Any other extension, or none at all, is handed to SimpleLaunch with the parent
                ' window.
                Case Else
                    Try
                        SimpleLaunch(oDocRequest.ParentWindow, oDocRequest.DocumentPath)
                    Catch

                    End Try
            End Select
            ' Word launches end here. Word is made visible and activated again, optionally raised,
            ' and released, then the finish time is set and the next launch queued. This also runs
            ' when no document opened, because oApp_W is cleared only on the encrypted-file and
            ' exception paths.
            If oApp_W IsNot Nothing Then
                Try
                    If Not oApp_W.Visible Then
                        oApp_W.Visible = True
                    End If
                Catch

                End Try
                Try
                    oApp_W.Activate()
                Catch

                End Try

                If bBringToFore Then
                    FWDoEvents()
                    Dim oRx As Object = Nothing
                    Try
                        oRx = oApp_W.ActiveWindow
                    Catch

                    End Try
                    Try
                        If oRx IsNot Nothing Then
                            OLEWindow.BringToFore(oRx)
                        End If
                    Catch

                    End Try
                    ' oRx is a separate COM reference to the active window, so it is released on
                    ' its own before the application reference.
                    Try
                        If oRx IsNot Nothing Then
                            Marshal.ReleaseComObject(oRx)
                        End If
                    Catch

                    End Try
                    oRx = Nothing
                End If

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp_W)
                Catch
                End Try
                oApp_W = Nothing
                System.GC.Collect()
                dGenerateOrLaunchFinished = DateTime.Now
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                    'Start another thread after a render to free up the dispatcher
                    System.Windows.Application.Current.Dispatcher.Invoke(
                        Sub()
                            StartNextLaunchThread()
                        End Sub, System.Windows.Threading.DispatcherPriority.Render)
                End If
                Exit Sub

            End If
            ' Excel launches end the same way as Word launches, except that the active workbook is
            ' activated rather than the application.
            If oApp_E IsNot Nothing Then
                Try
                    If Not oApp_E.Visible Then
                        oApp_E.Visible = True
                    End If
                Catch

                End Try
                Try
                    oApp_E.ActiveWorkbook.Activate()
                Catch

                End Try

                If bBringToFore Then
                    FWDoEvents()
                    Dim oRx As Object = Nothing
                    Try
                        oRx = oApp_E.ActiveWindow
                    Catch

                    End Try
                    Try
                        If oRx IsNot Nothing Then
                            OLEWindow.BringToFore(oRx)
                        End If
                    Catch

                    End Try
                    Try
                        If oRx IsNot Nothing Then
                            Marshal.ReleaseComObject(oRx)
                        End If
                    Catch

                    End Try
                    oRx = Nothing
                End If

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp_E)
                Catch
                End Try
                oApp_E = Nothing
                System.GC.Collect()
                dGenerateOrLaunchFinished = DateTime.Now
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                    'Start another thread after a render to free up the dispatcher
                    System.Windows.Application.Current.Dispatcher.Invoke(
                        Sub()
                            StartNextLaunchThread()
                        End Sub, System.Windows.Threading.DispatcherPriority.Render)
                End If
                Exit Sub

            End If
            ' PowerPoint launches end the same way, using PowerPoint's own Activate on the
            ' application.
            If oApp_PP IsNot Nothing Then
                Try
                    If Not oApp_PP.Visible Then
                        oApp_PP.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                    End If
                Catch

                End Try
                Try
                    oApp_PP.Activate()
                Catch

                End Try

                If bBringToFore Then
                    FWDoEvents()
                    Dim oRx As Object = Nothing
                    Try
                        oRx = oApp_PP.ActiveWindow
                    Catch

                    End Try
                    Try
                        If oRx IsNot Nothing Then
                            OLEWindow.BringToFore(oRx)
                        End If
                    Catch

                    End Try
                    Try
                        If oRx IsNot Nothing Then
                            Marshal.ReleaseComObject(oRx)
                        End If
                    Catch

                    End Try
                    oRx = Nothing
                End If
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp_PP)
                Catch

                End Try
                oApp_PP = Nothing
                System.GC.Collect()

                dGenerateOrLaunchFinished = DateTime.Now
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                    'Start another thread after a render to free up the dispatcher
                    System.Windows.Application.Current.Dispatcher.Invoke(
                        Sub()
                            StartNextLaunchThread()
                        End Sub, System.Windows.Threading.DispatcherPriority.Render)
                End If
                Exit Sub

            End If
            ' Reached by Outlook, dictation and other launches, and by Office launches whose
            ' application object was never obtained.
            dGenerateOrLaunchFinished = DateTime.Now
        Catch
        End Try
        ' The final step of the method, also reached from the outer Catch. The next launch is
        ' queued on the dispatcher at Render priority, so a launch that failed still lets the
        ' queue move on.
        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
            'Start another thread after a render to free up the dispatcher
            System.Windows.Application.Current.Dispatcher.Invoke(
                Sub()
                    StartNextLaunchThread()
                End Sub, System.Windows.Threading.DispatcherPriority.Render)
        End If

    End Sub

End Class
