''' <summary>
''' The document preview undocked from a page (documents, brief, diary) into its own window: the
''' page shows its documents here while it is open, and docks the preview again when it closes.
''' </summary>
Public Class PreviewDialog
    Implements IDisposable

    Public Event DockToggle()
    Public Event OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer)
    Public Event Refocus()
    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()

    Public Sub New()
        InitializeComponent()
        pvPreview.Pinned = True
        pvPreview.ShowDockIcon = True
    End Sub

    Public Property PreviewTempSubfolder As String
        Get
            Return pvPreview.PreviewTempSubfolder
        End Get
        Set(value As String)
            pvPreview.PreviewTempSubfolder = value
        End Set
    End Property

    Public Sub PreviewFile(ByVal sDocName As String, ByVal sFilePath As String, ByVal sType As String, ByVal sIMDocID As String, ByVal nTrackReference As Integer)
        pvPreview.PreviewFile(sDocName, sFilePath, sType, sIMDocID, nTrackReference)
    End Sub

    Public Sub Clear()
        pvPreview.Clear()
    End Sub

    Private Sub pvPreview_DockToggle() Handles pvPreview.DockToggle
        RaiseEvent DockToggle()
    End Sub

    Private Sub pvPreview_OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer) Handles pvPreview.OpenDocument
        RaiseEvent OpenDocument(sIMDocID, sFilePath, sType, sDocName, nTrackReference)
    End Sub

    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        RaiseEvent Refocus()
    End Sub

    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        RaiseEvent ShowNextDocument()
    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        RaiseEvent ShowPreviousDocument()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            pvPreview.Clear()
        Catch
        End Try
    End Sub

End Class
