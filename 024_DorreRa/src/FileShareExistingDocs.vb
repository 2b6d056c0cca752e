''' <summary>
''' Caches the documents of the current matter per document folder so that repeated lookups do not
''' reload the folder. Reset must run before any lookup, because the outer dictionary is only
''' created there. On a folder's first lookup, SetDocFolder loads its document list and indexes it
''' by TrackReference. If the loader returns Nothing, nothing is cached, so the next lookup tries
''' the load again. GetDocument can then find a document either by exact TrackReference or by a
''' case-insensitive match on its name plus the extension of its file path.
''' </summary>
Public Class FileShareExistingDocs
    Private Shared moDocFolders As Dictionary(Of Integer, Dictionary(Of Integer, DocumentListItem))

    Public Shared Sub Reset()
        moDocFolders = New Dictionary(Of Integer, Dictionary(Of Integer, DocumentListItem))
    End Sub
    Private Shared Sub SetDocFolder(ByVal nDocFolderID As Integer)
        Dim oDocFolder As Dictionary(Of Integer, DocumentListItem)
        If Not moDocFolders.ContainsKey(nDocFolderID) Then
            Dim oDocList As List(Of DocumentListItem)

            oDocList = DocumentListItem.GetDocumentList(Globals.oMainWindow.moCurrentMatter, nDocFolderID, 0, 0, Nothing)
            If Not oDocList Is Nothing Then
                oDocFolder = New Dictionary(Of Integer, DocumentListItem)
                For Each oDocument As DocumentListItem In oDocList
                    oDocFolder.Add(oDocument.TrackReference, oDocument)
                Next
                moDocFolders.Add(nDocFolderID, oDocFolder)
            End If
        End If
    End Sub

    Public Shared Function GetDocument(ByVal nDocFolderID As Integer, ByVal nTrackReference As Integer) As DocumentListItem
        If Not moDocFolders.ContainsKey(nDocFolderID) Then
            SetDocFolder(nDocFolderID)
        End If
        If Not moDocFolders.ContainsKey(nDocFolderID) Then
            GetDocument = Nothing
        Else
            If Not moDocFolders(nDocFolderID).ContainsKey(nTrackReference) Then
                GetDocument = Nothing
            Else
                GetDocument = moDocFolders(nDocFolderID).Item(nTrackReference)
            End If
        End If
    End Function

    Public Shared Function GetDocument(ByVal nDocFolderID As Integer, ByVal sFilename As String) As DocumentListItem
        If Not moDocFolders.ContainsKey(nDocFolderID) Then
            SetDocFolder(nDocFolderID)
        End If
        If Not moDocFolders.ContainsKey(nDocFolderID) Then
            GetDocument = Nothing
        Else
            For Each oDocument As DocumentListItem In moDocFolders(nDocFolderID).Values
                If (oDocument.DocumentName & System.IO.Path.GetExtension(oDocument.FilePath)).ToLower = sFilename.ToLower Then
                    GetDocument = oDocument
                    Exit Function
                End If
            Next
            GetDocument = Nothing
        End If
    End Function
End Class
