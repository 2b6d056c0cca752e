' Shows a passed file or folder name in this XAML view, closing the hosting window on OK.
Imports System.Windows

Public Class NetworkErrorMessage
    Public Sub New(sFileName As String)
        ' Must run first, because it creates the named elements that the next line sets.
        Me.InitializeComponent()
        rProblematicFolderOrFileName.Text = sFileName
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim _window As Window = Window.GetWindow(Me)
        _window.Close()
    End Sub
End Class
