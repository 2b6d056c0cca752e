Imports System.Data
Imports System.Data.OleDb
Imports EvlavelData

''' <summary>
''' The members that reach a document by its track reference, and the settings that the document
''' store reads from the database. A document lives on the file share at the FILEPATH of its
''' [dbo].[DiaryAttachments] row; version n of it sits beside it as name_Vn.ext.
''' </summary>
Partial Public Class NetworkSecurity

    Private Shared mnUseAzureBlobStorage As Integer
    Private Shared msPrecedentsFolder As String = String.Empty
    Private Shared msSCWPFolder As String = String.Empty

    ''' <summary>
    ''' The setting UseAzureBlobStorage, read once through ky_NETGetSettings; only "True" turns it on,
    ''' and a failed read leaves it off.
    ''' </summary>
    Public Shared ReadOnly Property UseAzureBlobStorage As Boolean
        Get
            If mnUseAzureBlobStorage = 0 Then
                mnUseAzureBlobStorage = 2
                Try
                    Using oData As New KHData
                        Dim oTable As DataTable = oData.FillDataTable("[dbo].[ky_NETGetSettings]", {New OleDbParameter("@keyname", "UseAzureBlobStorage")}, False)
                        If oTable.Rows.Count > 0 AndAlso oTable.Rows(0)("KeyValue").ToString.Trim = "True" Then mnUseAzureBlobStorage = 1
                    End Using
                Catch
                End Try
            End If
            Return mnUseAzureBlobStorage = 1
        End Get
    End Property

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

    ''' <summary>Whether the document at sPath exists.</summary>
    Public Shared Function FileExists(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    Public Shared Function FileExists(ByVal nMatterUniqueID As Integer, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    Public Shared Sub DeleteFileHard(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String)
        DeleteFileHard(sPath)
    End Sub

    ''' <summary>Copies a document's version out of the store to sDestination, over a file that is there.</summary>
    Public Shared Sub FileCopy(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sDestination As String)
        LargeFileCopy(DocumentPath(nTrackReference, nVersion), sDestination)
    End Sub

    ''' <summary>
    ''' Stores sSource as the document's version: copies it to the path that the store keeps for it.
    ''' bResult tells whether it worked and oException holds the error when it did not.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByRef bResult As Boolean, ByRef oException As Exception)
        bResult = False
        oException = Nothing
        Try
            LargeFileCopy(sSource, DocumentPath(nTrackReference, nVersion))
            bResult = True
        Catch ex As Exception
            oException = ex
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the document's current file as its next version (name_Vn.ext) and puts sSource in its
    ''' place. sHandler and sComment say who did it and why; the file share has no place for them.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(ByVal nTrackReference As Integer, ByVal sSource As String, ByVal sTarget As String, ByVal sHandler As String, ByVal sComment As String)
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
    ''' this is sFile while it exists, and empty (not checked out) when it does not.
    ''' </summary>
    Public Shared Function FileCheckout(ByVal sFile As String, ByVal oOwner As Object, ByVal sHandler As String, ByVal nTrackReference As Integer, ByVal nVersion As Integer) As String
        If File.Exists(sFile) Then Return sFile
        Return String.Empty
    End Function

    ''' <summary>Hands back the documents that sHandler has checked out; a document opened where it lies on the file share has none.</summary>
    Public Shared Sub ReviewCheckouts(ByVal sHandler As String)
    End Sub

    ''' <summary>Brings the stored copy's properties up to date with the record; on the file share the file is the stored copy.</summary>
    Public Shared Sub UpdateMetaData(ByVal nTrackReference As Integer, ByVal nVersion As Integer)
    End Sub

End Class
