''' <summary>
''' Which of the client's contacts a document is generated for (one document each). Skip generates
''' it once without a contact; Maintain opens the host's maintenance of the client's contacts.
''' </summary>
Friend Class ClientContactSelectionDialog
    Inherits SelectionWindow

    Private ReadOnly msCaseCode As String

    Public Property SelectedClientContacts As List(Of ClientContact)

    Public Sub New(ByVal sCaseCode As String, ByVal oDTG As DocumentToGenerate)
        msCaseCode = sCaseCode
        Title = "Select " & KHNetDocumentGenerator.ClientLabel & " contacts"
        tbPrompt.Text = "Generate """ & oDTG.Name & """ for which " & KHNetDocumentGenerator.ClientLabel & " contacts?"
        btnMaintain.Content = "Maintain..."
        lbItems.ItemsSource = ClientContact.ListClients(msCaseCode)
    End Sub

    Protected Overrides Sub Maintain()
        KHNetDocumentGenerator.RaiseMaintainClientContacts(Me)
        lbItems.ItemsSource = ClientContact.ListClients(msCaseCode)
    End Sub

    Protected Overrides Function Accept() As Boolean
        SelectedClientContacts = CType(lbItems.ItemsSource, List(Of ClientContact)).FindAll(Function(o) o.Selected)
        Return SelectedClientContacts.Count > 0
    End Function

End Class

''' <summary>
''' Which of the client's contacts a list field (sequencer @, @&amp; or @r followed by ?) names; they
''' stay Selected. A report (@r?) shows them all, chosen.
''' </summary>
Friend Class MultiSelectClientContacts
    Inherits SelectionWindow

    Public Sub New(ByVal oParticipants As List(Of ClientContact), ByVal sSequencerType As String, ByVal sCode As String, ByVal sPrefix As String)
        Title = "Select " & KHNetDocumentGenerator.ClientLabel & " contacts"
        tbPrompt.Text = "The " & KHNetDocumentGenerator.ClientLabel & " contacts for " & sPrefix & sCode & ":"
        ShowParticipants(oParticipants, sSequencerType)
    End Sub

End Class
