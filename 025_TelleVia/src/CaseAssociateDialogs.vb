''' <summary>
''' Which associates of a type a document is generated for (one document each). Skip generates it
''' once without an associate; Add opens the host's maintenance of the case's associates.
''' </summary>
Friend Class CaseAssociateSelectionDialog
    Inherits SelectionWindow

    Private ReadOnly msCaseCode As String
    Private ReadOnly msConType As String
    Private ReadOnly mbSelected As Boolean

    Public Property SelectedCaseAssociates As List(Of CaseAssociate)

    Public Sub New(ByVal sCaseCode As String, ByVal sConType As String, ByVal oDTG As DocumentToGenerate, ByVal bSelected As Boolean)
        msCaseCode = sCaseCode
        msConType = sConType
        mbSelected = bSelected
        Title = "Select " & KHNetDocumentGenerator.AssociateLabel & "s"
        tbPrompt.Text = "Generate """ & oDTG.Name & """ for which " & KHNetDocumentGenerator.AssociateLabel & "s of type """ & CaseAssociate.GetConTypeDescription(sConType) & """?"
        btnMaintain.Content = "Add..."
        lbItems.ItemsSource = CaseAssociate.ListAssociates(msCaseCode, msConType, mbSelected)
    End Sub

    Protected Overrides Sub Maintain()
        Dim sNewCode As String = String.Empty
        Dim sNewType As String = String.Empty
        KHNetDocumentGenerator.RaiseMaintainCaseAssociates(Me, msConType, 0, sNewCode, sNewType)
        lbItems.ItemsSource = CaseAssociate.ListAssociates(msCaseCode, msConType, mbSelected)
    End Sub

    Protected Overrides Function Accept() As Boolean
        SelectedCaseAssociates = CType(lbItems.ItemsSource, List(Of CaseAssociate)).FindAll(Function(o) o.Selected)
        Return SelectedCaseAssociates.Count > 0
    End Function

End Class

''' <summary>
''' Which of the associates a list field (sequencer @, @&amp; or @r followed by ?) names; they stay
''' Selected. A report (@r?) shows them all, chosen.
''' </summary>
Friend Class MultiSelectCaseAssociates
    Inherits SelectionWindow

    Public Sub New(ByVal oParticipants As List(Of CaseAssociate), ByVal sSequencerType As String, ByVal sConCode As String, ByVal sRemainingText As String, ByVal sPrefix As String)
        Title = "Select " & KHNetDocumentGenerator.AssociateLabel & "s"
        tbPrompt.Text = "The " & KHNetDocumentGenerator.AssociateLabel & "s of type """ & sConCode & """ for " & sPrefix & sRemainingText & ":"
        ShowParticipants(oParticipants, sSequencerType)
    End Sub

End Class
