' Shows the version history of one document list item in a grid and lets the user open, email,
' compare or revert single versions. The constructor binds the grid to the item's version list and
' creates a DocumentProcessor. Each action builds NSDocItem records from the selected rows,
' joining per-version fields (ID, path, track reference, version) with the parent item's name,
' file type and matter code. It hands these to that processor or to DocumentProcessor's shared
' compare methods. Closing stops and disposes the processor, and the open and email handlers
' re-create it when it is Nothing.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity

''' <summary>
''' A dialog window driven through IDialog; HandleCancel, HandleAccepted and SaveWindowState do
''' nothing here, so all the work is in the grid and context-menu handlers.
''' </summary>
Public Class DocumentHistoryWindow
    Inherits Window
    Implements IDisposable
    Implements IDialog

    ''' <summary>
    ''' The list item whose history is shown; it supplies the document name, type, matter code,
    ''' track reference, current version and current file path to every action.
    ''' </summary>
    Private moDLI As DocumentListItem
    ''' <summary>
    ''' Shared by open and email; set to Nothing on close and rebuilt on demand by those two
    ''' handlers.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor
    ''' <summary>
    ''' Passed as the temp folder to the three compare calls; it is separate from the processor's
    ''' own temp folder made in the constructor.
    ''' </summary>
    Public msTempFolder As String
    ''' <summary>
    ''' Version number of the first history entry, used as the suffix of the backup name built
    ''' during revert; stays 0 when no item was passed in.
    ''' </summary>
    Private mnCurrentVersion As Int32 = 0
    ''' <summary>
    ''' False after OK, True after Cancel or Escape.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' Lets the grid's columns size themselves to fill the view once the dialog has loaded.
        gHistoryView.AutoWidth = True
    End Sub
    Public Sub New(oDLI As DocumentListItem)
        InitializeComponent()
        ' With no item, the grid stays unbound and moDLI stays Nothing.
        If oDLI IsNot Nothing Then
            moDLI = oDLI
            gHistory.ItemsSource = oDLI.DocumentVersions
            ' Reads index 0, so DocumentVersions must hold at least one entry or this throws.
            mnCurrentVersion = oDLI.DocumentVersions(0).Version
        End If

        moDocumentProcessor = New DocumentProcessor
        moDocumentProcessor.OwnerWindow = Me
        ' The processor gets its own fresh temp folder from Globals.CreateATempFolder(False).
        moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' Passes True to the processor whatever bClearPreview holds.
        If moDocumentProcessor IsNot Nothing Then
            moDocumentProcessor.KillMyTimers(True)
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)

        ' Disposing and clearing the field here is why the open and email handlers check for
        ' Nothing and build a new processor.
        If moDocumentProcessor IsNot Nothing Then
            moDocumentProcessor.KillMyTimers(True)
            moDocumentProcessor.Dispose()
            moDocumentProcessor = Nothing
        End If

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        AcceptSelectedItem()
    End Sub
    Private Sub AcceptSelectedItem()
        ' Only marks the dialog as accepted; no selection is passed back from here.
        Cancelled = False
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    Private Sub gHistoryView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gHistoryView.RowDoubleClick
        ' Only a left-button double-click opens a version.
        If e.ChangedButton = Input.MouseButton.Left Then
            Dim ht As TableViewHitInfo = Nothing
            Try
                ht = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try
            If ht IsNot Nothing Then
                Dim oSelected As DocumentVersioningItem = Nothing
                ' TryCast yields Nothing for any row that is not a DocumentVersioningItem, and
                ' then nothing is opened.
                oSelected = TryCast(gHistory.GetRow(ht.RowHandle), DocumentVersioningItem)
                If oSelected IsNot Nothing Then
                    ' A one-item list, because the processor works on its Documents list, not on a
                    ' single item.
                    Dim olNSDI As New List(Of NSDocItem)

                    Dim oNSDI As New NSDocItem
                    oNSDI.IMDocID = oSelected.IMDocID
                    oNSDI.FilePath = oSelected.FilePath
                    oNSDI.Type = moDLI.RowFileType
                    oNSDI.DocumentName = moDLI.DocumentName
                    oNSDI.TrackReference = oSelected.Trackreference
                    oNSDI.MatterCode = moDLI.MatterCode
                    oNSDI.Version = oSelected.Version
                    olNSDI.Add(oNSDI)
                    ' Needed after the window's Closing handler has disposed the processor.
                    If moDocumentProcessor Is Nothing Then
                        moDocumentProcessor = New DocumentProcessor
                        moDocumentProcessor.OwnerWindow = Me
                        moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                    End If
                    moDocumentProcessor.Documents = olNSDI
                    moDocumentProcessor.DocumentOpen()

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends every selected version by email in the form sVerb names; an unknown verb assigns the
    ''' documents but sends nothing.
    ''' </summary>
    Private Sub EmailDocs(sVerb As String)
        Dim olNSDI As New List(Of NSDocItem)
        ' With no rows selected the processor still receives an empty list before the verb runs.
        If gHistory.SelectedItems IsNot Nothing Then
            ' Each selected row is cast to DocumentVersioningItem by the typed loop variable, so a
            ' row of another type throws here.
            For Each oSelected As DocumentVersioningItem In gHistory.SelectedItems
                Dim oNSDI As New NSDocItem
                oNSDI.IMDocID = oSelected.IMDocID
                oNSDI.FilePath = oSelected.FilePath
                oNSDI.Type = moDLI.RowFileType
                oNSDI.DocumentName = moDLI.DocumentName
                oNSDI.TrackReference = oSelected.Trackreference
                oNSDI.MatterCode = moDLI.MatterCode
                oNSDI.Version = oSelected.Version
                olNSDI.Add(oNSDI)

            Next
        End If
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Me
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        moDocumentProcessor.Documents = olNSDI
        Select Case sVerb
            Case "Email"
                moDocumentProcessor.DocumentEmail()
            Case "EmailPDF"
                moDocumentProcessor.DocumentEmailPDF()
            Case "EmailBoth"
                moDocumentProcessor.DocumentEmailBoth()
            Case "EmailEncryptedPDF"
                ' Only the encrypted-PDF path re-points the owner, to the window that contains
                ' this one, before running.
                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                moDocumentProcessor.DocumentEmailEncryptedPDF()
        End Select
    End Sub

    Private Sub cmEmailAsEncryptedPDF_Click(sender As Object, e As RoutedEventArgs) Handles cmEmailAsEncryptedPDF.Click
        EmailDocs("EmailEncryptedPDF")
    End Sub

    Private Sub cmEmail_Click(sender As Object, e As RoutedEventArgs) Handles cmEmail.Click
        EmailDocs("Email")
    End Sub

    Private Sub cmEmailAsPDF_Click(sender As Object, e As RoutedEventArgs) Handles cmEmailAsPDF.Click
        EmailDocs("EmailPDF")
    End Sub

    Private Sub cmEmailOriginalAndAsPDF_Click(sender As Object, e As RoutedEventArgs) Handles cmEmailOriginalAndAsPDF.Click
        EmailDocs("EmailBoth")
    End Sub
    ''' <summary>
    ''' Compares exactly two selected versions using the processor's shared Workshare method; any
    ''' other selection count does nothing.
    ''' </summary>
    Public Sub CompareWithWorkshare()
        BusyOrNot.SetBusy()
        Dim oVersion1 As DocumentVersioningItem = Nothing
        Dim oVersion2 As DocumentVersioningItem = Nothing
        If gHistory.SelectedItems IsNot Nothing AndAlso gHistory.SelectedItems.Count = 2 Then

            ' The order of SelectedItems decides which version is passed first.
            oVersion1 = DirectCast(gHistory.SelectedItems(0), DocumentVersioningItem)
            oVersion2 = DirectCast(gHistory.SelectedItems(1), DocumentVersioningItem)


            If moDLI.DocumentType = "Document" AndAlso moDLI.DocumentType = "Document" Then
                Dim oNSDI1 As New NSDocItem
                Dim oNSDI2 As New NSDocItem
                oNSDI1.IMDocID = oVersion1.IMDocID
                oNSDI1.FilePath = oVersion1.FilePath
                oNSDI1.Type = moDLI.RowFileType
                oNSDI1.DocumentName = moDLI.DocumentName
                oNSDI1.TrackReference = oVersion1.Trackreference
                oNSDI1.Version = oVersion1.Version

                oNSDI2.IMDocID = oVersion2.IMDocID
                oNSDI2.FilePath = oVersion2.FilePath
                oNSDI2.Type = moDLI.RowFileType
                oNSDI2.DocumentName = moDLI.DocumentName
                oNSDI2.TrackReference = oVersion2.Trackreference
                oNSDI2.Version = oVersion2.Version

                DocumentProcessor.CompareWithWorkshare(oNSDI1, oNSDI2, msTempFolder, Window.GetWindow(Me))
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same flow as CompareWithWorkshare but calls the shared Word comparison.
    ''' </summary>
    Public Sub CompareWithWord()
        BusyOrNot.SetBusy()
        Dim oVersion1 As DocumentVersioningItem = Nothing
        Dim oVersion2 As DocumentVersioningItem = Nothing
        If gHistory.SelectedItems IsNot Nothing AndAlso gHistory.SelectedItems.Count = 2 Then

            oVersion1 = DirectCast(gHistory.SelectedItems(0), DocumentVersioningItem)
            oVersion2 = DirectCast(gHistory.SelectedItems(1), DocumentVersioningItem)


            If moDLI.DocumentType = "Document" AndAlso moDLI.DocumentType = "Document" Then
                Dim oNSDI1 As New NSDocItem
                Dim oNSDI2 As New NSDocItem
                oNSDI1.IMDocID = oVersion1.IMDocID
                oNSDI1.FilePath = oVersion1.FilePath
                oNSDI1.Type = moDLI.RowFileType
                oNSDI1.DocumentName = moDLI.DocumentName
                oNSDI1.TrackReference = oVersion1.Trackreference
                oNSDI1.Version = oVersion1.Version

                oNSDI2.IMDocID = oVersion2.IMDocID
                oNSDI2.FilePath = oVersion2.FilePath
                oNSDI2.Type = moDLI.RowFileType
                oNSDI2.DocumentName = moDLI.DocumentName
                oNSDI2.TrackReference = oVersion2.Trackreference
                oNSDI2.Version = oVersion2.Version

                DocumentProcessor.CompareWithWord(oNSDI1, oNSDI2, msTempFolder, Window.GetWindow(Me))
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same flow as CompareWithWorkshare but calls the shared Litera comparison.
    ''' </summary>
    Public Sub CompareWithLitera()
        BusyOrNot.SetBusy()
        Dim oVersion1 As DocumentVersioningItem = Nothing
        Dim oVersion2 As DocumentVersioningItem = Nothing
        If gHistory.SelectedItems IsNot Nothing AndAlso gHistory.SelectedItems.Count = 2 Then

            oVersion1 = DirectCast(gHistory.SelectedItems(0), DocumentVersioningItem)
            oVersion2 = DirectCast(gHistory.SelectedItems(1), DocumentVersioningItem)


            If moDLI.DocumentType = "Document" AndAlso moDLI.DocumentType = "Document" Then
                Dim oNSDI1 As New NSDocItem
                Dim oNSDI2 As New NSDocItem
                oNSDI1.IMDocID = oVersion1.IMDocID
                oNSDI1.FilePath = oVersion1.FilePath
                oNSDI1.Type = moDLI.RowFileType
                oNSDI1.DocumentName = moDLI.DocumentName
                oNSDI1.TrackReference = oVersion1.Trackreference
                oNSDI1.Version = oVersion1.Version

                oNSDI2.IMDocID = oVersion2.IMDocID
                oNSDI2.FilePath = oVersion2.FilePath
                oNSDI2.Type = moDLI.RowFileType
                oNSDI2.DocumentName = moDLI.DocumentName
                oNSDI2.TrackReference = oVersion2.Trackreference
                oNSDI2.Version = oVersion2.Version

                DocumentProcessor.CompareWithLitera(oNSDI1, oNSDI2, msTempFolder, Window.GetWindow(Me))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hides all compare and revert entries first, then shows only those that fit the current
    ''' selection, so no entry stays visible from an earlier opening.
    ''' </summary>
    Private Sub gHistory_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gHistory.ContextMenuOpening
        cmCompareWithWord.Visibility = Visibility.Hidden
        cmCompareWithWorkshare.Visibility = Visibility.Hidden
        cmCompareWithLitera.Visibility = Visibility.Hidden
        cmRevert.Visibility = Visibility.Hidden
        If gHistory.SelectedItems.Count = 1 Then
            ' Row handle 0 is the grid's first row, so revert is offered for any single row except
            ' the top one.
            If gHistory.GetSelectedRowHandles()(0) <> 0 Then
                cmRevert.Visibility = Visibility.Visible
            End If
        End If
        If moDLI IsNot Nothing AndAlso moDLI.DocumentType = "Document" AndAlso gHistory.SelectedItems IsNot Nothing AndAlso gHistory.SelectedItems.Count = 2 Then
            cmCompareWithWord.Visibility = Visibility.Visible
            ' Workshare is offered only when a Workshare executable path is set; Litera only when
            ' HasLitera is True.
            If DocumentProcessor.WorkShareExe <> "" Then
                cmCompareWithWorkshare.Visibility = Visibility.Visible
            End If
            If DocumentProcessor.HasLitera Then
                cmCompareWithLitera.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub cmCompareWithWord_Click(sender As Object, e As RoutedEventArgs) Handles cmCompareWithWord.Click
        CompareWithWord()
    End Sub

    Private Sub cmCompareWithWorkshare_Click(sender As Object, e As RoutedEventArgs) Handles cmCompareWithWorkshare.Click
        CompareWithWorkshare()
    End Sub

    Private Sub cmCompareWithLitera_Click(sender As Object, e As RoutedEventArgs) Handles cmCompareWithLitera.Click
        CompareWithLitera()
    End Sub

    ''' <summary>
    ''' Makes the single selected older version the latest one, either through Azure blob storage or
    ''' by file copy plus a database call.
    ''' </summary>
    Private Sub cmRevert_Click(sender As Object, e As RoutedEventArgs) Handles cmRevert.Click
        If gHistory.SelectedItems IsNot Nothing Then
            If gHistory.SelectedItems.Count = 1 Then
                ' Re-checks the same conditions as the context menu, since the handler can run
                ' regardless of which entries were shown.
                If gHistory.GetSelectedRowHandles()(0) <> 0 Then
                    Dim oDocumentVersioningItem As DocumentVersioningItem
                    Try
                        oDocumentVersioningItem = DirectCast(gHistory.SelectedItem, DocumentVersioningItem)
                    Catch
                        Exit Sub
                    End Try
                    Dim sFilePath As String = moDLI.FilePath
                    ' Nothing happens unless the current version's file exists for this track
                    ' reference.
                    If NetworkSecurity.FileExists(moDLI.TrackReference, moDLI.CurrentVersion, moDLI.FilePath) Then
                        Dim sExtension1 As String = ""
                        Dim sExtension2 As String = ""
                        Try
                            sExtension1 = IO.Path.GetExtension(oDocumentVersioningItem.FilePath)
                            ' Strips the leading dot, e.g. ".docx" becomes "docx"; a GetExtension
                            ' exception leaves the value "", which stops the revert at the check
                            ' below.
                            If Not String.IsNullOrEmpty(sExtension1) AndAlso sExtension1.Substring(0, 1) = "." Then
                                sExtension1 = sExtension1.Substring(1)
                            End If
                        Catch
                        End Try
                        Try
                            sExtension2 = IO.Path.GetExtension(sFilePath)
                            If Not String.IsNullOrEmpty(sExtension2) AndAlso sExtension2.Substring(0, 1) = "." Then
                                sExtension2 = sExtension2.Substring(1)
                            End If
                        Catch
                        End Try
                        ' A selected version or current document whose path has no extension reverts nothing.
                        If sExtension1 <> "" AndAlso sExtension2 <> "" Then

                            ' Builds a version-suffixed name from the current path, e.g.
                            ' "C:\docs\report.docx" with mnCurrentVersion 3 gives
                            ' "C:\docs\report_V3.docx"; LastIndexOf finds a dot because
                            ' sExtension2 is non-empty.
                            sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf(".")) & "_V" & mnCurrentVersion.ToString & "." & sExtension2

                            Dim oDocument As New NSDocItem()
                            oDocument.TrackReference = oDocumentVersioningItem.Trackreference
                            oDocument.Version = oDocumentVersioningItem.Version
                            oDocument.DocumentName = moDLI.DocumentName
                            oDocument.FilePath = moDLI.FilePath
                            ' Substring(1) is safe because this path's extension was already
                            ' checked non-empty as sExtension2.
                            oDocument.Type = IO.Path.GetExtension(oDocument.FilePath).Substring(1)
                            oDocument.IMDocID = String.Empty

                            '//////////////////AZURE//////////////////
                            If Globals.UseAzureBlobStorage Then
                                'download the document in azure connection and save as a new version of existing track reference
                                Dim sFilePathOld As String = String.Empty
                                Dim sTempFilePath As String = String.Empty
                                Try
                                    ' Fetches the selected version, described by its track
                                    ' reference and version with an empty IMDocID, into the
                                    ' Evlavel temp folder; any exception abandons the revert.
                                    sFilePathOld = DocumentProcessor.SharedGetDocument(oDocument, False, Globals.EvlavelTempFolderPath, sTempFilePath)
                                Catch
                                    Exit Sub
                                End Try
                                ' A failed download returns an empty path.
                                If String.IsNullOrEmpty(sFilePathOld) Then Exit Sub

                                ' Saves the fetched file as a new version of the current track
                                ' reference, with a note such as "Reverted to Version 2 by"
                                ' followed by the handler's name and, in brackets, the handler
                                ' code.
                                NetworkSecurity.FileSaveNewVersion(moDLI.TrackReference, sFilePathOld, sFilePathOld, CurrentUser.msCurrentHandler, "Reverted to Version " & oDocumentVersioningItem.Version.ToString & " by " & CurrentUser.msCurrentHandlerName & "(" & CurrentUser.msCurrentHandler & ")")
                            Else
                                Try
                                    ' Keeps a copy of the current file under the _V-suffixed name
                                    ' built above before the destination is replaced; failure
                                    ' abandons the revert.
                                    NetworkSecurity.FileCopy(moDLI.FilePath, sFilePath)
                                Catch
                                    Exit Sub
                                End Try
                                Try
                                    'To revert a document we just need to copy that version of the file as the latest version of the TR
                                    'This function would not create a separate copy of the document since we are copyfileing to the same destination
                                    'but will increment the version in the database
                                    'non semantic versioning will have to be done  when the file needs to be saved through the context menu
                                    'since it is a completly  different document
                                    Dim sDestination As String = String.Empty
                                    ' Left at 0 if reading the track reference throws; the same
                                    ' applies to the version below.
                                    Dim nDestinationTR As Integer = 0
                                    Dim nDestinationVersion As Integer = 0
                                    Dim lError As Boolean = False
                                    Dim oError As Exception = Nothing

                                    sDestination = moDLI.FilePath
                                    Try
                                        nDestinationTR = moDLI.TrackReference
                                    Catch
                                    End Try
                                    Try
                                        nDestinationVersion = moDLI.CurrentVersion
                                    Catch
                                    End Try

                                    ' Swaps only a real extension, one whose dot comes after the
                                    ' last backslash, for the selected version's, e.g.
                                    ' "C:\docs\report.docx" with sExtension1 "doc" gives
                                    ' "C:\docs\report.doc"; a dot in a folder name is ignored.
                                    If sDestination.LastIndexOf(".") > -1 AndAlso sDestination.LastIndexOf("\") < sDestination.LastIndexOf(".") Then
                                        sDestination = sDestination.Substring(0, sDestination.LastIndexOf(".") + 1) & sExtension1
                                    End If
                                    ' Removes any existing file at the destination so the
                                    ' following copy writes it afresh; a failed delete is ignored
                                    ' and the copy still runs.
                                    Try
                                        If NetworkSecurity.FileExists(nDestinationTR, nDestinationVersion, sDestination) Then
                                            NetworkSecurity.DeleteFileHard(nDestinationTR, nDestinationVersion, sDestination)
                                        End If
                                    Catch
                                    End Try
                                    'if there is no file at the destination copyfile will assume its a new file and not create a new version copy
                                    NetworkSecurity.FileCopy(oDocumentVersioningItem.FilePath, nDestinationTR, 0, lError, oError)
                                    ' lError receives FileCopy's result, True when the copy worked.
                                    If Not lError Then
                                        Exit Sub
                                    End If
                                Catch
                                    Exit Sub
                                End Try
                                ' This runs only when the copy block above completed without
                                ' error.
                                DBCode.ExecuteNonQueryStayConnected("RevertDocVersion", New String() {moDLI.TrackReference.ToString, CurrentUser.msCurrentHandler, oDocumentVersioningItem.Version.ToString})
                            End If
                            ' Clears the item's version list and rebinds the grid to the property.
                            ' Both branches reach this, but any early exit above leaves the grid
                            ' unchanged.
                            moDLI.DocumentVersions = Nothing
                            gHistory.ItemsSource = moDLI.DocumentVersions
                        End If
                    End If
                End If
            End If
        End If

    End Sub
    Private Sub DocManagerDocHistory_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyUp, Me.KeyUp
        ' Escape closes the dialog the same way as the Cancel button.
        If e.Key = Input.Key.Escape Then
            Cancelled = True
            Me.Close()
        End If
    End Sub

End Class
