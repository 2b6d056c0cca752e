Imports System.Data
Imports System.Data.OleDb
Imports EvlavelData
Imports KHAzureFunctions

''' <summary>
''' The members that reach a document by its track reference, and the settings that the document
''' store reads from the database. A document lives on the file share at the FILEPATH of its
''' [dbo].[DiaryAttachments] row; version n of it sits beside it as name_Vn.ext. With the setting
''' UseAzureBlobStorage it lives in a blob instead (see FindDocumentBlob), reached through the
''' storage account that the program gives KHAzureFunctions.
''' </summary>
Partial Public Class NetworkSecurity

    Friend Shared mnUseAzureBlobStorage As Integer
    Private Shared msPrecedentsFolder As String = String.Empty
    Private Shared msSCWPFolder As String = String.Empty
    Friend Shared ReadOnly moCheckouts As New List(Of Checkout)
    Friend Shared mbCheckoutsRead As Boolean

    ''' <summary>Where the checkouts are kept between sessions (XML in the user's local application data), so that the first review of the next start checks in what the last session left.</summary>
    Friend Shared CheckoutsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "Checkouts.xml")

    ''' <summary>Where a document's version lies in blob storage, and the file name that its record gives it.</summary>
    Public Class DocumentBlob
        Public Container As String
        Public Name As String
        Public FileName As String
    End Class

    ''' <summary>A document checked out to a handler in blob storage: its blob, and the copy fetched for it with that copy's write time then.</summary>
    Public Class Checkout
        Public Handler As String
        Public TrackReference As Integer
        Public Version As Integer
        Public Blob As DocumentBlob
        Public Copy As String
        Public Written As Date
    End Class

    ''' <summary>The blob of a track reference's version: FindDocumentBlob, which asks the database.</summary>
    Friend Shared DocumentBlobOf As Func(Of Integer, Integer, DocumentBlob) = AddressOf FindDocumentBlob

    ''' <summary>
    ''' The setting UseAzureBlobStorage, read once through ky_NETGetSettings; only "True" turns it on,
    ''' and a failed read leaves it off.
    ''' </summary>
    Public Shared ReadOnly Property UseAzureBlobStorage As Boolean
        Get
            If mnUseAzureBlobStorage = 0 Then mnUseAzureBlobStorage = If(Setting("UseAzureBlobStorage", "") = "True", 1, 2)
            Return mnUseAzureBlobStorage = 1
        End Get
    End Property

    ''' <summary>A setting read through ky_NETGetSettings; sDefault when it is empty or cannot be read.</summary>
    Private Shared Function Setting(ByVal sKey As String, ByVal sDefault As String) As String
        Try
            Using oData As New KHData
                Dim oTable As DataTable = oData.FillDataTable("[dbo].[ky_NETGetSettings]", {New OleDbParameter("@keyname", sKey)}, False)
                If oTable.Rows.Count > 0 AndAlso oTable.Rows(0)("KeyValue").ToString.Trim <> "" Then Return oTable.Rows(0)("KeyValue").ToString.Trim
            End Using
        Catch
        End Try
        Return sDefault
    End Function

    ''' <summary>
    ''' A document's blob as the program names it: MatterUniqueID\TrackReference.ext in the container
    ''' of the setting AzureBlobStorageClientFolder ("clientdocuments"), and version n as
    ''' MatterUniqueID\TrackReference_Vn.ext in AzureBlobStorageClientVersionsFolder
    ''' ("clientdocumentversions"). The extension and file name come from the record's FILEPATH, the
    ''' matter from the document's context (GetDocumentContext, then GetCurrentMatterHeader).
    ''' </summary>
    Private Shared Function FindDocumentBlob(ByVal nTrackReference As Integer, ByVal nVersion As Integer) As DocumentBlob
        Dim sPath As String = DocumentPath(nTrackReference, nVersion)
        Dim sMatterUniqueID As String
        Using oData As New KHData
            Dim sMatter As String = oData.FillDataTableWithoutTransaction("GetDocumentContext", New OleDbParameter("@TrackReference", nTrackReference)).Rows(0)("MatterCode").ToString.Trim
            sMatterUniqueID = oData.FillDataTableWithoutTransaction("GetCurrentMatterHeader", New OleDbParameter("@Matter", sMatter)).Rows(0)("MatterUniqueID").ToString.Trim
        End Using
        Return New DocumentBlob With {
            .Container = If(nVersion > 0, Setting("AzureBlobStorageClientVersionsFolder", "clientdocumentversions"), Setting("AzureBlobStorageClientFolder", "clientdocuments")),
            .Name = sMatterUniqueID & "\" & nTrackReference & If(nVersion > 0, "_V" & nVersion, "") & Path.GetExtension(sPath),
            .FileName = Path.GetFileName(sPath)}
    End Function

    ''' <summary>Raises an IOException when a blob call did not work, holding the storage's own exception where there is one.</summary>
    Private Shared Sub CheckBlobResult(ByVal oResult As AzureResult, ByVal oBlob As DocumentBlob)
        If oResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            Throw New IOException("The blob '" & oBlob.Name & "' of '" & oBlob.Container & "': " & oResult.ErrorCode.ToString & ".", oResult.Ex)
        End If
    End Sub

    ''' <summary>Uploads sSource as the blob, with the file name of its record as the blob's FileName.</summary>
    Private Shared Sub StoreBlob(ByVal sSource As String, ByVal oBlob As DocumentBlob)
        CheckBlobResult(AzureFunctions.UploadDocumentToAzure(sSource, oBlob.Name, oBlob.Container, New AzureMetaData From {{"FileName", oBlob.FileName}}), oBlob)
    End Sub

    ''' <summary>Whether the blob exists.</summary>
    Private Shared Function BlobExists(ByVal oBlob As DocumentBlob) As Boolean
        Return AzureFunctions.DocumentExistsInAzure(oBlob.Name, oBlob.Container).ErrorCode = AzureResult.AzureResultCode.Success
    End Function

    ''' <summary>Deletes the blob; a blob that is not there is no error.</summary>
    Private Shared Sub DeleteBlob(ByVal oBlob As DocumentBlob)
        CheckBlobResult(AzureFunctions.DeleteAzureDocument(oBlob.Name, oBlob.Container), oBlob)
    End Sub

    ''' <summary>The blob of a track reference's version as DocumentBlobOf names it, but under the matter nMatterUniqueID (where a moved document was).</summary>
    Private Shared Function MatterDocumentBlob(ByVal nMatterUniqueID As Integer, ByVal nTrackReference As Integer, ByVal nVersion As Integer) As DocumentBlob
        Dim oBlob As DocumentBlob = DocumentBlobOf(nTrackReference, nVersion)
        oBlob.Name = nMatterUniqueID & oBlob.Name.Substring(oBlob.Name.IndexOf("\"c))
        Return oBlob
    End Function

    ''' <summary>
    ''' The blob that holds a track reference's version. A version is kept in the versions container
    ''' only once a newer one is saved, so a version without a blob there is the current one: the
    ''' document's own blob.
    ''' </summary>
    Private Shared Function StoredBlob(ByVal nTrackReference As Integer, ByVal nVersion As Integer) As DocumentBlob
        Dim oBlob As DocumentBlob = DocumentBlobOf(nTrackReference, nVersion)
        If nVersion > 0 AndAlso Not BlobExists(oBlob) Then oBlob = DocumentBlobOf(nTrackReference, 0)
        Return oBlob
    End Function

    ''' <summary>Once a session, before the checkouts are first used: adds those that CheckoutsFile keeps from the last session.</summary>
    Private Shared Sub ReadCheckouts()
        If mbCheckoutsRead Then Exit Sub
        mbCheckoutsRead = True
        Try
            Using oStream As New FileStream(CheckoutsFile, FileMode.Open, FileAccess.Read)
                moCheckouts.AddRange(CType(New Xml.Serialization.XmlSerializer(GetType(List(Of Checkout))).Deserialize(oStream), List(Of Checkout)))
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Keeps the checkouts in CheckoutsFile after a change; where it cannot be written they stay to this session.</summary>
    Private Shared Sub WriteCheckouts()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(CheckoutsFile))
            Using oStream As New FileStream(CheckoutsFile, FileMode.Create, FileAccess.Write)
                Call New Xml.Serialization.XmlSerializer(GetType(List(Of Checkout))).Serialize(oStream, moCheckouts)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>The precedents folder (column PRECEDENTFOLDER of GetPrecedentFolderpath); kept once it is found.</summary>
    Public Shared ReadOnly Property PrecedentsFolder As String
        Get
            If String.IsNullOrEmpty(msPrecedentsFolder) Then msPrecedentsFolder = FirstValue("GetPrecedentFolderpath", "PRECEDENTFOLDER")
            Return msPrecedentsFolder
        End Get
    End Property

    ''' <summary>The document store's root folder (column SCWPFOLDER of GetSCWPFolder); kept once it is found.</summary>
    Public Shared ReadOnly Property SCWPFolder As String
        Get
            If String.IsNullOrEmpty(msSCWPFolder) Then msSCWPFolder = FirstValue("GetSCWPFolder", "SCWPFOLDER")
            Return msSCWPFolder
        End Get
    End Property

    Private Shared Function FirstValue(ByVal sStatement As String, ByVal sColumn As String) As String
        Try
            Using oData As New KHData
                Dim oTable As DataTable = oData.FillDataTableWithoutTransaction(sStatement)
                If oTable.Rows.Count > 0 Then Return oTable.Rows(0)(sColumn).ToString.Trim
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>The path of a document's version on the file share; version 0 is the document itself. FileNotFoundException when no document has the track reference.</summary>
    Public Shared Function DocumentPath(ByVal nTrackReference As Integer, ByVal nVersion As Integer) As String
        Dim sPath As String
        Using oData As New KHData
            Dim oTable As DataTable = oData.FillDataTableWithoutTransaction("SELECT [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TRACKREFERENCE] = ?",
                                                                            New OleDbParameter("@TrackReference", nTrackReference))
            If oTable.Rows.Count = 0 Then Throw New FileNotFoundException("No document has the track reference " & nTrackReference & ".")
            sPath = oTable.Rows(0)("FILEPATH").ToString.Trim
        End Using
        If nVersion > 0 Then
            sPath = Path.Combine(Path.GetDirectoryName(sPath), Path.GetFileNameWithoutExtension(sPath) & "_V" & nVersion & Path.GetExtension(sPath))
        End If
        Return sPath
    End Function

    ''' <summary>Whether the document's version exists: in blob storage, with a track reference, its blob; else the file at sPath.</summary>
    Public Shared Function FileExists(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String) As Boolean
        If UseAzureBlobStorage AndAlso nTrackReference <> 0 Then Return BlobExists(StoredBlob(nTrackReference, nVersion))
        Return File.Exists(sPath)
    End Function

    ''' <summary>As FileExists, with the blob looked for under the matter nMatterUniqueID.</summary>
    Public Shared Function FileExists(ByVal nMatterUniqueID As Integer, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String) As Boolean
        If UseAzureBlobStorage AndAlso nTrackReference <> 0 Then Return BlobExists(MatterDocumentBlob(nMatterUniqueID, nTrackReference, nVersion))
        Return File.Exists(sPath)
    End Function

    ''' <summary>Deletes the document's version: in blob storage, with a track reference, its blob; else the file at sPath, as DeleteFileHard(sPath) does.</summary>
    Public Shared Sub DeleteFileHard(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String)
        If UseAzureBlobStorage AndAlso nTrackReference <> 0 Then
            DeleteBlob(DocumentBlobOf(nTrackReference, nVersion))
        Else
            DeleteFileHard(sPath)
        End If
    End Sub

    ''' <summary>
    ''' Copies a document's version out of the store to sDestination, over a file that is there. In
    ''' blob storage it is downloaded; the first copy of a checked-out version is the checkout's.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sDestination As String)
        If Not UseAzureBlobStorage Then
            LargeFileCopy(DocumentPath(nTrackReference, nVersion), sDestination)
            Exit Sub
        End If
        Dim oBlob As DocumentBlob = StoredBlob(nTrackReference, nVersion)
        CheckBlobResult(AzureFunctions.DownloadDocumentFromAzure(oBlob.Name, oBlob.Container, Path.GetDirectoryName(sDestination), Path.GetFileName(sDestination)), oBlob)
        SyncLock moCheckouts
            ReadCheckouts()
            Dim oCheckout As Checkout = moCheckouts.Find(Function(o) o.TrackReference = nTrackReference AndAlso o.Version = nVersion AndAlso o.Copy Is Nothing)
            If oCheckout IsNot Nothing Then
                oCheckout.Copy = sDestination
                oCheckout.Written = File.GetLastWriteTime(sDestination)
                WriteCheckouts()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores sSource as the document's version: copies it to the path that the store keeps for it,
    ''' or uploads it to its blob. bResult tells whether it worked and oException holds the error
    ''' when it did not.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByRef bResult As Boolean, ByRef oException As Exception)
        bResult = False
        oException = Nothing
        Try
            If UseAzureBlobStorage Then
                StoreBlob(sSource, DocumentBlobOf(nTrackReference, nVersion))
            Else
                LargeFileCopy(sSource, DocumentPath(nTrackReference, nVersion))
            End If
            bResult = True
        Catch ex As Exception
            oException = ex
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the document's current file as its next version (name_Vn.ext) and puts sSource in its
    ''' place; in blob storage the current blob is kept as the next version's blob and sSource
    ''' uploaded in its place. sHandler and sComment say who did it and why; the store has no place
    ''' for them.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(ByVal nTrackReference As Integer, ByVal sSource As String, ByVal sTarget As String, ByVal sHandler As String, ByVal sComment As String)
        If UseAzureBlobStorage Then
            Dim oCurrent As DocumentBlob = DocumentBlobOf(nTrackReference, 0)
            Dim nNext As Integer = 1
            Do While BlobExists(DocumentBlobOf(nTrackReference, nNext))
                nNext += 1
            Loop
            If BlobExists(oCurrent) Then
                Dim sKept As String = Path.GetTempFileName
                CheckBlobResult(AzureFunctions.DownloadDocumentFromAzure(oCurrent.Name, oCurrent.Container, Path.GetDirectoryName(sKept), Path.GetFileName(sKept)), oCurrent)
                StoreBlob(sKept, DocumentBlobOf(nTrackReference, nNext))
                File.Delete(sKept)
            End If
            StoreBlob(sSource, oCurrent)
            Exit Sub
        End If
        Dim sCurrent As String = DocumentPath(nTrackReference, 0)
        Dim nVersion As Integer = 1
        Do While File.Exists(DocumentPath(nTrackReference, nVersion))
            nVersion += 1
        Loop
        If File.Exists(sCurrent) Then LargeFileCopy(sCurrent, DocumentPath(nTrackReference, nVersion))
        If Not String.Equals(Path.GetFullPath(sSource), Path.GetFullPath(sCurrent), StringComparison.OrdinalIgnoreCase) Then
            LargeFileCopy(sSource, sCurrent)
        End If
    End Sub

    ''' <summary>
    ''' The path to open a document from. On the file share the document is opened where it is, so
    ''' this is sFile while it exists, and empty (not checked out) when it does not. In blob storage
    ''' a document with a track reference is checked out to sHandler while its blob exists, and sFile
    ''' is returned: the launch fetches the copy that it opens through FileCopy, and ReviewCheckouts
    ''' checks that copy back in.
    ''' </summary>
    Public Shared Function FileCheckout(ByVal sFile As String, ByVal oOwner As Object, ByVal sHandler As String, ByVal nTrackReference As Integer, ByVal nVersion As Integer) As String
        If UseAzureBlobStorage AndAlso nTrackReference <> 0 Then
            Dim oBlob As DocumentBlob
            Try
                oBlob = StoredBlob(nTrackReference, nVersion)
            Catch
                Return String.Empty
            End Try
            If Not BlobExists(oBlob) Then Return String.Empty
            SyncLock moCheckouts
                ReadCheckouts()
                If Not moCheckouts.Exists(Function(o) o.TrackReference = nTrackReference AndAlso o.Version = nVersion) Then
                    moCheckouts.Add(New Checkout With {.Handler = sHandler, .TrackReference = nTrackReference, .Version = nVersion, .Blob = oBlob})
                    WriteCheckouts()
                End If
            End SyncLock
            Return sFile
        End If
        If File.Exists(sFile) Then Return sFile
        Return String.Empty
    End Function

    ''' <summary>
    ''' Hands back the documents that sHandler has checked out, also those that the last session left
    ''' (see CheckoutsFile); a document opened where it lies on the file share has none. In blob
    ''' storage a checkout whose copy is no longer open is let go of, its copy first checked back in
    ''' (uploaded to the blob) when it was changed after it was fetched; a copy still open, or one
    ''' that could not be uploaded, stays checked out.
    ''' </summary>
    Public Shared Sub ReviewCheckouts(ByVal sHandler As String)
        SyncLock moCheckouts
            ReadCheckouts()
            For Each oCheckout As Checkout In moCheckouts.FindAll(Function(o) o.Handler = sHandler)
                CheckIn(oCheckout)
            Next
        End SyncLock
    End Sub

    ''' <summary>Lets go of a checkout whose copy is no longer open, the copy first uploaded when it was changed; False where it stays checked out.</summary>
    Private Shared Function CheckIn(ByVal oCheckout As Checkout) As Boolean
        If oCheckout.Copy IsNot Nothing AndAlso File.Exists(oCheckout.Copy) Then
            If FileIsInUse(oCheckout.Copy) Then Return False
            Try
                If File.GetLastWriteTime(oCheckout.Copy) <> oCheckout.Written Then StoreBlob(oCheckout.Copy, oCheckout.Blob)
            Catch
                Return False
            End Try
        End If
        moCheckouts.Remove(oCheckout)
        WriteCheckouts()
        Return True
    End Function

    ''' <summary>
    ''' A checked-out copy at sPath is checked in before it is deleted (the program clears its temp
    ''' folders, where the copies lie); an IOException where it stays checked out, so the copy stays.
    ''' </summary>
    Private Shared Sub CheckInCopy(ByVal sPath As String)
        SyncLock moCheckouts
            ReadCheckouts()
            For Each oCheckout As Checkout In moCheckouts.FindAll(Function(o) o.Copy IsNot Nothing AndAlso String.Equals(Path.GetFullPath(o.Copy), Path.GetFullPath(sPath), StringComparison.OrdinalIgnoreCase))
                If Not CheckIn(oCheckout) Then Throw New IOException("The copy '" & sPath & "' is still checked out.")
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Brings the stored copy's properties up to date with the record; on the file share the file is
    ''' the stored copy. A blob's FileName takes the file name of the record's FILEPATH (a renamed
    ''' document keeps its blob). A failure leaves the properties as they were.
    ''' </summary>
    Public Shared Sub UpdateMetaData(ByVal nTrackReference As Integer, ByVal nVersion As Integer)
        If Not UseAzureBlobStorage Then Exit Sub
        Try
            Dim oBlob As DocumentBlob = DocumentBlobOf(nTrackReference, nVersion)
            AzureFunctions.UpdateDocumentMetadataToAzure(oBlob.Name, oBlob.Container, New AzureMetaData From {{"FileName", oBlob.FileName}})
        Catch
        End Try
    End Sub

End Class
