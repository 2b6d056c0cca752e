''' <summary>
''' The document generator (025) asks the program, through its shared events, for what only the
''' program can do during a generation: missing fields, associates, client contacts, popup
''' paragraphs, precedents, Document Assist and system functions. The main window joins them once
''' when it loads (DatabaseWindow.DocumentGenerator.vb).
''' </summary>
Partial Public Class Globals

    Private Shared mbDocumentGeneratorJoined As Boolean

    Friend Shared Sub JoinDocumentGeneratorEvents()
        If mbDocumentGeneratorJoined Then Exit Sub
        mbDocumentGeneratorJoined = True
        AddHandler TelleVia.KHNetDocumentGenerator.PromptForMissingUDF, AddressOf PromptForMissingUDF
        AddHandler TelleVia.KHNetDocumentGenerator.PromptForMissingAUD, AddressOf PromptForMissingAUD
        AddHandler TelleVia.KHNetDocumentGenerator.MaintainCaseAssociates, AddressOf MaintainCaseAssociates
        AddHandler TelleVia.KHNetDocumentGenerator.EditCaseAssociate, AddressOf EditCaseAssociate
        AddHandler TelleVia.KHNetDocumentGenerator.MaintainClientContacts, AddressOf MaintainClientContacts
        AddHandler TelleVia.KHNetDocumentGenerator.EditClientContact, AddressOf EditClientContact
        AddHandler TelleVia.KHNetDocumentGenerator.MaintainPopupParagraphs, AddressOf MaintainPopupParagraphs
        AddHandler TelleVia.KHNetDocumentGenerator.LaunchPrecedent, AddressOf LaunchPrecedent
        AddHandler TelleVia.KHNetDocumentGenerator.StartDocAssist, AddressOf StartDocAssist
        AddHandler TelleVia.KHNetDocumentGenerator.DoSysFunction, AddressOf DoSysFunction
        AddHandler TelleVia.KHNetDocumentGenerator.ErrorUpdatingPrecedent, AddressOf ErrorUpdatingPrecedent
        AddHandler TelleVia.KHNetDocumentGenerator.CreateCaseAssociateType, AddressOf CreateCaseAssociateType
    End Sub

End Class
