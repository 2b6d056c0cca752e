Imports System.Windows

''' <summary>
''' The Help tab's version information (RibbonBarHelp, gHelp_About): the program's name and
''' version and the name its licence is registered to.
''' </summary>
Public Class AboutWindow

    Public Sub New()
        InitializeComponent()
        Dim oName As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly().GetName()
        txtProduct.Text = oName.Name
        txtVersion.Text = "Version No: " & oName.Version.ToString()
        If Not String.IsNullOrEmpty(Globals.gLicensedName) Then txtLicensedTo.Text = Globals.gLicensedName.Trim()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Close()
    End Sub

End Class
