' Lets the user enter a new address for the license web service and tests it before storing it.
' The click handler builds a client at the typed URL and makes one probe call. Only if that call
' returns is the address written into the endpoint element of the executable's .config file.
' Saving then warns that a restart is needed and kills every process with the matching name, so
' the new address takes effect on the next start.
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml
Imports System.Reflection
Imports DevExpress.Xpf.Editors
Public Class ValidateService

    ''' <summary>
    ''' The // steps match at any depth. SelectSingleNode takes the first match, so with several
    ''' client endpoints only the first one is rewritten.
    ''' </summary>
    Private Shared NodePath As String = "//system.serviceModel//client//endpoint"
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub btnok_Click(sender As Object, e As RoutedEventArgs) Handles btnok.Click
        Try
            Dim Client As New LicenceService.Service1Client()
            Dim oo = Client.Endpoint.Address
            Dim Address As Object = oo
            ' The builder copies the configured address and replaces only its Uri. This keeps any
            ' identity or headers from the config.
            Dim ServiceAddress As New System.ServiceModel.EndpointAddressBuilder(CType(Address, System.ServiceModel.EndpointAddress))
            ServiceAddress.Uri = New Uri(txtURL.Text)
            Client = New LicenceService.Service1Client("BasicHttpBinding_IService11", ServiceAddress.ToEndpointAddress)

            Try
                ' An empty serial is sent only to see whether the service answers, and the result
                ' is not used. Any other exception falls to the outer Catch, which shows the same
                ' message.
                Dim oo1 = Client.GetLicenseKeyBySerial("")
            Catch vx As System.ServiceModel.EndpointNotFoundException
                Errorlabel.Content = "*Invalid license service URL"
                Exit Sub
            End Try
            SaveEndpointAddress(txtURL.Text) 'save the url in config
        Catch
            Errorlabel.Content = "*Invalid license service URL"
            Exit Sub
        End Try
        ' This point is reached only after a successful probe and save.
        Errorlabel.Content = ""
        Me.Close()
    End Sub
    Public Sub SaveEndpointAddress(endpointAddress As String)
        Dim xml As XmlDocument = loadConfigDocument()
        Dim node As XmlNode = xml.SelectSingleNode(NodePath)

        If node Is Nothing Then
            Throw New InvalidOperationException("Error. Could not find endpoint node in config INI.")
        End If

        Try
            ' If the endpoint has no address attribute, the indexer returns Nothing and this line
            ' throws. The error is rethrown to btnok_Click, which then reports the URL as invalid.
            node.Attributes("address").Value = endpointAddress
            xml.Save(getConfigFilePath())
            Dim NewButtonCaptions As New List(Of String)
            NewButtonCaptions.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Call Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RestartApplication"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, NewButtonCaptions, Nothing, 1)
            ' Runs only after the warning dialog returns, so the user sees the message first.
            KillProcess()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub KillProcess()
        Try
            ' The match is on process name without extension. Every instance is killed, including
            ' this one if it carries that name.
            Dim p As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("DorreRa")
            For Each p1 In p
                p1.Kill()
            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Shared Function loadConfigDocument() As XmlDocument
        Try
            Dim xml As New XmlDocument()

            xml.Load(getConfigFilePath)
            Return xml
        Catch ex As System.IO.FileNotFoundException
            ' Only a missing file is wrapped. Malformed XML throws unchanged.
            Throw New Exception("No configuration file found.", ex)
        End Try
    End Function

    Private Shared Function getConfigFilePath() As String
        ' For example, "App.exe" gives "App.exe.config", the file .NET reads configuration from.
        Return Assembly.GetExecutingAssembly().Location + ".config"
    End Function

    Private Sub Image_MouseUp_1(sender As Object, e As MouseButtonEventArgs)
        ' Closes the dialog without testing or saving the typed URL.
        Me.Close()
    End Sub

End Class
