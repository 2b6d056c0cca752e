' Shows a PDF file in a preview control and reports any preview failure both to the user and to
' the error log.
Imports DevExpress
Imports System.Windows.Forms.DialogResult
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Serialization
Imports DevExpress.Office.Utils
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.TreeList
Imports devexpress.xtrareports.ui
Imports DevExpress.Xpf.Reports.UserDesigner
Imports DevExpress.DXperience.Demos
Imports DevExpress.XtraReports.Extensions
Partial Public Class PDFViewer
    Private objFileName As String
    Sub New(ByVal fileName As String)
        InitializeComponent()
        objFileName = fileName
        Try
            ' The file path is passed as both of the first two arguments, with an empty string as
            ' the third.
            pvPreview.PreviewFile(fileName, fileName, "")
        Catch ex As Exception
            ' Any exception from previewing is caught here, so construction still completes; the
            ' user sees a message box first, then ErrorLog records the exception.
            MessageBox.Show("Sorry, unable to preview this PDF.", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim objError As New ErrorLog
            objError.LogError(ex)
        End Try
    End Sub
    
    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub UserControl_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub
End Class
