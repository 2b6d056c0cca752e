''' <summary>
''' The precedent preview in a window of its own beside the generator's dialogs, which show their
''' document in it (DTG). Dock in turns the docked-out preview off (DockOutPreview "no" in the
''' program's registry key) and asks the dialog to take the preview back (DockInPreview).
''' </summary>
Friend Class DockedOutPreview

    Private moDTG As DocumentToGenerate

    Public Event DockInPreview()

    Public Sub New(ByVal oDTG As DocumentToGenerate)
        InitializeComponent()
        DTG = oDTG
    End Sub

    Public Property DTG As DocumentToGenerate
        Get
            Return moDTG
        End Get
        Set(ByVal value As DocumentToGenerate)
            moDTG = value
            If moDTG Is Nothing Then
                pvPreview.Clear()
            Else
                pvPreview.PreviewFile(moDTG.Name, moDTG.FilePathUNC, KHNetDocumentGenerator.GetFileTypeForPreview(moDTG.FilePathUNC), "", 0)
            End If
        End Set
    End Property

    Public Sub SaveWindowState()
        dcLoad.SaveWindowState()
    End Sub

    Private Sub btnDockIn_Click(sender As Object, e As RoutedEventArgs)
        RegCode.GetAppRegistryKey.SetValue("DockOutPreview", "no")
        KHNetDocumentGenerator.ShowDockedOutPreview = "no"
        RaiseEvent DockInPreview()
        If KHNetDocumentGenerator.moDockedOutPreview Is Me Then Close()
    End Sub

    Private Sub DockedOutPreview_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If KHNetDocumentGenerator.moDockedOutPreview Is Me Then KHNetDocumentGenerator.moDockedOutPreview = Nothing
    End Sub

End Class
