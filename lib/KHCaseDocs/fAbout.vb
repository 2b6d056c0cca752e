Imports ComponentLogon
Imports EvlavelData

''' <summary>
''' The add-ins' About box: the add-in's name and version, the Office host's version, the Case
''' database and the handler logged on.
''' </summary>
Public Class fAbout

    Public Sub New(ByVal oApp As Object, ByVal sProductName As String, ByVal sVersion As String)
        InitializeComponent()
        Me.Text = "About " & sProductName
        lblProduct.Text = sProductName
        lblVersion.Text = "Version " & sVersion
        Try
            lblHost.Text = "Office " & CStr(oApp.Version)
        Catch
            lblHost.Text = String.Empty
        End Try
        Using oData As New KHData
            lblDatabase.Text = CaseDoc.CaseLabel & " database: " & oData.EvlavelServer & "\" & oData.EvlavelDatabase
        End Using
        lblHandler.Text = "Handler: " & LogonHandler.sHandler
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
