' Prepares working copies of precedent documents and fills in their fields. Each public entry logs
' on, loads the context key, supervisor status and case details into shared fields, and builds a
' DocumentToGenerate list. It passes the list to the six-argument GetDocumentsToGenerate, which
' reads field ids from the docx, xlsx or sdlt parts of TempFile, prompts for missing values, makes
' one copy per associate or contact, parses, and writes the results into a fresh TempGenFile.
' TempFile must already be set, either by PrepareDocuments or, for SDLT, directly. The shared Redo
' and HardCancel flags carry restart and cancel requests back to the entry loops.
Imports System.Data.SqlClient
Imports System.Net.Dns
Imports ComponentLogon.ADCheck
Imports ComponentLogon.ComponentLogon
Imports Ionic.Zip
Imports EvlaVel
Imports EvlaVel.KHCaseAssociate
Imports EvlaVel.KHCaseSecurity
Imports EvlaVel.KHCalendarEvent
Imports EvlaVel.KHClientContact
Imports EvlaVel.KHContactTerms
Imports EvlaVel.KHDocManagerGlobals
Imports EvlaVel.KHImportExport
Imports EvlaVel.KHLinkedItem
Imports EvlaVel.KHTagParagraphs
Imports EvlaVel.KHPrecedentsInFolder
Imports EvlaVel.KHShortcuts
Imports EvlaVel.KHUser
Imports EvlaVel.KHUserDefinedField
Imports EvlaVel.KHWordInterop
Imports KHCommonControls.Screen
Imports KHPreviewControl
Imports KHNetworkSecurity
Imports TelleVia.DocumentDispatcher
Imports System.Diagnostics.Process
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Data
Imports System.Xaml
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports ComponentLogon
Imports EvlavelData
Imports KHDocManager
Imports KHSkins
Imports KHCommonControls
' KHPreviewControl holds a Globals and a RegCode of its own; the generator's are KHCommonControls'.
Imports Globals = KHCommonControls.Globals
Imports RegCode = KHCommonControls.RegCode
Imports KHAzureFunctions
Imports System.Text
Imports System.Windows
Imports System.Xml
Imports EvlavelCOMInterfaces
Imports KHNetComplexProcessing
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Threading
Imports TelleVia.UDFParsing
Imports System.IO.Packaging
Imports ComponentLogon.DocLogon
Imports TelleVia.UserDefinedFunctions
Imports KHCommonControls.AutoText
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHNetCls2
Imports KeyholeNetDoc
Imports System.Security.Cryptography
' Xml is System.Xml, not System.Security.Cryptography.Xml.
Imports Xml = System.Xml
Imports System.Reflection

Partial Public Class KHNetDocumentGenerator

#Region "Declarations"

    ''' <summary>
    ''' Discard sets this shared data object back to Nothing.
    ''' </summary>
    Friend Shared moData As EvlavelData.KHData
    ''' <summary>
    ''' Cache behind EvlavelTempFolderPath. It is filled only after every folder level exists, so a
    ''' failed lookup leaves it empty and the property tries again on the next read.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String = String.Empty
    ''' <summary>
    ''' Cache behind EvlavelApplicationFolderPath, with the same fill-on-success rule.
    ''' PrepareDocuments compares precedent paths against this folder to decide whether a file
    ''' already lies inside the local cache.
    ''' </summary>
    Private Shared msEvlavelApplicationFolderPath As String
    ''' <summary>
    ''' Cache behind EvlavelDocGenFolderPath. PrepareDocuments reads this field directly, not the
    ''' property, when it works out a precedent's subfolder.
    ''' </summary>
    Private Shared msEvlavelDocGenFolderPath As String
    ''' <summary>
    ''' Value read by GetCK. HashString appends it to the HMAC key, so GetCK has to run before
    ''' GetSupervisorStatusAndPrivileges for the supervisor hash to match.
    ''' </summary>
    Private Shared ContextKey As String = String.Empty
    ''' <summary>
    ''' Three-state cache for IsSupervisor: 0 means not looked up yet, 1 means supervisor, 2 means
    ''' not a supervisor.
    ''' </summary>
    Private Shared mnIsSupervisor As Integer = 0
    Private Shared msCurrentHandler As String = String.Empty
    ''' <summary>
    ''' Privilege bits taken from the BitWiseID column, or MaxPrivileges for a supervisor.
    ''' </summary>
    Private Shared mnPrivileges As Int64 = 0
    ''' <summary>
    ''' -1 has every bit set in a two's-complement Int64, so a supervisor passes any bitwise
    ''' privilege test.
    ''' </summary>
    Private Const MaxPrivileges As Int64 = -1
    ''' <summary>
    ''' One docked-out preview window shared by the whole process. DoDockout creates it, and each
    ''' public entry closes it and sets it back to Nothing when the entry finishes.
    ''' </summary>
    Friend Shared moDockedOutPreview As DockedOutPreview
    ''' <summary>
    ''' Registry text, 'yes' or 'no'. Each public entry re-reads it from the DockOutPreview value
    ''' with 'no' as the default, and DoDockout writes 'yes'.
    ''' </summary>
    Friend Shared ShowDockedOutPreview As String = "yes"
    ''' <summary>
    ''' Set by each public entry from GetCaseCode and GetCaseDetails before parsing, so other
    ''' classes can read the current case during a run. They keep the last run's values afterwards.
    ''' </summary>
    Friend Shared CaseCode As String
    Friend Shared ClientName As String
    Friend Shared MatterDescription As String
    ''' <summary>
    ''' Documents keyed by Guid awaiting disposal; Cleanup disposes and removes every entry.
    ''' </summary>
    Friend Shared moGarbage As New Dictionary(Of Guid, DocumentToGenerate)

    ''' <summary>
    ''' Display words spliced into the message boxes shown when a case has no associates of a type,
    ''' giving text such as 'There are no Associates of this type for this Case'.
    ''' </summary>
    Public Shared CaseLabel As String = "Case"
    Public Shared ClientLabel As String = "Client"
    Public Shared MatterLabel As String = "Matter"
    Public Shared AssociateLabel As String = "Associate"

    ''' <summary>
    ''' When True, PromptForMissingUDFs and PromptForMissingAUDs ask whether to continue before
    ''' prompting, and a Cancel there sets HardCancelC. GetDocumentsToGenerate(owner, action) resets
    ''' it to False on entry.
    ''' </summary>
    Public Shared RepeatAfterListChange As Boolean = False

    ''' <summary>
    ''' Set during parsing when the whole selection and parse must be repeated. The public entries
    ''' clear it at the top of each pass and loop while it is True.
    ''' </summary>
    Friend Shared Property Redo As Boolean = False
    ''' <summary>
    ''' Counts placeholder associates inserted for '??' fields on a case with none of that type. A
    ''' non-zero value after parsing makes the pipeline return Nothing with Redo set, so the run
    ''' starts again from selection.
    ''' </summary>
    Friend Shared Property HardCancelA As Integer = 0
    ''' <summary>
    ''' Set to 2 when a '99' field finds no associates and the user accepts the prompt. After
    ''' parsing it is reset to 0 and Redo is set, which restarts the run.
    ''' </summary>
    Friend Shared Property HardCancelB As Integer = 0
    ''' <summary>
    ''' Set when the user cancels the missing-value warning. The pipeline stages then return early,
    ''' and GetDocumentsToGenerate(owner, action) closes every progress bar and returns Nothing.
    ''' </summary>
    Friend Shared Property HardCancelC As Boolean = False

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised once for each FIELDNAME row returned by GetMissingOrMustPromptUDFs, so a handler can
    ''' ask the user for that UDF value.
    ''' </summary>
    Public Shared Event PromptForMissingUDF As PromptForMissingUDFEventHandler

    ''' <summary>
    ''' Raised once per row from GetMissingOrMustPromptAUDs, with the field name, the associate type
    ''' and the number converted to an integer.
    ''' </summary>
    Public Shared Event PromptForMissingAUD As PromptForMissingAUDEventHandler

    ''' <summary>
    ''' Raised through RaiseMaintainCaseAssociates. The last two arguments are ByRef, so a handler
    ''' can hand back the code and type of a newly added associate.
    ''' </summary>
    Public Shared Event MaintainCaseAssociates As MaintainCaseAssociatesEventHandler

    ''' <summary>
    ''' Raised through RaiseEditCaseAssociate with the name code, the associate type and the
    ''' sequence of the associate to edit.
    ''' </summary>
    Public Shared Event EditCaseAssociate As EditCaseAssociateEventHandler

    ''' <summary>
    ''' Raised through RaiseMaintainClientContacts with only the owner window.
    ''' </summary>
    Public Shared Event MaintainClientContacts As MaintainClientContactsEventHandler

    ''' <summary>
    ''' Raised through RaiseEditClientContact, which forwards the contact code and every contact
    ''' detail in a fixed order.
    ''' </summary>
    Public Shared Event EditClientContact As EditClientContactEventHandler

    ''' <summary>
    ''' Raised through RaiseMaintainPopupParagraphs.
    ''' </summary>
    Public Shared Event MaintainPopupParagraphs As MaintainPopupParagraphsEventHandler

    ''' <summary>
    ''' Raised through RaiseLaunchDocument with the file the handler should open.
    ''' </summary>
    Public Shared Event LaunchPrecedent As LaunchPrecedentEventHandler

    ''' <summary>
    ''' Raised through RaiseStartDocAssist, and only when the handler may use Document Assists.
    ''' </summary>
    Public Shared Event StartDocAssist As StartDocAssistEventHandler
    ' Message to inform DocMgr to refocus on Edit screen
    Friend Shared Event Refocus As RefocusEventHandler


    ' Perform WorkFlow Steps
    Public Shared Event DoSysFunction As DoSysFunctionEventHandler

    ' Events to generate the progress bar
    Public Shared Event ShowPrepareProgress As ShowPrepareProgressEventHandler

    ''' <summary>
    ''' Raised by PrepareDocuments with the 1-based position among the included documents and the
    ''' count of included documents, for example 2 of 5. Excluded documents are not counted.
    ''' </summary>
    Public Shared Event ChangePrepareProgress As ChangePrepareProgressEventHandler

    ''' <summary>
    ''' Raised once when PrepareDocuments has worked through its list.
    ''' </summary>
    Public Shared Event ClosePrepareProgress As ClosePrepareProgressEventHandler

    ''' <summary>
    ''' Raised at the start of the parse pipeline. ChangeParseProgress then reports fixed stages 1
    ''' to 8 of 8, not documents.
    ''' </summary>
    Public Shared Event ShowParseProgress As ShowParseProgressEventHandler

    ''' <summary>
    ''' Raised with the stage number and 8 as the total at each stage boundary of the parse
    ''' pipeline.
    ''' </summary>
    Public Shared Event ChangeParseProgress As ChangeParseProgressEventHandler

#End Region

#Region "Events"

#Region " Close ParseProgress "

    ''' <summary>
    ''' Raised on every exit of the parse pipeline, including cancels and restarts.
    ''' GetDocumentsToGenerate(owner, action) raises it again on a hard cancel, so a handler can
    ''' receive it twice in a row.
    ''' </summary>
    Public Shared Event CloseParseProgress As CloseParseProgressEventHandler

#End Region

#Region " Close GenerateProgress "

    ''' <summary>
    ''' Raised by InsertUDFsForDocumentsToGenerate before it copies and fills the included
    ''' documents.
    ''' </summary>
    Public Shared Event ShowGenProgress As ShowGenProgressEventHandler

    ''' <summary>
    ''' Reports position and total over the included documents only, like the prepare progress.
    ''' </summary>
    Public Shared Event ChangeGenProgress As ChangeGenProgressEventHandler

    ''' <summary>
    ''' Raised once after every included document has been copied and filled. It is also raised on a
    ''' hard cancel by GetDocumentsToGenerate(owner, action).
    ''' </summary>
    Public Shared Event CloseGenProgress As CloseGenProgressEventHandler

#End Region

#Region " Error Updating Precedent "

    ''' <summary>
    ''' Raised by PrepareDocuments when converting a precedent in place returns an error code. The
    ''' document is still prepared from the earlier conversion's output.
    ''' </summary>
    Public Shared Event ErrorUpdatingPrecedent As ErrorUpdatingPrecedentEventHandler

#End Region

#Region " Create CaseAssociate Type "

    ''' <summary>
    ''' Raised through RaiseCreateCaseAssociateType, and the handler reports success through the
    ''' ByRef argument.
    ''' </summary>
    Public Shared Event CreateCaseAssociateType As CreateCaseAssociateTypeEventHandler

#End Region

#End Region


    ''' <summary>
    ''' Builds a one-document list around an XML file made from the SDLT form's stored field values
    ''' and runs it through the parse pipeline. Unlike the other entries, it shows no selection or
    ''' naming dialog and does not loop on Redo. It skips PrepareDocuments because it sets TempFile
    ''' itself. Returns Nothing when logon fails.
    ''' </summary>
    Public Shared Function GetSDLTsToGenerate(ByVal oOwner As System.Windows.Window, ByVal nSDLTFormID As Integer, ByVal nActionID As Integer) As System.Collections.Generic.List(Of DocumentToGenerate)

        BusyOrNot.SetBusy()

        'show preview if docked out
        ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

        ' A failed logon returns Nothing rather than an empty list, so callers must check for
        ' both.
        If Not LogonHandler.LogonToEvlavel("DorreRa") Then Return Nothing
        ' GetCK must come before GetSupervisorStatusAndPrivileges, because the supervisor hash is
        ' keyed with the context key it loads.
        GetCK()
        ' The handler is stored before the supervisor lookup, which queries by it.
        msCurrentHandler = LogonHandler.sHandler

        'get PrivacyStatus and Supervisor status
        GetSupervisorStatusAndPrivileges()

        'get the casecode
        Dim sCAseCode As String = String.Empty
        Try
            ' Any failure leaves the case code empty. The case details lookup then runs with an
            ' empty case, and the client name and matter stay blank.
            sCAseCode = GetCaseCode(nActionID)
        Catch

        End Try

        'get the case details
        Dim sMatter As String = String.Empty
        Dim sClientRef As String = String.Empty
        Dim sClientName As String = String.Empty
        ' GetCaseDetails writes its ByRef outputs only when the query returns usable rows, so
        ' otherwise they stay empty.
        GetCaseDetails(sCAseCode, sClientName, sMatter)
        ' Copied to shared fields so code outside this method can read the current case while the
        ' run is in progress.
        CaseCode = sCAseCode
        ClientName = sClientName
        MatterDescription = sMatter

        'define document to generate
        Dim oDocumentsToGenerate As New System.Collections.Generic.List(Of DocumentToGenerate)
        ' One item per SDLT field. Every item carries the same form name, so the first item names
        ' the document.
        Dim oSDLTItems As Generic.List(Of SDLTItem) = SDLTItem.ListSDLTItems(nSDLTFormID)
        ' The single output document. It is saved into a new GUID-named temp folder, so SDLT.sdlt
        ' never collides with an earlier run's file.
        Dim oSDLTDocumentToGenerate As New DocumentToGenerate

        'get the path of the temporary folder
        Dim sTempFolder As String = CreateATempFolder(False)

        'create sdlt xml document
        Dim oSDLTDocument As New Xml.XmlDocument()
        ' The declaration takes the UTF-8 web name, 'utf-8', as its encoding, and XmlDocument.Save
        ' writes the file in the declared encoding.
        Dim oSDLTNewXmlDeclaration As Xml.XmlDeclaration = oSDLTDocument.CreateXmlDeclaration("1.0", Nothing, Nothing)
        oSDLTNewXmlDeclaration.Encoding = System.Text.Encoding.UTF8.WebName
        oSDLTDocument.AppendChild(oSDLTNewXmlDeclaration)

        ' The file has an SDLTXML root holding one SDLT element. That element has one child per
        ' field, named after the field and carrying isText and Value attributes.
        Dim oSDLTNewRootNode As Xml.XmlElement = oSDLTDocument.CreateElement("SDLTXML")
        oSDLTDocument.AppendChild(oSDLTNewRootNode)

        Dim oSDLTNewElement As Xml.XmlElement = oSDLTDocument.CreateElement("SDLT")
        oSDLTNewRootNode.AppendChild(oSDLTNewElement)

        'create Items
        If oSDLTItems.Count > 0 Then
            ' Document is the form name. Name adds the cleaned case code and the current time as
            ' ddMMyyyy_HHmmss, so a case code such as 'AB/12' appears as 'AB_12' in the file name.
            oSDLTDocumentToGenerate.Document = oSDLTItems(0).sFormName
            oSDLTDocumentToGenerate.Name = oSDLTItems(0).sFormName & "_" & MakeFilePathEvenSafer(sCAseCode) & "_" & Date.Now.ToString("ddMMyyyy_HHmmss")
            ' The SDLT document is mandatory and always included, so the later stages treat it
            ' like a required precedent.
            oSDLTDocumentToGenerate.IsOptional = False
            oSDLTDocumentToGenerate.IncludeDocument = True
            For Each oSDLTItem As SDLTItem In oSDLTItems
                ' CreateElement uses the stored field name as the element name, so a name that is
                ' not a valid XML name throws here and the whole call fails.
                Dim oSDNewItemElement As Xml.XmlElement = oSDLTDocument.CreateElement(oSDLTItem.sFieldName)
                oSDLTNewElement.AppendChild(oSDNewItemElement)

                Dim newAtt As Xml.XmlAttribute = oSDLTDocument.CreateAttribute("isText")
                ' Boolean.ToString writes 'True' or 'False'.
                newAtt.Value = oSDLTItem.bIsText.ToString
                oSDNewItemElement.Attributes.SetNamedItem(newAtt)
                newAtt = oSDLTDocument.CreateAttribute("Value")
                newAtt.Value = oSDLTItem.sFieldValue.ToString

                ' Non-text values are treated as expressions. ': ' is tightened to ':' and the
                ' value is wrapped in square brackets unless already there, so 'udf: Price'
                ' becomes '[udf:Price]' and '[x' becomes '[x]'. An empty value stays empty.
                If Not oSDLTItem.bIsText Then
                    newAtt.Value = newAtt.Value.Replace(": ", ":")
                    If newAtt.Value.Length > 0 Then
                        If newAtt.Value.Substring(0, 1) <> "[" Then
                            newAtt.Value = "[" & newAtt.Value
                        End If
                        If newAtt.Value.Substring(newAtt.Value.Length - 1, 1) <> "]" Then
                            newAtt.Value = newAtt.Value & "]"
                        End If
                    End If

                End If


                ' The Value attribute is added only after any bracket wrapping, so the file holds
                ' the final form.
                oSDNewItemElement.Attributes.SetNamedItem(newAtt)

            Next
        End If

        'add to the list
        oSDLTDocumentToGenerate.TempLocation = sTempFolder
        ' FilePath, FilePathUNC and TempFile all point at the saved SDLT.sdlt. ReadSDLTRuns reads
        ' FilePath, and the insert stage later works on a copy named from Name.
        oSDLTDocumentToGenerate.FilePath = System.IO.Path.Combine(sTempFolder, "SDLT.sdlt")
        oSDLTDocumentToGenerate.OverrideFilePathUNC(oSDLTDocumentToGenerate.FilePath)

        oSDLTDocumentToGenerate.TempFile = oSDLTDocumentToGenerate.FilePath

        ' Saved before parsing because GetFieldNames reads this file to collect its field ids.
        oSDLTDocument.Save(oSDLTDocumentToGenerate.FilePath)

        ' The document is added even when no SDLT items were found. It then has an empty Document,
        ' an empty Name and a root with no field elements.
        oDocumentsToGenerate.Add(oSDLTDocumentToGenerate)

        BusyOrNot.SetBusy()

        'get the documents
        Dim oGeneratedDocuments As System.Collections.Generic.List(Of DocumentToGenerate) = GetDocumentsToGenerate(oDocumentsToGenerate, oOwner, nActionID, sCAseCode, msCurrentHandler)

        Try
            ' Closes any docked-out preview left open by the dialogs, so the next run starts
            ' without one. Close errors are ignored.
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch

        End Try

        Return oGeneratedDocuments

    End Function
    ''' <summary>
    ''' Follows the same flow as GetDocumentsToGenerate(owner, action), with three differences: it
    ''' lists documents by document code, skips the dependent-action check, and lists them afresh on
    ''' every Redo pass. After parsing, documents with a DocNaming value are copied to a file named
    ''' from it.
    ''' </summary>
    Public Shared Function GetDocumentsToGenerateForTDOC(ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sDocumentCodeToGenerate As String) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oGeneratedDocuments As System.Collections.Generic.List(Of DocumentToGenerate)

        Do

            ' Cleared at the top of each pass. The parse pipeline sets it again when the selection
            ' has to be redone.
            Redo = False

            BusyOrNot.SetBusy()

            'show preview if docked out
            ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

            ' A failed logon on any pass returns Nothing and leaves a docked-out preview open.
            If Not LogonHandler.LogonToEvlavel("DorreRa") Then Return Nothing
            GetCK()
            msCurrentHandler = LogonHandler.sHandler

            'get PrivacyStatus and Supervisor status
            GetSupervisorStatusAndPrivileges()

            'get the casecode
            Dim sCAseCode As String = String.Empty
            Try
                sCAseCode = GetCaseCode(nActionID)
            Catch

            End Try

            'get the case details
            Dim sMatter As String = String.Empty
            Dim sClientRef As String = String.Empty
            Dim sClientName As String = String.Empty
            GetCaseDetails(sCAseCode, sClientName, sMatter)
            CaseCode = sCAseCode
            ClientName = sClientName
            MatterDescription = sMatter

            ' Each pass starts from a fresh list, so choices made in the dialogs on a previous
            ' pass are not carried over.
            Dim oDocumentsToGenerate As System.Collections.Generic.List(Of DocumentToGenerate) = DocumentToGenerate.ListDocuments(sDocumentCodeToGenerate)

            Dim bShowProperties As Boolean = False
            For Each oItem As DocumentToGenerate In oDocumentsToGenerate
                ' Or evaluates all three tests. Any excluded document, any document whose
                ' inclusion can be changed, or any missing precedent sends the user to the
                ' selection dialog instead of straight to PrepareDocuments.
                If Not oItem.IncludeDocument Or oItem.AllowIncludeChange Or Not oItem.PrecedentExists Then
                    bShowProperties = True
                    Exit For
                End If
            Next

            If bShowProperties Then
                Dim oDynPropDlg As New DocumentSelectionWindow(nActionID)
                oDynPropDlg.Owner = oOwner
                oDynPropDlg.ShowDialog()

                ' A cancelled dialog, or one that returns Nothing, yields an empty list, which the
                ' parse pipeline returns unchanged as an empty result.
                If Not oDynPropDlg.Cancelled Then
                    oDocumentsToGenerate = oDynPropDlg.DocumentsToGenerate
                    If oDocumentsToGenerate Is Nothing Then oDocumentsToGenerate = New System.Collections.Generic.List(Of DocumentToGenerate)
                Else
                    oDocumentsToGenerate = New System.Collections.Generic.List(Of DocumentToGenerate)
                End If

                oDynPropDlg = Nothing
            Else
                ' Copies and converts each included precedent into a temp folder. Excluded
                ' documents are dropped from the returned list.
                oDocumentsToGenerate = PrepareDocuments(oOwner, oDocumentsToGenerate)
            End If

            For Each oDocument As DocumentToGenerate In oDocumentsToGenerate

                ' A '?' in the name asks the user to complete it. Cancelling any one naming dialog
                ' abandons the whole run with an empty list.
                If oDocument.Name.IndexOf("?") > -1 Then

                    Dim oP As New DocumentNameDialog(oDocument, sCAseCode, sMatter, sClientName)
                    oP.Owner = oOwner
                    oP.ShowDialog()

                    If oP.Cancelled Then
                        Return New System.Collections.Generic.List(Of DocumentToGenerate)
                    End If

                End If

            Next

            BusyOrNot.SetBusy()

            'get the documents
            oGeneratedDocuments = GetDocumentsToGenerate(oDocumentsToGenerate, oOwner, nActionID, sCAseCode, msCurrentHandler)
        Loop While Redo

        If oGeneratedDocuments IsNot Nothing Then

            ' Each generated file with a DocNaming value is copied beside itself under a cleaned
            ' form of that name, keeping the generated extension. For example, DocNaming
            ' 'Offer/Acceptance' with TempGenFile ending '.docx' gives 'Offer_Acceptance.docx'. An
            ' existing file of that name is kept, not overwritten, and TempGenFile points at it
            ' either way. A copy failure leaves TempGenFile unchanged, although Name has already
            ' been replaced.
            For Each oDoc As DocumentToGenerate In oGeneratedDocuments
                If Not String.IsNullOrEmpty(oDoc.DocNaming) Then
                    Dim sNewDocName As String = Path.Combine(oDoc.TempGenLocation, MakeFilePathEvenSafer(oDoc.DocNaming) & Path.GetExtension(oDoc.TempGenFile))
                    oDoc.Name = oDoc.DocNaming

                    Try
                        If Not NetworkSecurity.FileExists(sNewDocName) Then
                            NetworkSecurity.FileCopy(oDoc.TempGenFile, sNewDocName)
                        End If
                        oDoc.TempGenFile = sNewDocName
                    Catch

                    End Try
                End If
            Next

        End If

        ' The docked-out preview is closed once the whole loop has finished, not after each pass.
        Try
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch

        End Try

        Return oGeneratedDocuments

    End Function


    ''' <summary>
    ''' Main entry for generating an action's documents. It returns Nothing when a dependent action
    ''' is not done, lets the user choose and name documents, runs the parse pipeline, and repeats
    ''' while Redo is set. The prepared list is kept across Redo passes, so a restart after the user
    ''' adds associates reuses earlier selections unless the list's size changed.
    ''' </summary>
    Public Shared Function GetDocumentsToGenerate(ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oDocumentsPreAiA As Generic.List(Of DocumentToGenerate) = Nothing
        Dim nPrevCount As Integer = 0
        Dim oDocumentsToGenerate As System.Collections.Generic.List(Of DocumentToGenerate)

        ' Both flags are cleared once per call, not once per pass. A HardCancelC set during this
        ' call ends the loop with Nothing.
        RepeatAfterListChange = False
        HardCancelC = False

        Do

            Redo = False

            BusyOrNot.SetBusy()

            'show preview if docked out
            ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

            If Not LogonHandler.LogonToEvlavel("DorreRa") Then Return Nothing
            GetCK()
            msCurrentHandler = LogonHandler.sHandler

            'get PrivacyStatus and Supervisor status
            GetSupervisorStatusAndPrivileges()

            Dim sCaseCode As String = String.Empty

            Dim bNoAccess As Boolean
            ' bNoAccess is ByRef and comes back True when any dependent action is not done. The
            ' window then lists every dependent action, including the done ones.
            Dim nListDependentActions As System.Collections.Generic.List(Of DependentAction) = DependentAction.ListDependentActions(nActionID, bNoAccess)

            If bNoAccess Then

                Dim oNoAccessMsg As New DependentActionsWindow(nListDependentActions)
                oNoAccessMsg.Owner = oOwner
                oNoAccessMsg.ShowDialog()
                Return Nothing

            End If

            'get the casecode
            Try
                sCaseCode = GetCaseCode(nActionID)
            Catch

            End Try

            'get the case details
            Dim sMatter As String = String.Empty
            Dim sClientRef As String = String.Empty
            Dim sClientName As String = String.Empty
            GetCaseDetails(sCaseCode, sClientName, sMatter)
            CaseCode = sCaseCode
            ClientName = sClientName
            MatterDescription = sMatter

            'go get the list of documents
            Dim bShowProperties As Boolean = False

            ' On the first pass the list comes from the action. On a Redo pass the prepared list
            ' is reused without any dialog while its count still equals nPrevCount; otherwise the
            ' action is listed again and the dialog test runs again.
            If oDocumentsPreAiA Is Nothing Then
                oDocumentsPreAiA = DocumentToGenerate.ListDocuments(nActionID)

                For Each oItem As DocumentToGenerate In oDocumentsPreAiA
                    If Not oItem.IncludeDocument Or oItem.AllowIncludeChange Or Not oItem.PrecedentExists Then
                        bShowProperties = True
                        Exit For
                    End If
                Next

            Else

                ' When the list is reused, bShowProperties stays False, so the reused items pass
                ' through PrepareDocuments again below. Their FilePathUNC already points into the
                ' local cache from the earlier pass.
                If oDocumentsPreAiA.Count = nPrevCount Then

                    'do nothing

                Else

                    nPrevCount = 0

                    oDocumentsPreAiA = DocumentToGenerate.ListDocuments(nActionID)

                    For Each oItem As DocumentToGenerate In oDocumentsPreAiA
                        If Not oItem.IncludeDocument Or oItem.AllowIncludeChange Or Not oItem.PrecedentExists Then
                            bShowProperties = True
                            Exit For
                        End If
                    Next

                End If
            End If

            If bShowProperties Then
                Dim oDynPropDlg As New DocumentSelectionWindow(nActionID)
                oDynPropDlg.Owner = oOwner
                oDynPropDlg.ShowDialog()

                If Not oDynPropDlg.Cancelled Then
                    oDocumentsPreAiA = oDynPropDlg.DocumentsToGenerate
                    If oDocumentsPreAiA Is Nothing Then oDocumentsPreAiA = New System.Collections.Generic.List(Of DocumentToGenerate)
                Else
                    oDocumentsPreAiA = New System.Collections.Generic.List(Of DocumentToGenerate)
                End If

                oDynPropDlg = Nothing
            Else
                oDocumentsPreAiA = PrepareDocuments(oOwner, oDocumentsPreAiA)
            End If

            ' Recorded after selection and preparation, so the next Redo pass can tell whether the
            ' list it would reuse still has the same size.
            nPrevCount = oDocumentsPreAiA.Count

            For Each oDocument As DocumentToGenerate In oDocumentsPreAiA

                If oDocument.Name.IndexOf("?") > -1 Then

                    Dim oP As New DocumentNameDialog(oDocument, sCaseCode, sMatter, sClientName)
                    oP.Owner = oOwner
                    oP.ShowDialog()

                    If oP.Cancelled Then
                        Return New System.Collections.Generic.List(Of DocumentToGenerate)
                    End If

                End If

            Next

            BusyOrNot.SetBusy()

            'get the documents
            oDocumentsToGenerate = GetDocumentsToGenerate(oDocumentsPreAiA, oOwner, nActionID, sCaseCode, msCurrentHandler)

            ' A hard cancel raised during parsing closes all three progress bars and returns
            ' Nothing, skipping the renaming step and leaving any docked-out preview open.
            If HardCancelC Then
                RaiseEvent ClosePrepareProgress()
                RaiseEvent CloseParseProgress()
                RaiseEvent CloseGenProgress()
                Return Nothing
            End If

        Loop While Redo

        ' Renames generated files exactly as GetDocumentsToGenerateForTDOC does: copy under the
        ' cleaned DocNaming, keep the extension, and never overwrite.
        If oDocumentsToGenerate IsNot Nothing Then

            For Each oDoc As DocumentToGenerate In oDocumentsToGenerate
                If Not String.IsNullOrEmpty(oDoc.DocNaming) Then
                    Dim sNewDocName As String = Path.Combine(oDoc.TempGenLocation, MakeFilePathEvenSafer(oDoc.DocNaming) & Path.GetExtension(oDoc.TempGenFile))
                    oDoc.Name = oDoc.DocNaming

                    Try
                        If Not NetworkSecurity.FileExists(sNewDocName) Then
                            NetworkSecurity.FileCopy(oDoc.TempGenFile, sNewDocName)
                        End If
                        oDoc.TempGenFile = sNewDocName
                    Catch

                    End Try
                End If
            Next

        End If

        Try
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch

        End Try

        Return oDocumentsToGenerate

    End Function
    ''' <summary>
    ''' Runs the pipeline with SYS popups shown.
    ''' </summary>
    Friend Shared Function GetDocumentsToGenerate(ByVal oList As System.Collections.Generic.List(Of DocumentToGenerate), ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal CurrentHandler As String) As System.Collections.Generic.List(Of DocumentToGenerate)
        Return GetDocumentsToGenerate(oList, oOwner, nActionID, sCaseCode, CurrentHandler, False)
    End Function

    ''' <summary>
    ''' The parse pipeline shared by all entries. First it collects UDF and AUD ids and prompts for
    ''' missing ones, then gathers and shows SYS popups. Next it expands associate and then
    ''' client-contact fields into per-party copies and starts the run commands. Finally it parses
    ''' every field and writes the values into a fresh copy of each included file. Returns Nothing
    ''' on a hard cancel or restart, an empty list when an earlier stage cancelled, otherwise the
    ''' expanded list.
    ''' </summary>
    Friend Shared Function GetDocumentsToGenerate(ByVal oList As System.Collections.Generic.List(Of DocumentToGenerate), ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal CurrentHandler As String, ByVal bSkipPopups As Boolean) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oPopupList As System.Collections.Generic.List(Of SysPopupEntry) = Nothing
        Dim oRunList As System.Collections.Generic.List(Of SysRunEntry) = Nothing

        Dim oParsing As UDFParsing

        'raise the show parse progress bar event
        RaiseEvent ShowParseProgress()
        ' Progress moves through fixed stages out of 8, one per stage below, whatever the number
        ' of documents.
        RaiseEvent ChangeParseProgress(1, 8)

        'first parse UDFs as we may need them for the docs to generate exe
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ' The first, non-iterative pass reads every document's field ids from TempFile,
            ' removes fields without a usable id, and prompts for missing UDFs and AUDs. It comes
            ' first so those values exist before later stages and run commands use them.
            ProcessUDFsForDocumentsToGenerate(oList, nActionID, sCaseCode, False)
            ' A cancel in the missing-value warning empties the list, so every later stage is
            ' skipped and an empty list is returned.
            If HardCancelC Then
                oList = Nothing
            End If
        End If

        RaiseEvent ChangeParseProgress(2, 8)


        'process SYS field for document to generate
        'get the popups that are to be run and the exes to be run
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ' Rebuilds each distinct document's field list from TempFile and sorts its sys: ids
            ' into popups, run commands and other SYS fields. A cancelled popup comes back as a
            ' Nothing oPopupList, which ends the generation with an empty list.
            ProcessSYSFieldsForDocumentsToGenerate(sCaseCode, nActionID, CurrentHandler, oOwner, oList, bSkipPopups, oPopupList, oRunList)
            If oPopupList Is Nothing Then
                oList = Nothing
            End If
        End If

        RaiseEvent ChangeParseProgress(3, 8)

        'get any case associate details which may be required for the subject
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ' May turn one document into several, one per associate, or return an empty list on
            ' cancel. The iterative UDF pass then reads the rewritten ids, which now carry
            ' concrete sequence numbers, and prompts for any AUD values still missing.
            oList = ProcessCaseAssociatesForDocumentsToGenerate(sCaseCode, oOwner, oList)
            ProcessUDFsForDocumentsToGenerate(oList, nActionID, sCaseCode, True)
        End If

        RaiseEvent ChangeParseProgress(4, 8)

        'process the contact details for the actionid
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ' The same expansion for client-contact fields. It runs after the associate expansion,
            ' so each associate copy is expanded again per contact.
            oList = ProcessCaseContactsForDocumentsToGenerate(sCaseCode, oOwner, oList)
        End If

        RaiseEvent ChangeParseProgress(5, 8)

        'run the run commands
        oParsing = New UDFParsing

        ' Run commands are parsed first so fields inside their parameters can be resolved before
        ' the processes start. The parser can itself set HardCancelC or Redo, and then Nothing is
        ' returned.
        If oRunList IsNot Nothing AndAlso oRunList.Count > 0 Then

            oParsing.ParseSettings.CurrentHandler = CurrentHandler
            oParsing.ParseSettings.sCase = sCaseCode
            oParsing.ParseSettings.nActionID = nActionID
            oParsing.ParseSettings.SysRuns = oRunList

            oParsing.BuildSysRunParseItemList()
            oParsing.ProcessItems(oOwner)

            If HardCancelC Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            If Redo Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

        End If

        RaiseEvent ChangeParseProgress(6, 8)

        ' Each run command starts in a normal window. Wait entries block this thread until the
        ' process exits; NoWait entries do not. A failure to start is not caught here and reaches
        ' the caller.
        If oRunList IsNot Nothing Then
            For Each oRun As SysRunEntry In oRunList
                Dim p As New Process
                p.StartInfo.FileName = oRun.Exe
                If Not String.IsNullOrEmpty(oRun.Parameters) Then
                    p.StartInfo.Arguments = oRun.Parameters
                End If
                p.StartInfo.WindowStyle = ProcessWindowStyle.Normal

                p.Start()
                If oRun.RunMode = SysRunEntry.RunModes.Wait Then
                    p.WaitForExit()
                End If
            Next
        End If

        RaiseEvent ChangeParseProgress(7, 8)

        'now need to parse the document(s) contents for any other UDFs (or any UDFs with parameters)
        oParsing = New UDFParsing
        ' A new parser builds one parse item per field across all documents, with the SYS popups
        ' attached to its settings.
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oParsing.ParseSettings.CurrentHandler = CurrentHandler
            oParsing.ParseSettings.sCase = sCaseCode
            oParsing.ParseSettings.nActionID = nActionID
            oParsing.ParseSettings.SysPopups = oPopupList

            oParsing.BuildParseItemList(oList)

            ' Empty sys: items are filled through the DoSysFunction event before ProcessItems, so
            ' the parser already sees their values.
            ProcessSYSFunctions(oOwner, oParsing)

            oParsing.ProcessItems(oOwner)

            If HardCancelC Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            ' Placeholder associates were inserted because a case had none of a required type. The
            ' parse is thrown away and Redo is set so the entry starts again from selection. Redo
            ' is held False while the close event runs and set True just before returning.
            If HardCancelA > 0 Then
                HardCancelA = 0
                Redo = False
                RaiseEvent CloseParseProgress()
                Redo = True
                Return Nothing
            End If

            ' The same restart for a '99' field that found no associates.
            If HardCancelB = 2 Then
                HardCancelB = 0
                Redo = True
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            ' A Redo set while the items were processed also abandons this pass, leaving the flag
            ' for the entry loop.
            If Redo Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

        End If

        RaiseEvent ChangeParseProgress(8, 8)
        'go through the list and insert the UDFs
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ' Reached only with a non-empty list and a finished parse. Each included document is
            ' copied to TempGenFile and filled from the parse items.
            InsertUDFsForDocumentsToGenerate(oList, oParsing)
        End If

        'the documents are prepared for generation or the user has cancelled so just return an empty list
        If oList Is Nothing Then
            ' An earlier cancel is reported as an empty list rather than Nothing, so callers
            ' neither loop nor treat it as a hard cancel.
            RaiseEvent CloseParseProgress()
            Return New System.Collections.Generic.List(Of DocumentToGenerate)
        Else
            RaiseEvent CloseParseProgress()
            Return oList
        End If

    End Function

#Region "Variables"
    'Folder used as temporary caches for the document generation process
#End Region

#Region "Events"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Copies each included precedent into a local cache under the application folder, converting
    ''' it to docx or xlsx where needed. The cached file is then converted into a shared temp folder
    ''' to become TempFile. A '.mirror' file at least as new as the original is used instead of
    ''' converting. Duplicate document codes share one prepared file, excluded documents are
    ''' dropped, and an unreadable precedent is replaced by a converted text file explaining the
    ''' error.
    ''' </summary>
    Friend Shared Function PrepareDocuments(oOwner As System.Windows.Window, oCompleteList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)
        BusyOrNot.SetBusy()
        Dim oList As List(Of DocumentToGenerate)
        Dim sTempFolder As String = String.Empty
        Dim oPrepared As New Dictionary(Of String, DocumentToGenerate)
        oList = oCompleteList
        Dim oResultList As New List(Of DocumentToGenerate)
        Dim iTotal, iCurrent As Integer
        RaiseEvent ShowPrepareProgress()
        ' The first pass counts the included documents so the progress event can report position
        ' out of total.
        iTotal = 0
        iCurrent = 0
        For Each oDoc As DocumentToGenerate In oList
            If oDoc.IncludeDocument Then
                iTotal += 1
            End If
        Next
        For Each oDTG As DocumentToGenerate In oList
            If oDTG.IncludeDocument Then
                iCurrent += 1
                RaiseEvent ChangePrepareProgress(iCurrent, iTotal)
                ' One temp folder is created lazily for the whole call, so every prepared file
                ' sits in the same folder and is told apart only by file name.
                If String.IsNullOrEmpty(sTempFolder) Then
                    sTempFolder = CreateATempFolder(False)
                End If
                ' Each document code is prepared once. Later entries with the same code take the
                ' first one's TempFile in the Else branch below.
                If Not oPrepared.ContainsKey(oDTG.Document) Then
                    Dim oResult As KHDocManager.DocManagerResult = Nothing
                    Dim sOriginalPath As String = oDTG.FilePathUNC
                    Dim sFolder As String = Path.GetDirectoryName(oDTG.FilePathUNC)
                    Dim sSubFolder As String = String.Empty
                    Dim sAzureName As String = String.Empty
                    Try
                        If Globals.UseAzureBlobStorage Then
                            ' The blob name is the path relative to EvlavelDocGenFolderPath with
                            ' ".mirror" added, so "C:\Gen\A\b.doc" under "C:\Gen" gives
                            ' "A\b.doc.mirror". A shorter path throws in Substring and leaves the
                            ' name empty.
                            sAzureName = oDTG.FilePathUNC.Substring(EvlavelDocGenFolderPath.Length + 1) & ".mirror"
                        End If
                    Catch ex As Exception
                    End Try
                    ' Only files outside EvlavelApplicationFolderPath are cached locally; the
                    ' prefix test ignores case. Files already inside keep their own directory as
                    ' sFolder.
                    If oDTG.FilePathUNC.ToLower().IndexOf(EvlavelApplicationFolderPath.ToLower()) <> 0 Then
                        ' Rebuilds the precedent's path relative to PrecedentsFolder by walking up
                        ' one directory at a time. With PrecedentsFolder 'P:\Prec' and precedent
                        ' 'P:\Prec\Wills\Short\a.doc', the subfolder grows from 'Short' to
                        ' 'Wills\Short' and the walk stops at 'P:\Prec'.
                        If sFolder.ToLower().IndexOf(NetworkSecurity.PrecedentsFolder.ToLower()) = 0 Then
                            Do While sFolder.Length > NetworkSecurity.PrecedentsFolder.Length
                                If Not String.IsNullOrEmpty(sSubFolder) Then
                                    sSubFolder = "\" & sSubFolder
                                End If
                                sSubFolder = Path.GetFileName(sFolder) & sSubFolder
                                sFolder = Path.GetDirectoryName(sFolder)
                            Loop
                        ElseIf sFolder.ToLower().IndexOf(msEvlavelDocGenFolderPath.ToLower()) = 0 Then
                            ' The same walk for precedents under the document generation folder.
                            Do While sFolder.Length > msEvlavelDocGenFolderPath.Length
                                If Not String.IsNullOrEmpty(sSubFolder) Then
                                    sSubFolder = "\" & sSubFolder
                                End If
                                sSubFolder = Path.GetFileName(sFolder) & sSubFolder
                                sFolder = Path.GetDirectoryName(sFolder)
                            Loop
                        End If
                        ' The cache root is <application folder>\Precedents. Each level of the
                        ' relative subfolder is then created beneath it in turn, so 'Wills\Short'
                        ' produces Precedents\Wills and then Precedents\Wills\Short. A precedent
                        ' in neither known folder goes directly into Precedents.
                        sFolder = Path.Combine(EvlavelApplicationFolderPath, "Precedents")
                        If Not NetworkSecurity.DirectoryExists(sFolder) Then
                            NetworkSecurity.DirectoryCreate(sFolder)
                        End If
                        Do While Not String.IsNullOrEmpty(sSubFolder)
                            If sSubFolder.IndexOf("\") > -1 Then
                                sFolder = Path.Combine(sFolder, sSubFolder.Substring(0, sSubFolder.IndexOf("\")))
                                sSubFolder = sSubFolder.Substring(sSubFolder.IndexOf("\") + 1)
                            Else
                                sFolder = Path.Combine(sFolder, sSubFolder)
                                sSubFolder = String.Empty
                            End If
                            If Not NetworkSecurity.DirectoryExists(sFolder) Then
                                NetworkSecurity.DirectoryCreate(sFolder)
                            End If
                        Loop
                    End If
                    ' The cached file keeps the precedent's base name; only the extension may
                    ' change.
                    Dim sFileName As String = Path.GetFileNameWithoutExtension(oDTG.FilePathUNC)
                    Dim sExtension As String = Path.GetExtension(oDTG.FilePathUNC)
                    Dim sTargetExtension As String = sExtension
                    ' Word-type formats map to .docx and spreadsheet formats to .xlsx, compared
                    ' case-insensitively, so 'a.DOC' targets 'a.docx'. Any other extension, such
                    ' as .pdf, is kept and that file is not converted in the cache.
                    Select Case sExtension.ToLower()
                        Case ".htm", ".html", ".docx", ".doc", ".rtf", ".txt", ".wps", ".odt"
                            sTargetExtension = ".docx"
                        Case ".xls", ".xlsx", ".csv", ".ods"
                            sTargetExtension = ".xlsx"
                    End Select
                    ' sFolder is the cache folder, or the precedent's own folder when it already
                    ' lies inside the application folder.
                    Dim sTargetPath As String = Path.Combine(sFolder, sFileName & sTargetExtension)
                    Dim sSourcePath As String = String.Empty
                    Dim bUseMirror As Boolean = False
                    ' A mirror is the precedent's full path plus '.mirror', for example
                    ' 'a.doc.mirror'. It is used when its write time is at most one second older
                    ' than the original's, so a mirror written half a second earlier still counts.
                    sSourcePath = oDTG.FilePathUNC & ".mirror"
                    Try
                        If NetworkSecurity.FileExists(sSourcePath) Then
                            Dim dMirrorTime As Date = NetworkSecurity.FileGetLastWriteTime(sSourcePath)
                            Dim dOriginalTime As Date = NetworkSecurity.FileGetLastWriteTime(oDTG.FilePathUNC)
                            If dMirrorTime >= dOriginalTime.AddSeconds(-1) Then
                                bUseMirror = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' With a mirror, the source already counts as the target format, so the plain
                    ' copy branch below is taken and no conversion runs.
                    If Not bUseMirror Then
                        sSourcePath = oDTG.FilePathUNC
                    Else
                        sExtension = sTargetExtension
                    End If
                    ' Same extension: the cache copy is refreshed only when missing or older than
                    ' the source. Its write time is set to the source's so the next comparison
                    ' sees the two as equal.
                    If sExtension.ToLower() = sTargetExtension.ToLower() Then
                        If Not NetworkSecurity.FileExists(sTargetPath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sTargetPath)
                            NetworkSecurity.FileSetLastWriteTime(sTargetPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                        ElseIf NetworkSecurity.FileGetLastWriteTime(sTargetPath) < NetworkSecurity.FileGetLastWriteTime(sSourcePath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sTargetPath, True)
                            NetworkSecurity.FileSetLastWriteTime(sTargetPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                        End If
                        ' From here on, FilePathUNC points at the cached file, not the original
                        ' precedent.
                        oDTG.OverrideFilePathUNC(sTargetPath)
                    Else
                        ' Different extension: the source is cached under its own extension, any
                        ' older converted file is deleted, and the cached copy is converted with
                        ' an empty output folder. Conversion errors are ignored. Nothing happens
                        ' when the cached copy is already up to date.
                        Dim sCopyPath As String = Path.Combine(sFolder, sFileName & sExtension)
                        If Not NetworkSecurity.FileExists(sCopyPath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sCopyPath)
                            NetworkSecurity.FileSetLastWriteTime(sCopyPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                            If NetworkSecurity.FileExists(sTargetPath) Then
                                NetworkSecurity.DeleteFileHard(sTargetPath)
                            End If
                            Try
                                oResult = KHDocManager.DocManager.ConvertDocument(sCopyPath, "")
                            Catch ex As Exception
                            End Try
                        ElseIf NetworkSecurity.FileGetLastWriteTime(sCopyPath) < NetworkSecurity.FileGetLastWriteTime(sSourcePath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sCopyPath, True)
                            NetworkSecurity.FileSetLastWriteTime(sCopyPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                            If NetworkSecurity.FileExists(sTargetPath) Then
                                NetworkSecurity.DeleteFileHard(sTargetPath)
                            End If
                            Try
                                oResult = KHDocManager.DocManager.ConvertDocument(sCopyPath, "")
                            Catch ex As Exception
                            End Try
                        End If
                        ' FilePathUNC now names the target-format path, even if the conversion
                        ' above did not produce that file.
                        oDTG.OverrideFilePathUNC(sTargetPath)
                    End If
                    ' The mirror is copied into the temp folder without its 7-character '.mirror'
                    ' suffix, and TempFile is named after the cached target file.
                    If bUseMirror Then
                        NetworkSecurity.FileCopy(sSourcePath, Path.Combine(sTempFolder, Path.GetFileName(sSourcePath).Substring(0, Path.GetFileName(sSourcePath).Length - 7)))
                        oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                        oDTG.TempLocation = sTempFolder
                        oResultList.Add(oDTG)
                    Else
                        ' Converts the cached file into the temp folder. The result then picks one
                        ' of three outcomes: converted, unsupported type, or error.
                        oResult = KHDocManager.DocManager.ConvertDocument(oDTG.FilePathUNC, sTempFolder)
                        If oResult.DocManagerException Is Nothing Then
                            ' When the converter actually changed the file, the stored precedent
                            ' is brought up to date. With the same extension it is converted in
                            ' place and mirrored; with a new extension the output is stored beside
                            ' it and the database record is moved to the new type.
                            If oResult.DocManagerAdditionalOutputCode <> KHDocManager.DocManagerResult.AdditionalOutputCode.NoConversionRequired Then
                                Dim sOriginalExtension As String = Path.GetExtension(oDTG.FilePathUNC).ToLower()
                                Dim sOutputExtension As String = Path.GetExtension(oResult.Output).ToLower()
                                If Not String.IsNullOrEmpty(sOriginalExtension) And Not String.IsNullOrEmpty(sOutputExtension) Then
                                    ' Same extension, for example an older .docx saved again as
                                    ' .docx. The in-place result is uploaded to blob storage under
                                    ' the mirror name, or copied to '<original path>.mirror', so
                                    ' later runs take the mirror branch. Every failure here is
                                    ' ignored.
                                    If sOriginalExtension = sOutputExtension Then
                                        Try
                                            Dim oUpdateResult As KHDocManager.DocManagerResult = KHDocManager.DocManager.ConvertDocument(oDTG.FilePathUNC, "")
                                            If oUpdateResult.DocManagerExceptionCode <> KHDocManager.DocManagerResult.ExceptionCode.None Then
                                                ' Reports the error and carries on; the document is
                                                ' still prepared from the first conversion's output.
                                                RaiseEvent ErrorUpdatingPrecedent(oOwner, oDTG.FilePathUNC, oUpdateResult)
                                            End If
                                            Try
                                                If Globals.UseAzureBlobStorage Then
                                                    Try
                                                        KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(oUpdateResult.Output, sAzureName, Globals.AzureBlobStorageTemplatesFolder, Nothing)
                                                    Catch
                                                    End Try
                                                Else
                                                    NetworkSecurity.FileCopy(oUpdateResult.Output, sOriginalPath & ".mirror", True)
                                                End If
                                            Catch
                                            End Try
                                        Catch
                                        End Try
                                    Else
                                        Try
                                            ' New extension, for example '.rtf' converted to
                                            ' '.docx'. The output is copied beside the cached file
                                            ' with the new extension, and RelocatePrecedent gets
                                            ' the document code, the type in upper case without
                                            ' the dot ('DOCX') and a path built from FilePath's
                                            ' folder. Failures are ignored.
                                            NetworkSecurity.FileCopy(oResult.Output, Path.Combine(Path.GetDirectoryName(oDTG.FilePathUNC), Path.GetFileNameWithoutExtension(oDTG.FilePathUNC) & sOutputExtension), True)
                                            DBCode.ExecuteNonQuery("RelocatePrecedent", New String() {oDTG.Document, sOutputExtension.Replace(".", "").ToUpper(), Path.Combine(Path.GetDirectoryName(oDTG.FilePath), Path.GetFileNameWithoutExtension(oDTG.FilePathUNC) & sOutputExtension)})
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                            ' The converter's output path is preferred. When it gives none, the
                            ' file is expected in the temp folder under the cached file's name.
                            If Not String.IsNullOrEmpty(oResult.Output) Then
                                oDTG.TempFile = oResult.Output
                            Else
                                oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                            End If
                            oDTG.TempLocation = sTempFolder
                            oResultList.Add(oDTG)
                        ElseIf oResult.DocManagerExceptionCode = KHDocManager.DocManagerResult.ExceptionCode.UnsupportedFileType Then
                            ' A type the converter does not handle is copied to the temp folder
                            ' unchanged. GetFieldNames later finds no field reader for its
                            ' extension, so it carries no fields.
                            oDTG.TempLocation = sTempFolder
                            oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                            NetworkSecurity.FileCopy(oDTG.FilePathUNC, oDTG.TempFile)
                            oResultList.Add(oDTG)
                        Else
                            ' Any other failure writes a short text file that names the precedent
                            ' and the error message, then converts it, so the user sees the
                            ' message in place of the precedent. The file is named after the
                            ' precedent, or after the document code if that name cannot be read.
                            ' If this conversion also fails, the document is dropped.
                            Dim sErrorFile As String = String.Empty
                            Try
                                sErrorFile = Path.GetFileNameWithoutExtension(oDTG.FilePathUNC)
                            Catch
                                sErrorFile = oDTG.Document
                            End Try
                            sErrorFile = Path.Combine(sTempFolder, sErrorFile & ".txt")
                            oDTG.TempLocation = sTempFolder
                            Dim sMessage As String = "Error retrieving Precedent"
                            sMessage &= vbCrLf
                            sMessage &= vbCrLf & "Precedent: " & oDTG.Document & " - " & oDTG.Name
                            sMessage &= vbCrLf & "Error: " & oResult.DocManagerException.Message
                            If Not String.IsNullOrEmpty(oResult.DocManagerAdditionalOutput) Then
                                sMessage &= vbCrLf & "Additional information: " & oResult.DocManagerAdditionalOutput
                            End If
                            sMessage &= vbCrLf
                            sMessage &= vbCrLf & "Please review your Precedents"
                            NetworkSecurity.FileWriteAllText(sErrorFile, sMessage)
                            oResult = KHDocManager.DocManager.ConvertDocument(sErrorFile, sTempFolder)
                            If oResult.DocManagerException Is Nothing Then
                                oDTG.TempFile = oResult.Output
                                oResultList.Add(oDTG)
                            End If
                        End If
                    End If
                    ' Only prepared documents are remembered, so a later duplicate of a failed one
                    ' is tried again instead of being dropped.
                    If oResultList.Contains(oDTG) Then oPrepared.Add(oDTG.Document, oDTG)
                Else
                    ' Duplicate document code: the prepared location and file are reused without
                    ' copying. Any lookup error simply drops the duplicate.
                    Dim oExisting As DocumentToGenerate = Nothing
                    Try
                        oExisting = oPrepared(oDTG.Document)
                    Catch
                    End Try
                    If oExisting IsNot Nothing Then
                        oDTG.TempLocation = oExisting.TempLocation
                        oDTG.TempFile = oExisting.TempFile
                        oResultList.Add(oDTG)
                    End If
                End If
            End If
        Next
        ' Excluded documents and failed ones are absent from the returned list, which is in input
        ' order.
        RaiseEvent ClosePrepareProgress()
        Return oResultList
    End Function

    ''' <summary>
    ''' Resets Fields to an empty Fields root and fills it from TempFile according to the file
    ''' extension, matched case-insensitively with or without the dot. Any other extension, or none,
    ''' leaves the root empty. Later stages read the Field children and their id attributes.
    ''' </summary>
    Private Shared Sub GetFieldNames(oDTG As DocumentToGenerate)
        Dim sExtension As String = Path.GetExtension(oDTG.TempFile)
        Dim oXml As New XmlDocument
        Dim oRoot As XmlElement = oXml.CreateElement("Fields")
        oXml.AppendChild(oRoot)
        oDTG.Fields = oXml
        If Not String.IsNullOrEmpty(sExtension) Then
            If sExtension.Substring(0, 1) = "." Then
                sExtension = sExtension.Substring(1)
            End If
            sExtension = sExtension.ToLower()
            If Not String.IsNullOrEmpty(sExtension) Then
                If sExtension = "docx" Then
                    ReadDocXRuns(oDTG)
                End If
                If sExtension = "xlsx" Then
                    ReadXlsXRuns(oDTG)
                End If
                If sExtension = "sdlt" Then
                    ReadSDLTRuns(oDTG)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on TempGenFile's extension, the generated copy, so the prepared TempFile is not
    ''' changed.
    ''' </summary>
    Private Shared Sub InsertFieldNames(oDTG As DocumentToGenerate, oParser As UDFParsing)
        Dim sExtension As String = Path.GetExtension(oDTG.TempGenFile)
        If Not String.IsNullOrEmpty(sExtension) Then
            If sExtension.Substring(0, 1) = "." Then
                sExtension = sExtension.Substring(1)
            End If
            sExtension = sExtension.ToLower()
            If Not String.IsNullOrEmpty(sExtension) Then
                If sExtension = "docx" Then
                    InsertDocXRuns(oDTG, oParser)
                End If
                If sExtension = "xlsx" Then
                    InsertXlsXRuns(oDTG, oParser)
                End If
                If sExtension = "sdlt" Then
                    InsertSDLTRuns(oDTG, oParser)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the workbook as a zip, extracts xl/sharedStrings.xml into a fresh temp folder and lets
    ''' XMLProcessor record its fields. Errors are returned rather than thrown, and the temp folder
    ''' is always removed. GetFieldNames does not inspect the returned value.
    ''' </summary>
    Private Shared Function ReadXlsXRuns(oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oException As Exception = Nothing
        Dim sFile As String = oDTG.TempFile
        Dim sTempFolder As String = CreateATempFolder(False)
        Try
            oZip = New ZipFile(sFile)
        Catch ex As Exception
            oException = ex
        End Try
        If oException Is Nothing Then
            Try
                ' DotNetZip extracts entries of that name inside the 'xl' directory and keeps the
                ' archive path, so the file lands at <temp>\xl\sharedStrings.xml. A workbook
                ' without shared strings extracts nothing and is skipped.
                oZip.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        ' The first Dispose records any error. The unconditional block after it disposes the zip
        ' when an earlier step failed, ignoring errors.
        If oException Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try
        ClearFolder(sTempFolder, True)
        Return oException
    End Function

    ''' <summary>
    ''' Reads fields from the Word parts in a fixed order: main document, numbered headers, numbered
    ''' footers, footnotes, endnotes, comments and extended comments. The first error stops every
    ''' later part and is returned.
    ''' </summary>
    Private Shared Function ReadDocXRuns(oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oException As Exception = Nothing
        Dim sFile As String = oDTG.TempFile
        Dim sTempFolder As String = CreateATempFolder(False)
        Try
            oZip = New ZipFile(sFile)
        Catch ex As Exception
            oException = ex
        End Try
        If oException Is Nothing Then
            Try
                ' The main body part; a package without it adds no body fields but the later parts
                ' are still read.
                oZip.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                ' Headers are read as header1.xml, header2.xml and so on, stopping at the first
                ' missing number. A file with header1 and header3 but no header2 has only header1
                ' read.
                Dim iHeader As Integer = 1
                Do
                    Dim sEntry As String = "header" & iHeader.ToString() & ".xml"
                    oZip.ExtractSelectedEntries(sEntry, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXmlPath As String = Path.Combine(sTempFolder, "word\" & sEntry)
                    If Not NetworkSecurity.FileExists(sXmlPath) Then
                        Exit Do
                    End If
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                    iHeader += 1
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                ' Footers follow the same numbering rule as headers.
                Dim iFooter As Integer = 1
                Do
                    Dim sEntry As String = "footer" & iFooter.ToString() & ".xml"
                    oZip.ExtractSelectedEntries(sEntry, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXmlPath As String = Path.Combine(sTempFolder, "word\" & sEntry)
                    If Not NetworkSecurity.FileExists(sXmlPath) Then
                        Exit Do
                    End If
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                    iFooter += 1
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                ' Footnotes, endnotes, comments and extended comments are single parts, each read
                ' only when present in the package.
                oZip.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\comments.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try
        ClearFolder(sTempFolder, True)
        Return oException
    End Function

    ''' <summary>
    ''' An SDLT file is plain XML, so its path goes straight to XMLProcessor. It reads FilePath,
    ''' which for an SDLT item is the same file as TempFile. Always returns Nothing.
    ''' </summary>
    Private Shared Function ReadSDLTRuns(oDTG As DocumentToGenerate) As Exception
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = oDTG.FilePath}
        oProcessor.ProcessXMLFields()
        Return Nothing
    End Function
#End Region

#Region "Protected Instance Methods"

#Region "Template Generation"

    ''' <summary>
    ''' Updates sharedStrings.xml in the generated copy with the parsed values and saves the archive
    ''' in place. The part is written back only when the processor's Save returns True. Errors are
    ''' returned, and the temp folder is always removed.
    ''' </summary>
    Private Shared Function InsertXlsXRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        Dim sDocPath As String = oDTG.TempGenFile
        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sDocPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    ' UpdateFile replaces the entry in the archive's 'xl' folder, but nothing
                    ' reaches disk until oZIP.Save below.
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "xl\sharedStrings.xml"), "xl")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                ' Saving rewrites TempGenFile. It is skipped when an earlier step failed, leaving
                ' the copy as it was.
                oZIP.Save()
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ClearFolder(sTempFolder, True)

        Return oException
    End Function


    ''' <summary>
    ''' Insert the Runs for the various Metadata Tags into the XML Nodes of the Document.xml, and into the Headers and Footers.xml
    ''' </summary>
    Private Shared Function InsertDocXRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        ' Works on TempGenFile. custom.xml is processed first to remove precedent properties, and
        ' its errors are ignored. The same parts as ReadDocXRuns are then filled from the parse
        ' items, in the same order and with the same stop-at-first-missing numbering for headers
        ' and footers.
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        Dim sDocPath As String = oDTG.TempGenFile
        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sDocPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("custom.xml", "docProps", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sPath As String = Path.Combine(sTempFolder, "docProps\custom.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    ' Strips precedent properties from the generated copy; no parse items are
                    ' needed for this part.
                    xmlProc.RemovePrecedentProps()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "docProps\custom.xml"), "docProps")
                    End If
                End If
            Catch
            End Try
        End If

        If oException Is Nothing Then
            Try
                ' The main body is the first part whose errors count; a failure here stops every
                ' later part and the save.
                oZIP.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\document.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                Dim i As Integer = 1
                While True
                    Dim sName As String = "header" & i.ToString & ".xml"
                    ' Each numbered header is extracted, filled and written back before the next
                    ' number is tried.
                    oZIP.ExtractSelectedEntries(sName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                    Dim sPath As String = Path.Combine(sTempFolder, "word\" & sName)
                    If NetworkSecurity.FileExists(sPath) Then
                        Dim xmlProc As XMLProcessor = New XMLProcessor
                        xmlProc.oDTG = oDTG
                        xmlProc.sPath = sPath
                        xmlProc.ParseItems = oParser.ParseItems
                        xmlProc.ProcessXMLFields()
                        If xmlProc.Save Then
                            oZIP.UpdateFile(Path.Combine(sTempFolder, "word\" & sName), "word")
                        End If
                    Else
                        Exit While
                    End If
                    i += 1
                End While
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                Dim i As Integer = 1
                While True
                    Dim sName As String = "footer" & i.ToString & ".xml"
                    oZIP.ExtractSelectedEntries(sName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                    Dim sPath As String = Path.Combine(sTempFolder, "word\" & sName)
                    If NetworkSecurity.FileExists(sPath) Then
                        Dim xmlProc As XMLProcessor = New XMLProcessor
                        xmlProc.oDTG = oDTG
                        xmlProc.sPath = sPath
                        xmlProc.ParseItems = oParser.ParseItems
                        xmlProc.ProcessXMLFields()
                        If xmlProc.Save Then
                            oZIP.UpdateFile(Path.Combine(sTempFolder, "word\" & sName), "word")
                        End If
                    Else
                        Exit While
                    End If
                    i += 1
                End While
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If


        If oException Is Nothing Then
            Try
                ' The single-instance parts below are handled like the body, each only when
                ' present.
                oZIP.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\footnotes.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\endnotes.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\comments.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\comments.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\commentsExtended.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                ' All updated parts are written together. Any earlier error skips the save and
                ' leaves TempGenFile exactly as it was copied.
                oZIP.Save()
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ClearFolder(sTempFolder, True)

        Return oException
    End Function

    ''' <summary>
    ''' Insert the Runs from the replacement tags in SDLT files into their appropriate Documents.  Typically these will be lists of
    ''' Template instructions or something similar.
    ''' </summary>
    Private Shared Function InsertSDLTRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        ' SDLT output is plain XML, so the generated copy is processed and saved in place without
        ' a zip. The Save result is ignored and the function always returns Nothing.
        Dim oException As Exception = Nothing

        Dim sPath As String = oDTG.TempGenFile
        Dim xmlProc As XMLProcessor = New XMLProcessor
        xmlProc.oDTG = oDTG
        xmlProc.sPath = sPath
        xmlProc.ParseItems = oParser.ParseItems
        xmlProc.ProcessXMLFields()
        xmlProc.Save()

        Return oException
    End Function


    ''' <summary>
    ''' Returns in sResult the text of the main document body. Paragraphs are joined by CR LF, each
    ''' w:br adds CR LF and each w:t adds its first text child. Only direct body paragraphs are
    ''' read, so text inside tables is not included. Errors are returned, not thrown.
    ''' </summary>
    Friend Shared Function ReadPlainTextDocX(ByVal sPath As String, ByRef sResult As String) As Exception
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        ' Cleared first so a failure returns an empty string, not whatever the caller passed in.
        sResult = String.Empty

        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sFile As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sFile) Then
                    Dim oDoc As XmlDocument = New XmlDocument
                    oDoc.Load(sFile)
                    Dim ns As XmlNamespaceManager = New XmlNamespaceManager(oDoc.NameTable)
                    ns.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")

                    'LOOP
                    For Each para As XmlElement In oDoc.SelectNodes("w:document/w:body/w:p", ns)
                        'I add a carriage return here if sResult is set...
                        If Not String.IsNullOrEmpty(sResult) Then
                            ' A separator is added only once some text exists, so leading empty
                            ' paragraphs vanish. Paragraphs '', '', 'A', '', 'B' give 'A', CR LF,
                            ' CR LF, 'B'.
                            sResult = sResult & vbCrLf
                        End If

                        ' A paragraph with no runs still counted for the separator above, so an
                        ' empty paragraph between two texts leaves a blank line.
                        If para.SelectNodes("w:r", ns).Count > 0 Then
                            For Each oRun As XmlElement In para.SelectNodes("w:r", ns)
                                'second loop to look for any "breaks" (which could be line-breaks or:
                                '       paragraph breaks or page breaks) 
                                'Make sure that we insert a cariage return for these situations as well..
                                'these are the only ones with children at the same level as w:r
                                For Each oChildNode As XmlElement In oRun.ChildNodes
                                    ' A break inside a run adds a line end, so 'A<br/>B' in one
                                    ' paragraph reads as 'A', CR LF, 'B'.
                                    If oChildNode.Name = "w:br" Then
                                        'add a carriage return for line breaks, paragraph breaks or page breaks
                                        sResult = sResult & vbCrLf
                                    ElseIf oChildNode.Name = "w:t" Then
                                        ' Only the first child of w:t is taken, and only when it
                                        ' is a text node.
                                        If oChildNode.ChildNodes IsNot Nothing AndAlso oChildNode.ChildNodes.Count <> 0 Then
                                            Dim item As XmlText = TryCast(oChildNode.ChildNodes.Item(0), XmlText)
                                            If item IsNot Nothing Then
                                                sResult = sResult & item.InnerText
                                            End If
                                        End If
                                    End If
                                Next
                            Next 'oRun as XmlElement In para.SelectNodes("w:r", ns)
                        End If
                    Next 'para As XmlElement In oDoc.SelectNodes("w:document/w:body/w:p", ns)
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ClearFolder(sTempFolder, True)

        Return oException
    End Function

#End Region

#End Region

    ''' <summary>
    ''' For '@' sequencers it adds per-associate subfields inside the same document. For '??' and
    ''' '99' it replaces the document with one copy per associate and rewrites the sequence in each
    ''' copy's field ids. This applies to every associate-style field (can:, aud: or aus:). Choices
    ''' are cached per document code, and a cancelled selection returns an empty list for all
    ''' documents.
    ''' </summary>
    Private Shared Function ProcessCaseAssociatesForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)

        'scan all fields in each document in olist including subfields
        'check if the field contains a casetype code that needs a generation of multiple documents
        Dim oNewList As New List(Of DocumentToGenerate)
        ' Participant lists keyed by document code, so duplicates of the same precedent reuse the
        ' first choice without prompting again.
        Dim oAssociatesUsedInActions As New Dictionary(Of String, List(Of CaseAssociate))
        For Each oDoc As DocumentToGenerate In oList

            Dim dFields As New Dictionary(Of String, CAType)

            ' Field ids are checked for 'can:' first, then 'aud:', then 'aus:', anywhere in the
            ' id.
            For Each oNode As XmlNode In oDoc.Fields.SelectNodes("Fields/Field")

                'check fields
                Dim oAttrib As XmlAttribute
                Dim sPrefix As String = String.Empty
                oAttrib = oNode.Attributes.GetNamedItem("id")
                If oAttrib.Value.IndexOf("can:") > -1 Or oAttrib.Value.IndexOf("aud:") > -1 Or oAttrib.Value.IndexOf("aus:") > -1 Then
                    Dim sFieldName As String = String.Empty
                    If oAttrib.Value.IndexOf("can:") > -1 Then
                        sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("can:") + 4)
                        sPrefix = "can:"
                    ElseIf oAttrib.Value.IndexOf("aud:") > -1 Then
                        sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("aud:") + 4)
                        sPrefix = "aud:"
                    ElseIf oAttrib.Value.IndexOf("aus:") > -1 Then
                        sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("aus:") + 4)
                        sPrefix = "aus:"
                    End If

                    ' The sequence after '#' is trimmed and cut to two characters, or to three
                    ' when the third is '?'. So '??' stays '??', '01 x' becomes '01', '@,?abc'
                    ' becomes '@,?', and a single character is left as it is.
                    Dim iSplit As Integer = sFieldName.IndexOf("#")
                    If iSplit > -1 Then
                        Dim sSeq As String = sFieldName.Substring(iSplit + 1).Trim
                        If sSeq.Length > 1 Then
                            If sSeq.Length > 2 Then
                                If sSeq.Substring(2, 1) = "?" Then
                                    sSeq = sSeq.Substring(0, 3)
                                Else
                                    sSeq = sSeq.Substring(0, 2)
                                End If
                            Else
                                sSeq = sSeq.Substring(0, 2)
                            End If
                        End If

                        ' '??' asks which associates to use and '99' takes every associate. Either
                        ' way, the type is the last dotted part of the field name, so
                        ' 'aud:PROP.BUYER#??' records type 'BUYER'. A name without a dot is not
                        ' recorded, and the first sequence seen for a type wins.
                        If sSeq = "??" Or sSeq = "99" Then
                            sFieldName = sFieldName.Substring(0, iSplit)
                            Dim iPeriod As Integer = sFieldName.LastIndexOf(".")
                            If iPeriod > -1 Then
                                sFieldName = sFieldName.Substring(iPeriod + 1)
                                If Not dFields.ContainsKey(sFieldName) Then
                                    Dim oType As New CAType
                                    oType.sSeq = sSeq
                                    oType.sPrefix = sPrefix
                                    dFields.Add(sFieldName, oType)
                                End If
                            End If

                        ElseIf sSeq = "@," Or sSeq = "@&" Or sSeq.ToLower = "@r" Or sSeq = "@,?" Or sSeq = "@&?" Or sSeq = "@r?" Then
                            ' The sequencers '@,', '@&' and '@r', optionally followed by '?', keep
                            ' one document and list several associates inside it. The associate
                            ' type is again the last dotted part, so 'aud:PROP.BUYER#@,' gives
                            ' type 'BUYER' and remaining text 'PROP'.
                            sFieldName = sFieldName.Substring(0, iSplit)

                            Dim sConCode As String = String.Empty
                            Dim sRemainingText As String = String.Empty
                            Dim iPeriod As Integer
                            iPeriod = sFieldName.LastIndexOf(".")
                            If iPeriod > -1 Then
                                sConCode = sFieldName.Substring(iPeriod + 1)
                                sRemainingText = sFieldName.Substring(0, iPeriod)
                            Else
                                sRemainingText = sFieldName
                            End If
                            '
                            'get a list of those case associates if any.
                            '
                            Dim oParticipants As List(Of CaseAssociate) = CaseAssociate.ListAssociates(sCaseCode, sConCode, False)
                            '
                            'if multi generation is selected the prompt user for subsets
                            'multiple generation is a '@,', '@&' must be generated for each
                            ' a '@r' is a report becuase there is no selection of participants asked the multiselectcaseassociates will just report the participants for the user 
                            'and the @r will be retained
                            '
                            If sSeq = "@,?" Or sSeq = "@&?" Or sSeq = "@r?" Then
                                ' With the '?' forms, a dialog lets the user untick associates. An
                                ' empty list skips the dialog, and cancelling it returns an empty
                                ' list for the whole run.
                                If oParticipants.Count > 0 Then
                                    Dim oForm As MultiSelectCaseAssociates = Nothing
                                    Try
                                        'the substring(1,1) gets the real sequencertype 
                                        '@,?  -> "," 
                                        oForm = New MultiSelectCaseAssociates(oParticipants, sSeq.Substring(1, 1), sConCode, sRemainingText, sPrefix)
                                    Catch
                                    End Try
                                    If oForm IsNot Nothing Then
                                        oForm.Owner = oOwner
                                        oForm.ShowDialog()
                                    End If
                                    If oForm.Cancelled Then
                                        oForm = Nothing
                                        Return New List(Of DocumentToGenerate)
                                    End If
                                    oForm = Nothing

                                    'user has chosen possibly a subset of the list
                                    'update the list of parties for this field - the same selection list of parties will be produced for every document (a document being a letter involve

                                    Dim CurrentCount As Integer = oParticipants.Count
                                    ' Walks backwards so RemoveAt does not shift the items still
                                    ' to be checked.
                                    For mIndex = oParticipants.Count To 1 Step -1
                                        If oParticipants(mIndex - 1).Selected = False Then
                                            oParticipants.RemoveAt(mIndex - 1)
                                        End If
                                    Next
                                End If

                                'in all cases with @,?-like sequencers remove th \"?\" for the report generator 
                                sSeq = sSeq.Substring(0, 2)

                            End If

                            'create an new documentToGenerate for each casetype member undergoing generation
                            'file expansions would follow but for now an all file field (as opposed to case file field) would not generate multiple lettters for all files non is a selection
                            'if associate field is an all field and the caller didn't select a selection of of case associates then assume it is silent documentation
                            oAttrib = oDoc.Fields.CreateAttribute("action")
                            ' The action attribute keeps the character after '@' in lower case,
                            ' ',' or '&' or 'r', with any '?' already stripped. So '@R' is stored
                            ' as 'r'.
                            oAttrib.Value = sSeq.Substring(1).ToLower
                            oNode.Attributes.SetNamedItem(oAttrib)

                            ' An 'all' type keeps the action attribute but gets no subfields.
                            If sConCode.ToLower = "all" Then
                                Continue For
                            End If

                            ' One Field per associate is nested under SubFields. Each id is the
                            ' prefix, the full field name and a two-digit sequence.
                            Dim oSubFields As XmlElement = oDoc.Fields.CreateElement("SubFields")
                            oNode.AppendChild(oSubFields)

                            'for every associate create a subfield node 
                            For Each oAssoc As CaseAssociate In oParticipants
                                Dim oSub As XmlNode = oDoc.Fields.CreateElement("Field")
                                oSubFields.AppendChild(oSub)
                                oAttrib = oDoc.Fields.CreateAttribute("id")
                                ' Seq -1 is written as '#-1'. Otherwise 100 is added and the
                                ' leading digit dropped, so seq 3 gives '#03' and seq 12 gives
                                ' '#12'. Seq 112 also gives '#12', since only two digits survive.
                                If oAssoc.Seq = -1 Then
                                    oAttrib.Value = sPrefix & sFieldName & "#-1"
                                Else
                                    'field may have ??! in there from dcument parse of casetype match. Should the ?'s (if multivalue) or ! (if not is all participants) be tagged to be used?
                                    oAttrib.Value = sPrefix & sFieldName & "#" & (100 + oAssoc.Seq).ToString.Substring(1)
                                End If
                                oSub.Attributes.SetNamedItem(oAttrib)
                            Next
                        End If
                    End If
                End If
            Next

            'if there are no field to be expanded into multiple fields then its status in the masterlist or filelist is unchanged,
            'if there are fields to be expanded then 
            '1) if the casetype is not in the list of casetypes associated with the case hold the creation of the document and throw up a moment 
            '   inviting the user to add parties of that casetype to the caset
            '2) if the casetype is in the list then keep the selection for all active documents of that casetype and add a document to generate for each selection
            '3) if the casetype is in the list but thre is no selection at all then remove the request to expand the document - treat it normally 
            '       (some action in the processing of the documents just may have resulted in no selections of a certain casetype)
            'an oFields will differ only in the seq node (or nodes in the case of a multiple generation field but the subsequent fields would be generated into separate documents.

            If dFields.Count = 0 Then
                ' A document with no '??' or '99' field passes through unchanged.
                oNewList.Add(oDoc)
            Else
                ' mList starts as the single document and is multiplied by the participant list
                ' used for each type in turn, so every participant is applied to every copy made
                ' so far.
                Dim mList As New List(Of DocumentToGenerate)
                mList.Add(oDoc)
                For Each sAssocCodeType As String In dFields.Keys
                    Dim oParticipants As List(Of CaseAssociate) = Nothing
                    ' A document code already handled reuses its cached participants without
                    ' prompting.
                    If oAssociatesUsedInActions.ContainsKey(oDoc.Document) Then
                        oParticipants = oAssociatesUsedInActions.Item(oDoc.Document)
                    Else
                        If dFields(sAssocCodeType).sSeq = "??" Then
                            'check caase for list of casetypes
                            oParticipants = CaseAssociate.ListAssociates(sCaseCode, sAssocCodeType, False)
                            ' No associates of this type. Unless the case ignores that type, the
                            ' user is told they will be asked to add some. Accepting, or an
                            ' ignored type, inserts one blank associate with seq 1 and increments
                            ' HardCancelA, which later restarts the run. Declining keeps the empty
                            ' list, so the document is dropped.
                            If oParticipants.Count = 0 Then
                                If DBCode.ExecuteScalar("HasIgnoredCaseAssociate", {sCaseCode, sAssocCodeType}) = 0 Then

                                    Dim i As Integer = MsgBox("You are generating document(s) for selected" & vbCrLf & _
                                                          AssociateLabel & " of type """ & _
                                                          CaseAssociate.GetConTypeDescription(sAssocCodeType) & _
                                                          """" & vbCrLf & vbCrLf & "There are no " & _
                                                          AssociateLabel & "s of this type for this " & _
                                                          CaseLabel & vbCrLf & vbCrLf & _
                                                          "You will be prompted to add these " & _
                                                          AssociateLabel & "s to the " & _
                                                          CaseLabel & " now", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Cannot generate documents")
                                    If i = MsgBoxResult.Ok Then
                                        'generate partially by adding a dummy associate ( a blank participant)
                                        oParticipants = New List(Of CaseAssociate)
                                        oParticipants.Add(New CaseAssociate)
                                        oParticipants(0).Seq = 1
                                        HardCancelA += 1
                                    End If
                                Else
                                    oParticipants = New List(Of CaseAssociate)
                                    oParticipants.Add(New CaseAssociate)
                                    oParticipants(0).Seq = 1
                                    HardCancelA += 1
                                End If
                                oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                            Else
                                ' Associates exist, so the selection dialog decides. Cancel with
                                ' Skip caches one blank associate with seq -1, so fields get
                                ' '#-1'. A plain cancel gives an empty list that drops the
                                ' document. A dialog that returns no selection leaves the full
                                ' associate list in use, uncached.
                                Dim oForm As New CaseAssociateSelectionDialog(sCaseCode, sAssocCodeType, oDoc, False)
                                oForm.Owner = oOwner
                                oForm.ShowDialog()
                                If oForm.Cancelled Then
                                    If oForm.Skip Then
                                        oParticipants = New List(Of CaseAssociate)
                                        oParticipants.Add(New CaseAssociate)
                                        oParticipants.Item(0).Seq = -1
                                        oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                                    Else
                                        oParticipants = New List(Of CaseAssociate)
                                    End If
                                ElseIf oForm.SelectedCaseAssociates Is Nothing Then
                                    'may be possible if the selection dialog received a hard cancel

                                ElseIf oForm.SelectedCaseAssociates.Count = 0 Then
                                    'may be possible if the selection dialog received a hard cancel

                                Else
                                    ' The user's selection is cached for this document code.
                                    oParticipants = oForm.SelectedCaseAssociates
                                    oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                                End If
                                oForm = Nothing
                            End If
                        ElseIf dFields(sAssocCodeType).sSeq = "99" Then
                            'multiple times
                            oParticipants = CaseAssociate.ListAssociates(sCaseCode, sAssocCodeType, False)
                            ' '99' uses every associate. With none, accepting the message inserts
                            ' one blank associate with seq 1 and sets HardCancelB to 2; declining
                            ' leaves the empty list, so no copy is produced. Either result is
                            ' cached.
                            If oParticipants.Count = 0 Then
                                Dim i As Integer = MsgBox("You are generating document(s) for each" & vbCrLf & _
                                                      AssociateLabel & " of type """ & _
                                                      CaseAssociate.GetConTypeDescription(sAssocCodeType) & _
                                                      """" & vbCrLf & vbCrLf & "There are no " & _
                                                      AssociateLabel & "s of this type for this " & _
                                                      CaseLabel & vbCrLf & vbCrLf & _
                                                      "You will be prompted to add these " & _
                                                      AssociateLabel & "s to the " & _
                                                      CaseLabel & " now", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Cannot generate documents")
                                If i = MsgBoxResult.Ok Then
                                    'generate partially by adding a dummy associate ( a blank participant)
                                    oParticipants = New List(Of CaseAssociate)
                                    oParticipants.Add(New CaseAssociate)
                                    oParticipants(0).Seq = 1
                                    HardCancelB = 2
                                End If
                            End If
                            oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                        End If
                    End If

                    ' Nothing here ends the whole expansion with an empty list.
                    If oParticipants Is Nothing Then
                        'hard cancel if only one result (like the case above ,all others just result in the document being skipped with no cancel) there are probably a collection of participants for the case type in mParticipants?
                        Return New List(Of DocumentToGenerate)
                    Else

                        ' The current copies are snapshotted before mList is rebuilt, so each
                        ' participant is applied to every copy made for earlier types.
                        Dim oNew As New List(Of DocumentToGenerate)
                        For Each mDoc As DocumentToGenerate In mList
                            oNew.Add(mDoc)
                        Next
                        mList = New List(Of DocumentToGenerate)
                        For Each mDoc As DocumentToGenerate In oNew
                            For Each oParty As CaseAssociate In oParticipants
                                'create new documemt
                                Dim sPrefix As String = String.Empty
                                ' Each copy is a clone of the current document. It is renamed only
                                ' when there is more than one participant or the type is 'all':
                                ' 'Letter BUYER 2', or 'Letter 2' when the associate has no type.
                                Dim mNew As DocumentToGenerate = mDoc.Clone
                                'allow rename. It is possible to select only one participant in a single generation scenerio (@, not @,?) 
                                If oParticipants.Count > 1 Or sAssocCodeType.ToLower = "all" Then
                                    If String.IsNullOrEmpty(oParty.ConType) Then
                                        mNew.Name = mDoc.Name & " " & oParty.Seq.ToString
                                    Else
                                        mNew.Name = mDoc.Name & " " & oParty.ConType.Trim & " " & oParty.Seq.ToString
                                    End If
                                End If
                                ' Fields are matched again by prefix and sequence. Only ids whose
                                ' associate type equals this type, ignoring case, are rewritten,
                                ' and here the sequence is not trimmed.
                                For Each oNode As XmlNode In mNew.Fields.SelectNodes("Fields/Field")
                                    Dim oAttrib As XmlAttribute
                                    oAttrib = oNode.Attributes.GetNamedItem("id")
                                    If oAttrib.Value.IndexOf("can:") > -1 Or oAttrib.Value.IndexOf("aud:") > -1 Or oAttrib.Value.IndexOf("aus:") > -1 Then
                                        Dim sFieldName As String = String.Empty
                                        If oAttrib.Value.IndexOf("can:") > -1 Then
                                            sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("can:") + 4)
                                            sPrefix = "can:"
                                        ElseIf oAttrib.Value.IndexOf("aud:") > -1 Then
                                            sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("aud:") + 4)
                                            sPrefix = "aud:"
                                        ElseIf oAttrib.Value.IndexOf("aus:") > -1 Then
                                            sFieldName = oAttrib.Value.Substring(oAttrib.Value.IndexOf("aus:") + 4)
                                            sPrefix = "aus:"
                                        End If
                                        Dim iSplit As Integer = sFieldName.IndexOf("#")
                                        If iSplit > -1 Then
                                            Dim sSeq As String = sFieldName.Substring(iSplit + 1)
                                            If sSeq.Length > 1 Then
                                                If sSeq.Length > 2 Then
                                                    If sSeq.Substring(2, 1) = "?" Then
                                                        sSeq = sSeq.Substring(0, 3)
                                                    Else
                                                        sSeq = sSeq.Substring(0, 2)
                                                    End If
                                                Else
                                                    sSeq = sSeq.Substring(0, 2)
                                                End If
                                            End If
                                            If sSeq = "??" Or sSeq = "99" Then
                                                sFieldName = sFieldName.Substring(0, iSplit)
                                                Dim iPeriod As Integer = sFieldName.LastIndexOf(".")
                                                If iPeriod > -1 Then
                                                    If sFieldName.Substring(iPeriod + 1).ToLower = sAssocCodeType.ToLower Then
                                                        ' The original id is kept in a substitutes attribute
                                                        ' before the id is rewritten;
                                                        ' ProcessUDFsForDocumentsToGenerate looks for this
                                                        ' attribute.
                                                        Dim oAttribSource As XmlAttribute = mNew.Fields.CreateAttribute("substitutes")
                                                        oAttribSource.Value = oAttrib.Value
                                                        oNode.Attributes.SetNamedItem(oAttribSource)
                                                        Dim sSourcePrefix As String = String.Empty
                                                        Dim sPrefixAndFieldName As String = String.Empty
                                                        Dim sSuffix As String = String.Empty
                                                        Dim sUnMappedFieldName As String = sFieldName
                                                        ' For type 'all', the last dotted part becomes the
                                                        ' participant's own type in lower case, so each copy
                                                        ' points at a concrete type.
                                                        If sAssocCodeType.ToLower = "all" Then
                                                            'replace the con type with the specific contype (of one for the generation of the letter and adjust the suffix for remaining portion of the field name, or "" if none)
                                                            If String.IsNullOrEmpty(oParty.ConType) Then
                                                                sFieldName = sFieldName.Substring(0, iPeriod) & "." & sAssocCodeType.ToLower
                                                            Else
                                                                sFieldName = sFieldName.Substring(0, iPeriod) & "." & oParty.ConType.ToLower
                                                            End If
                                                        End If

                                                        ' Text before the prefix and after the
                                                        ' three-character sequence is kept. For example,
                                                        ' 'if(aud:PROP.BUYER#??)' with seq 2 becomes
                                                        ' 'if(aud:PROP.BUYER#02)'.
                                                        If oAttrib.Value.IndexOf(sPrefix) = 0 Then
                                                            sPrefixAndFieldName = sPrefix & sFieldName
                                                            sSourcePrefix = sPrefix & sUnMappedFieldName
                                                            sSuffix = oAttrib.Value.Substring(sSourcePrefix.Length + 3)
                                                        Else
                                                            sPrefixAndFieldName = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(sPrefix)) & sPrefix & sFieldName
                                                            sSourcePrefix = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(sPrefix)) & sPrefix & sUnMappedFieldName
                                                            sSuffix = oAttrib.Value.Substring(sSourcePrefix.Length + 3)
                                                        End If
                                                        ' Seq -1 becomes '#-1'; otherwise it takes the same
                                                        ' two-digit form as the subfields.
                                                        If oParty.Seq = -1 Then
                                                            oAttrib.Value = sPrefixAndFieldName & "#-1" & sSuffix
                                                        Else
                                                            oAttrib.Value = sPrefixAndFieldName & "#" & (100 + oParty.Seq).ToString.Substring(1) & sSuffix
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                mList.Add(mNew)
                            Next
                        Next
                    End If
                Next
                ' Every copy replaces the original document in the result.
                For Each oD As DocumentToGenerate In mList
                    oNewList.Add(oD)
                Next
            End If
        Next
        Return oNewList

    End Function

    ''' <summary>
    ''' Lets other classes raise the shared event. bSuccess is ByRef, so the handler's answer comes
    ''' back to the caller.
    ''' </summary>
    Public Shared Sub RaiseCreateCaseAssociateType(ByVal oOwner As Window, ByVal sCode As String, ByRef bSuccess As Boolean)
        RaiseEvent CreateCaseAssociateType(oOwner, sCode, bSuccess)
    End Sub

    ''' <summary>
    ''' Client-contact counterpart of the associate expansion, for ids that start with 'lcn:' or
    ''' contain '&gt;lcn:'. '@' sequencers add subfields per contact, and '??' and '99' make one
    ''' copy per contact. Plain numeric ordinals that match no case client are rewritten like '??'
    ''' and '99'. A cancelled selection returns an empty list for the whole run.
    ''' </summary>
    Private Shared Function ProcessCaseContactsForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)

        'scan all fields in each document in olist including subfields
        'check if the field contains a casetype code that needs a generation of multiple documents
        Dim oNewList As New List(Of DocumentToGenerate)
        Dim bMultiGeneration As Boolean = False
        Dim sGenCode As String
        Dim oClientContactsUsedInActions As New Dictionary(Of String, List(Of ClientContact))
        ' Case clients keyed by their number, used to tell an ordinal that names a case client
        ' from one that does not.
        Dim oKeyedListClients As Dictionary(Of Integer, ClientContact) = ClientContact.KeyedListClients(sCaseCode)
        ' Ordinals that name no case client, collected across all documents in list order. A
        ' document sees only the ordinals found up to and including itself.
        Dim oKeyedListIndirectClients As New Dictionary(Of String, Integer)

        For Each oDoc As DocumentToGenerate In oList

            bMultiGeneration = False
            sGenCode = String.Empty
            For Each oNode As XmlNode In oDoc.Fields.SelectNodes("Fields/Field")
                Dim oAttrib As XmlAttribute
                oAttrib = oNode.Attributes.GetNamedItem("id")
                ' 'lcn:' must start the id, while '>lcn:' may appear anywhere after other text.
                If oAttrib.Value.IndexOf("lcn:") = 0 Or oAttrib.Value.IndexOf(">lcn:") > -1 Then
                    'potential associate of case field
                    Dim sCode As String = String.Empty
                    If oAttrib.Value.IndexOf("lcn:") = 0 Then
                        sCode = oAttrib.Value.Substring(4)
                    Else
                        sCode = oAttrib.Value.Substring(oAttrib.Value.IndexOf(">lcn:") + 5)
                    End If

                    'add ordinal and multiselect suffix (27.5.18 - multiselect)
                    If sCode.IndexOf("#") > -1 Then

                        ' Everything after '#' is the ordinal, with no trimming or length cut, so
                        ' it must match a sequencer exactly.
                        Dim sOrdinal As String = sCode.Substring(sCode.IndexOf("#") + 1)
                        'code may be extended with multiselect symbol (currently ,/& or @)
                        'code may also have a substitute code for the multiselect (that didnt work) so far (2.1.19)


                        If sOrdinal = "??" Or sOrdinal = "99" Then
                            ' The document is marked for one copy per contact. If several fields
                            ' carry '??' or '99', the last one decides which.
                            bMultiGeneration = True
                            sGenCode = sOrdinal
                        ElseIf sOrdinal = "@," Or sOrdinal = "@&" Or sOrdinal.ToLower = "@r" Or sOrdinal = "@,?" Or sOrdinal = "@&?" Or sOrdinal.ToLower = "@r?" Then
                            ' Multi-select: every client of the case is listed, the action
                            ' attribute records ',', '&' or 'r', and one subfield per contact is
                            ' added with id 'lcn:<code>#NN'.
                            sCode = sCode.Substring(0, sCode.IndexOf("#"))
                            'find associates of that type
                            Dim oParticipants As List(Of ClientContact) = ClientContact.ListClients(sCaseCode)

                            'insert an action child node (it will take a @, or @& only) - the processors arnt concerned with the '?' in a multiselect if the sequencer was '@,?' or '@&?' but this matters for fileMachine processing signalling?
                            oAttrib = oDoc.Fields.CreateAttribute("action")
                            oAttrib.Value = sOrdinal.Substring(1).ToLower
                            oNode.Attributes.SetNamedItem(oAttrib)
                            '
                            'add some new subfield nodes if necessary - one for each client type. 
                            '
                            Dim oSubFields As XmlElement = oDoc.Fields.CreateElement("SubFields")
                            oNode.AppendChild(oSubFields)

                            'if multiselect clientcontact symbol set up the multiselectclientscontactform and query for the selected clients
                            If sOrdinal = "@,?" Or sOrdinal = "@&?" Or sOrdinal = "@r?" Then
                                'we can assume there will be clients because the case would not reach this far if there were no clients
                                If oParticipants.Count > 0 Then
                                    ' With the '?' forms the user may untick contacts, and
                                    ' cancelling the dialog returns an empty list for the whole
                                    ' run.
                                    Dim oForm As MultiSelectClientContacts = Nothing
                                    Try
                                        'the substring(1,1) gets the real sequencertype 
                                        '@,?  -> "," 
                                        oForm = New MultiSelectClientContacts(oParticipants, sOrdinal.Substring(1, 1), sCode, "lcn:")
                                    Catch

                                    End Try
                                    If oForm IsNot Nothing Then
                                        oForm.Owner = oOwner
                                        oForm.ShowDialog()
                                    End If
                                    If oForm.Cancelled Then
                                        oForm = Nothing
                                        Return New List(Of DocumentToGenerate)
                                    End If
                                    oForm = Nothing

                                    'user has chosen possibly a subset of the list
                                    'update the list of parties for this field - the same selection list of parties will be produced for every document (a document being a letter involve

                                    Dim CurrentCount As Integer = oParticipants.Count
                                    For mIndex = oParticipants.Count To 1 Step -1
                                        If oParticipants(mIndex - 1).Selected = False Then
                                            oParticipants.RemoveAt(mIndex - 1)
                                        End If
                                    Next
                                End If
                                ' Drops the '?' from the local sequencer; the field's action
                                ' attribute was already written without it.
                                sOrdinal = sOrdinal.Substring(0, 2)

                            End If
                            'build the subfield Nodes
                            For Each oClient As ClientContact In oParticipants
                                Dim oSub As XmlNode = oDoc.Fields.CreateElement("Field")
                                oSubFields.AppendChild(oSub)
                                oAttrib = oDoc.Fields.CreateAttribute("id")
                                'need to add .# ordinal to the end of the field too (we've already stripped from the end off the key
                                If oClient.Seq = -1 Then
                                    oAttrib.Value = "lcn:" & sCode & "#-1"
                                Else
                                    ' The same two-digit numbering as associates, so seq 4 gives
                                    ' '#04'.
                                    oAttrib.Value = "lcn:" & sCode & "#" & (100 + oClient.Seq).ToString.Substring(1)
                                End If
                                oSub.Attributes.SetNamedItem(oAttrib)
                            Next

                            'end of multiselect handler else a single value returned
                        Else
                            'sets up the indirect client sequences (in potentially all fields not just subfields) to be matched across documents at replacement of primary active concept (in the document/subfields) while entries are expanded in a subsequent step
                            Dim iOrdinalInt As Integer = 0
                            ' A numeric ordinal such as '05' is converted to 5. Anything
                            ' non-numeric stays 0 and is ignored.
                            Try
                                iOrdinalInt = CInt(sOrdinal)
                            Catch
                                'all soart of things could (and do!)be put into this ordinal field - but not ones that can be converted to integers
                            End Try
                            ' Only ordinals that are not among the case's clients are kept, keyed
                            ' by their original text, so '05' and '5' are separate keys.
                            If iOrdinalInt <> 0 Then ' if conversion failed integer ordinal would be 0. 
                                If Not oKeyedListClients.ContainsKey(iOrdinalInt) Then
                                    If Not oKeyedListIndirectClients.ContainsKey(sOrdinal) Then
                                        Try
                                            oKeyedListIndirectClients.Add(sOrdinal, iOrdinalInt)
                                        Catch

                                        End Try
                                    End If
                                End If
                            End If
                        End If

                    End If

                End If
            Next

            If bMultiGeneration = False Then
                oNewList.Add(oDoc)
            Else
                Dim mList As New List(Of DocumentToGenerate)
                mList.Add(oDoc)
                Dim oParticipants As List(Of ClientContact) = Nothing
                ' Choices are cached per document code, so later duplicates reuse them without a
                ' dialog.
                If oClientContactsUsedInActions.ContainsKey(oDoc.Document) Then
                    oParticipants = oClientContactsUsedInActions.Item(oDoc.Document)
                Else
                    If sGenCode = "??" Then
                        ' '??' asks which contacts to use. Cancel with Skip caches one blank
                        ' contact with seq -1. A plain cancel or an empty selection leaves the
                        ' list Nothing, which returns an empty list for the whole run.
                        Dim oForm As New ClientContactSelectionDialog(sCaseCode, oDoc)
                        oForm.Owner = oOwner
                        oForm.ShowDialog()
                        If oForm.Cancelled Then
                            If oForm.Skip = True Then
                                oParticipants = New List(Of ClientContact)
                                oParticipants.Add(New ClientContact)
                                oParticipants.Item(0).Seq = -1
                                oClientContactsUsedInActions.Add(oDoc.Document, oParticipants)
                            End If
                        ElseIf oForm.SelectedClientContacts Is Nothing Then
                            'may be possible if the selection dialog received a hard cancel

                        ElseIf oForm.SelectedClientContacts.Count = 0 Then
                            'may be possible if the selection dialog received a hard cancel

                        Else
                            oParticipants = oForm.SelectedClientContacts
                            oClientContactsUsedInActions.Add(oDoc.Document, oParticipants)
                        End If
                        oForm = Nothing
                    ElseIf sGenCode = "99" Then
                        'multiple times
                        oParticipants = ClientContact.ListClients(sCaseCode)
                        ' '99' takes every client contact of the case, cached for this document
                        ' code.
                        oClientContactsUsedInActions.Add(oDoc.Document, oParticipants)
                    End If
                End If

                If oParticipants Is Nothing Then
                    'hard cancel
                    Return New List(Of DocumentToGenerate)
                Else

                    Dim oNew As New List(Of DocumentToGenerate)
                    For Each mDoc As DocumentToGenerate In mList
                        oNew.Add(mDoc)
                    Next
                    mList = New List(Of DocumentToGenerate)
                    ' Each copy is cloned from the current document and named with ' Contact n'
                    ' when there is more than one contact.
                    For Each mDoc As DocumentToGenerate In oNew
                        For Each oClient As ClientContact In oParticipants
                            'create new documemt
                            Dim mNew As DocumentToGenerate = mDoc.Clone
                            If oParticipants.Count > 1 Then
                                mNew.Name = mDoc.Name & " Contact " & oClient.Seq.ToString
                            End If
                            'loop through the existing fields and add the ordinal to the fields with the same client type at position  that does not have a seq 
                            For Each oNode As XmlNode In mNew.Fields.SelectNodes("Fields/Field")
                                Dim oAttrib As XmlAttribute
                                oAttrib = oNode.Attributes.GetNamedItem("id")
                                ' Every lcn field whose ordinal is '??', '99' or a recorded
                                ' ordinal is rewritten to this contact's sequence, whatever its
                                ' code, and the old id is kept in substitutes.
                                If oAttrib.Value.IndexOf("lcn:") = 0 Or oAttrib.Value.IndexOf(">lcn:") > -1 Then
                                    'potential associate of case field
                                    Dim sCode As String = String.Empty
                                    If oAttrib.Value.IndexOf("lcn:") = 0 Then
                                        sCode = oAttrib.Value.Substring(4)
                                    Else
                                        sCode = oAttrib.Value.Substring(oAttrib.Value.IndexOf(">lcn:") + 5)
                                    End If
                                    'add ordinal and multiselect suffix (27.5.18 - multiselect)
                                    If sCode.IndexOf("#") > -1 Then
                                        Dim sOrdinal As String = sCode.Substring(sCode.IndexOf("#") + 1)
                                        'code may be extended with multiselect symbol (currently ,/& or @)
                                        If sOrdinal = "??" Or sOrdinal = "99" Or oKeyedListIndirectClients.ContainsKey(sOrdinal) Then

                                            sCode = sCode.Substring(0, sCode.IndexOf("#"))
                                            Dim oAttribSource As XmlAttribute = mNew.Fields.CreateAttribute("substitutes")
                                            oAttribSource.Value = oAttrib.Value
                                            oNode.Attributes.SetNamedItem(oAttribSource)
                                            'change value to case field code and action sequencer - the sequencer is replaced below
                                            If oAttrib.Value.IndexOf("lcn:") = 0 Then
                                                ' An id starting with 'lcn:' becomes
                                                ' 'lcn:<code>#NN', so 'lcn:NAME#??' with seq 2
                                                ' becomes 'lcn:NAME#02'. Seq -1 gives '#-1'.
                                                If oClient.Seq = -1 Then
                                                    oAttrib.Value = "lcn:" & sCode & "#-1"
                                                Else
                                                    'field may have ?? in there from document if not all participants. Should the ?'s be tagged to be used or not?
                                                    oAttrib.Value = "lcn:" & sCode & "#" & (100 + oClient.Seq).ToString.Substring(1)
                                                End If
                                            Else
                                                ' For '>lcn:' ids the text before '>lcn:' is kept,
                                                ' so 'x>lcn:NAME#99' with seq 3 becomes
                                                ' 'x>lcn:NAME#03'.
                                                If oClient.Seq = -1 Then
                                                    oAttrib.Value = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(">lcn:")) & ">lcn:" & sCode & "#-1"
                                                Else
                                                    'field may have ??? in there from document if not all participants. Should the ?'s be tagged to be used or not?
                                                    'if substitutes is to be used in the process then indicate - may as well because There is sigificance about replacing the sequence around it.
                                                    oAttrib.Value = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(">lcn:")) & ">lcn:" & sCode & "#" & (100 + oClient.Seq).ToString.Substring(1)
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            Next
                            mList.Add(mNew)
                        Next
                    Next
                End If
                ' The copies replace the original document in the result.
                For Each oD As DocumentToGenerate In mList
                    oNewList.Add(oD)
                Next
            End If

            'create a new docuement for each contype associated with the field.
        Next
        Return oNewList
    End Function

    ''' <summary>
    ''' Rebuilds the field list of each distinct document code from TempFile and sorts its sys: ids.
    ''' 'sys:dpopup' ids become popups tied to that document, and 'sys:run' ids become run commands
    ''' unless they contain 'sys:runtime'. Every other sys: id is gathered once. The popups are then
    ''' shown unless bIgnoreSysPopups is set.
    ''' </summary>
    Private Shared Sub ProcessSYSFieldsForDocumentsToGenerate(ByVal sCaseCode As String,
                                                       ByVal nActionID As Integer,
                                                       ByVal sCurrentHandler As String,
                                                       ByVal oOwner As Windows.Window,
                                                       ByVal oList As List(Of DocumentToGenerate),
                                                       ByVal bIgnoreSysPopups As Boolean,
                                                       ByRef oSYSPopups As List(Of SysPopupEntry),
                                                       ByRef oSYSRuns As List(Of SysRunEntry))

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oSYSFieldsDictionary As New Dictionary(Of String, String)
        oSYSPopups = New List(Of SysPopupEntry)
        oSYSRuns = New List(Of SysRunEntry)

        For Each oDocumentToGenerate In oList
            ' Later entries with the same document code are skipped, so their popups and run
            ' commands are collected once.
            If oDocumentDictionary.ContainsKey(oDocumentToGenerate.Document) Then
                Continue For
            End If
            oDocumentDictionary.Add(oDocumentToGenerate.Document, oDocumentToGenerate)

            ' Replaces the field list built in the first UDF pass with a fresh read of TempFile.
            GetFieldNames(oDocumentToGenerate)

            For Each oNode As XmlNode In oDocumentToGenerate.Fields.SelectNodes("Fields/Field")
                Dim xIdAttrib As XmlAttribute = oNode.Attributes.GetNamedItem("id")
                If xIdAttrib.Value.IndexOf("sys:dpopup") = 0 Then
                    Dim oSysPopup As New SysPopupEntry
                    oSysPopup.oDTG = oDocumentToGenerate
                    oSysPopup.sPopup = xIdAttrib.Value
                    oSYSPopups.Add(oSysPopup)
                ElseIf (xIdAttrib.Value.IndexOf("sys:run") = 0) And (xIdAttrib.Value.IndexOf("sys:runtime") = -1) Then
                    ' A statement that cannot be parsed comes back as Nothing and is left out of
                    ' the run list.
                    Dim oRunP As SysRunEntry = ProcessSysRun(xIdAttrib.Value)
                    If oRunP IsNot Nothing Then
                        oSYSRuns.Add(oRunP)
                    End If
                ElseIf xIdAttrib.Value.IndexOf("sys:") = 0 Then
                    If Not oSYSFieldsDictionary.ContainsKey(xIdAttrib.Value) Then oSYSFieldsDictionary.Add(xIdAttrib.Value, "")
                End If
            Next

        Next

        ' A cancelled popup reports False, which is passed to the caller by setting oSYSPopups to
        ' Nothing.
        If Not ProcessSYSFields(oSYSFieldsDictionary, oOwner, oSYSPopups, sCaseCode, nActionID, sCurrentHandler, bIgnoreSysPopups) Then
            oSYSPopups = Nothing
        End If

    End Sub

    Private Shared Function ProcessSYSFields(oSYSFields As Dictionary(Of String, String),
                                             oOwner As Windows.Window,
                                             oSysPopups As List(Of SysPopupEntry),
                                             ByVal sCaseCode As String,
                                             ByVal nActionID As Integer,
                                             ByVal sCurrentHandler As String) As Boolean

        ' Popups are shown.
        Return ProcessSYSFields(oSYSFields, oOwner, oSysPopups, sCaseCode, nActionID, sCurrentHandler, False)

    End Function

    ''' <summary>
    ''' Assembles a SYSFields document with the case code and one SYS element per key. An element
    ''' gets a name only when its key's prefix is 'sys:' in any case. It then shows each popup in
    ''' list order and stops at the first cancel. With bIgnoreSysPopups set, or no popups, it
    ''' returns True.
    ''' </summary>
    Private Shared Function ProcessSYSFields(oSYSFields As Dictionary(Of String, String),
                                             oOwner As Windows.Window,
                                             oSysPopups As List(Of SysPopupEntry),
                                             ByVal sCaseCode As String,
                                             ByVal nActionID As Integer,
                                             ByVal sCurrentHandler As String,
                                             ByVal bIgnoreSysPopups As Boolean) As Boolean

        Dim bProceed As Boolean = True
        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("SYSFields")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oSYSFields

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")

            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("SYS")
                oFieldsXMLE.AppendChild(xFieldE)

                If KV.Key.Substring(0, nColonPos + 1).ToUpper = "SYS:" Then
                    Dim sFieldName As String = KV.Key.Substring(nColonPos + 1)
                    [oF] = oFieldsXML.CreateAttribute("name")
                    [oF].Value = sFieldName
                    xFieldE.Attributes.SetNamedItem([oF])
                End If

            End If

        Next

        If Not bIgnoreSysPopups Then
            For Each Popup As SysPopupEntry In oSysPopups
                bProceed = PromptForPopups(sCaseCode, nActionID, sCurrentHandler, oOwner, Popup)
                If Not bProceed Then Exit For
            Next
        End If

        Return bProceed

    End Function

    ''' <summary>
    ''' Shows one modal popup dialog for the entry and returns False when the user cancels it.
    ''' </summary>
    Private Shared Function PromptForPopups(ByVal sCaseCode As String,
                                            ByVal nActionID As Integer,
                                            ByVal sCurrentHandler As String,
                                            oOwner As Windows.Window,
                                            TheSysPopup As SysPopupEntry) As Boolean

        Dim bReturn As Boolean = True
        Dim PromptForPopupsW As New SysPopupDialog(sCaseCode, nActionID, sCurrentHandler, TheSysPopup)
        PromptForPopupsW.Owner = oOwner
        PromptForPopupsW.ShowDialog()
        bReturn = Not PromptForPopupsW.Cancelled
        Return bReturn

    End Function

    ''' <summary>
    ''' Parses a run statement such as sys:run(app.exe args, 1) into program, parameters and run
    ''' mode. The text between the first '(' and the last ')' is used, and anything too short or
    ''' malformed returns Nothing.
    ''' </summary>
    Private Shared Function ProcessSysRun(sStatement As String) As SysRunEntry

        Dim toReturn As SysRunEntry
        Dim sExe As String
        Dim sParams As String
        Dim nRunMode As SysRunEntry.RunModes
        Dim sSysRun As String = sStatement

        ' Curly single and double quotes are turned into straight ones before any quote tests
        ' below.
        sSysRun = sSysRun.Replace("‘", "'")
        sSysRun = sSysRun.Replace("’", "'")
        sSysRun = sSysRun.Replace(ChrW(&H201C), """")
        sSysRun = sSysRun.Replace(ChrW(&H201D), """")

        If String.IsNullOrEmpty(sSysRun) Then Return Nothing
        If sSysRun.IndexOf("(") < 0 Then Return Nothing
        If sSysRun.LastIndexOf(")") < 0 Then Return Nothing
        sSysRun = sSysRun.Substring(sSysRun.IndexOf("(") + 1, (sSysRun.LastIndexOf(")") - (sSysRun.IndexOf("(") + 1))).Trim
        ' Fewer than three characters inside the brackets rejects the statement.
        If sSysRun.Length < 3 Then Return Nothing

        ' A comma counts as the mode separator only within the last three characters. For
        ' 'notepad.exe report.txt, 1' (25 characters, comma at 22) the mode is Wait and the tail
        ' is cut off. Any other value after that comma means NoWait, and 'app.exe a,b' loses ',b'
        ' the same way.
        If sSysRun.LastIndexOf(",") < (sSysRun.Length - 3) Then
            nRunMode = SysRunEntry.RunModes.NoWait
        Else
            If sSysRun.Substring(sSysRun.LastIndexOf(",") + 1).Trim = "1" Then
                nRunMode = SysRunEntry.RunModes.Wait
            Else
                nRunMode = SysRunEntry.RunModes.NoWait
            End If
            sSysRun = sSysRun.Substring(0, sSysRun.LastIndexOf(",")).Trim
        End If
        If String.IsNullOrEmpty(sSysRun) Then Return Nothing
        If sSysRun.Length < 3 Then Return Nothing

        Dim bQuoted As Boolean = False
        ' A leading single quote is removed here and put back at the start of the parameters. A
        ' program name with no parameters instead loses its last character as the closing quote.
        If sSysRun.Substring(0, 1) = "'" Then
            bQuoted = True
            sSysRun = sSysRun.Substring(1)
        End If

        ' A double-quoted program name may contain spaces, so "C:\My Tools\x.exe" -a gives program
        ' C:\My Tools\x.exe and parameters -a. A missing closing quote or an empty name returns
        ' Nothing.
        If sSysRun.Substring(0, 1) = """" Then
            If sSysRun.IndexOf("""", 1) < 0 Then Return Nothing
            sExe = sSysRun.Substring(1, sSysRun.IndexOf("""", 1) - 1)
            If bQuoted Then
                sParams = "'"
            Else
                sParams = ""
            End If
            sParams += sSysRun.Substring(sSysRun.IndexOf("""", 1) + 1).Trim
            If String.IsNullOrEmpty(sExe) Then Return Nothing
        Else
            ' Unquoted, the first space splits program from parameters, so 'app.exe /q file' gives
            ' 'app.exe' and '/q file'. Without a space the whole text is the program.
            If sSysRun.IndexOf(" ") < 0 Then
                If bQuoted Then
                    sExe = sSysRun.Trim.Substring(0, sSysRun.Trim.Length - 1)
                Else
                    sExe = sSysRun
                End If
                sParams = String.Empty
            Else
                sExe = sSysRun.Substring(0, sSysRun.IndexOf(" "))
                If bQuoted Then
                    sParams = "'"
                Else
                    sParams = ""
                End If
                sParams += sSysRun.Substring(sSysRun.IndexOf(" ") + 1).Trim
            End If
        End If

        ' Statement keeps the original text, from before the quotes were straightened.
        toReturn = New SysRunEntry
        With toReturn
            .RunMode = nRunMode
            .Statement = sStatement
            .Exe = sExe
            .Parameters = sParams
        End With

        Return toReturn

    End Function

    ''' <summary>
    ''' Collects udf, aud and aus references from each document's field ids and passes them to the
    ''' missing-value prompts. The first pass reloads each document's fields from TempFile, removes
    ''' fields without a usable id, and prompts for UDFs and AUDs. The iterative pass, run after
    ''' associate expansion, reuses every document's existing fields and prompts only for AUDs.
    ''' </summary>
    Private Shared Sub ProcessUDFsForDocumentsToGenerate(ByVal oList As List(Of DocumentToGenerate), ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal bIterative As Boolean)

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFDictionary As New Dictionary(Of String, String)
        Dim oAUDDictionary As New Dictionary(Of String, String)

        For Each oDocumentToGenerate In oList

            Dim bFirst As Boolean = False
            ' In the first pass only the first document with each code is scanned, although every
            ' document has its fields reloaded.
            If Not oDocumentDictionary.ContainsKey(oDocumentToGenerate.Document) Then
                bFirst = True
                oDocumentDictionary.Add(oDocumentToGenerate.Document, oDocumentToGenerate)
            End If

            If Not bIterative Then
                GetFieldNames(oDocumentToGenerate)
            End If

            ' The iterative pass scans every copy, because expansion gave each copy its own
            ' sequence numbers.
            If bFirst Or bIterative Then

                Dim oFieldsE As XmlElement = oDocumentToGenerate.Fields.SelectSingleNode("Fields")
                If oFieldsE Is Nothing Then Continue For

                Dim oFieldL As XmlNodeList = oFieldsE.SelectNodes("Field")
                If oFieldL Is Nothing Then Continue For

                Dim nFieldCount As Integer = oFieldL.Count
                Dim nCount As Integer = 0
                ' Field nodes are selected again on every step because removal shifts their
                ' positions. nCount advances only past a field that is kept, and nFieldCount
                ' shrinks with each removal.
                While nCount < nFieldCount
                    Dim oFieldE As XmlElement = oFieldsE.SelectNodes("Field").Item(nCount)

                    Dim xIdAttrib As XmlAttribute = Nothing
                    ' A field with a substitutes attribute was rewritten by the expansion. The
                    ' iterative pass reads its new id, while in the first pass such a field is
                    ' removed.
                    xIdAttrib = oFieldE.Attributes.GetNamedItem("substitutes")
                    If xIdAttrib Is Nothing Then
                        xIdAttrib = oFieldE.Attributes.GetNamedItem("id")
                    ElseIf bIterative Then
                        'at this stage we do want the IDs
                        xIdAttrib = oFieldE.Attributes.GetNamedItem("id")
                    Else
                        'but only want substitute in the parsing
                        xIdAttrib = Nothing
                    End If

                    ' Fields whose id is missing, empty or has no colon cannot name a source and
                    ' are removed from the document's field list.
                    If xIdAttrib Is Nothing Then
                        'This will remove Incorrectly installed (Revised) forms
                        oFieldsE.RemoveChild(oFieldE)
                        nFieldCount -= 1
                    ElseIf String.IsNullOrEmpty(xIdAttrib.Value) Then
                        oFieldsE.RemoveChild(oFieldE)
                        nFieldCount -= 1
                    ElseIf xIdAttrib.Value.IndexOf(":") < 0 Then
                        oFieldsE.RemoveChild(oFieldE)
                        nFieldCount -= 1
                    Else
                        ' An id that starts with 'udf:' is used as the key exactly, case included.
                        If xIdAttrib.Value.IndexOf("udf:") = 0 Then
                            'In case we have any stray usf fields in pre-18 forms
                            'We haven't now but leaving in for safety
                            If Not oUDFDictionary.ContainsKey(xIdAttrib.Value) Then oUDFDictionary.Add(xIdAttrib.Value, "")
                        ElseIf xIdAttrib.Value.IndexOf("udf:", 1, System.StringComparison.CurrentCultureIgnoreCase) > 0 Then
                            ' A 'udf:' reference inside an expression is cut out in lower case up
                            ' to the first ')' and then the first ',', and its quotes are removed.
                            ' So 'concat(udf:'Price', x)' becomes 'udf:price'.
                            Dim sPossibleUDFField As String = xIdAttrib.Value.ToLower
                            sPossibleUDFField = sPossibleUDFField.Substring(sPossibleUDFField.IndexOf("udf:"))
                            If sPossibleUDFField.IndexOf(")") > -1 Then
                                sPossibleUDFField = sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(")"))
                            End If
                            If sPossibleUDFField.IndexOf(",") > -1 Then
                                sPossibleUDFField = sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(","))
                            End If
                            sPossibleUDFField = sPossibleUDFField.Replace("‘", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("’", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("‛", "")
                            sPossibleUDFField = sPossibleUDFField.Replace(ChrW(&H201C), "")
                            sPossibleUDFField = sPossibleUDFField.Replace("'", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("""", "")

                            If Not oUDFDictionary.ContainsKey(sPossibleUDFField) Then oUDFDictionary.Add(sPossibleUDFField, "")

                        ElseIf xIdAttrib.Value.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            'Allow for more than 1 udf()
                            Dim sPossibleUDFField As String = xIdAttrib.Value

                            ' Function form: the name is taken from five characters after each
                            ' 'udf(' up to one character before the next ')', so 'udf('Price')'
                            ' gives 'udf:price' with its quotes dropped by those offsets. The loop
                            ' moves on to later matches and stops when no ')' follows.
                            Do While sPossibleUDFField.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1
                                'The Do loop is breaking the line into the next udf(IF( case!!!

                                sPossibleUDFField = sPossibleUDFField.Substring(sPossibleUDFField.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) + 5)
                                If sPossibleUDFField.IndexOf(")") < 0 Then
                                    'there is a problem in this string, can we use it
                                    Exit Do

                                Else
                                    'Get this far then extract it
                                    Dim sUDFfunction As String = "udf:" & sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(")") - 1)

                                    If Not oUDFDictionary.ContainsKey(sUDFfunction.ToLower) Then
                                        oUDFDictionary.Add(sUDFfunction.ToLower, "")
                                    End If
                                End If
                            Loop
                        ElseIf xIdAttrib.Value.IndexOf("aud:",
                                                           0,
                                                           StringComparison.CurrentCultureIgnoreCase) > -1 Or
                            xIdAttrib.Value.IndexOf("aus:",
                                                    0,
                                                    StringComparison.CurrentCultureIgnoreCase) > -1 Then

                            ' AUD and AUS references are scanned left to right in lower case, each
                            ' time taking whichever of 'aud:' and 'aus:' comes first.
                            Dim sPossibleAUDField As String = xIdAttrib.Value.ToLower
                            Dim sAudField As String = String.Empty

                            Dim AUSLoc As Integer = -1
                            Dim AUDLoc As Integer = -1
                            Dim AudFieldTerminator As Integer = -1

                            AUSLoc = sPossibleAUDField.IndexOf("aus:")
                            AUDLoc = sPossibleAUDField.IndexOf("aud:")

                            While AUDLoc > -1 Or AUSLoc > -1
                                If AUDLoc < 0 Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUSLoc)
                                ElseIf AUSLoc < 0 Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUDLoc)
                                ElseIf AUDLoc < AUSLoc Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUDLoc)
                                Else
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUSLoc)
                                End If

                                ' The terminator scan starts at '#', or at the beginning when
                                ' there is no '#'. It stops at the first ',', space, ')', '+',
                                ' '-', '*', '/', '\' or '@', so characters before '#' never end
                                ' the field.
                                AudFieldTerminator = sPossibleAUDField.IndexOf("#")
                                If AudFieldTerminator = -1 Then
                                    'Allow GEN files that do not contain a #00 in them
                                    ' Something like (AUS:MDCASEPRPAYMNT.CASE.02 + AUD: MDCASEPRPAYMNT.TASK.32 + AUD:MD_CASEDEBTOR.TASK.42)
                                    AudFieldTerminator = 0
                                End If
                                Dim sTerminatorChar As String
                                'A more minimal version of KHSSFieldsToSample.vb function GetNextOperandPartLoop()
                                While AudFieldTerminator < sPossibleAUDField.Length
                                    sTerminatorChar = sPossibleAUDField.Substring(AudFieldTerminator, 1)
                                    Select Case sTerminatorChar
                                        Case ","
                                            GoTo FoundAUD
                                        Case " "
                                            GoTo FoundAUD
                                        Case ")"
                                            GoTo FoundAUD
                                        Case "+"
                                            GoTo FoundAUD
                                        Case "-"
                                            GoTo FoundAUD
                                        Case "*"
                                            GoTo FoundAUD
                                        Case "/"
                                            GoTo FoundAUD
                                        Case "\"
                                            GoTo FoundAUD
                                        Case "@"
                                            GoTo FoundAUD
                                    End Select
                                    AudFieldTerminator += 1
                                End While
FoundAUD:
                                sAudField = sPossibleAUDField.Substring(0, AudFieldTerminator)
                                ' A reference without '#' gets '#00', so 'aus:seller.addr' becomes
                                ' 'aus:seller.addr#00'. In 'aud:buyer.name#01 + aus:seller.addr'
                                ' the first field stops at the space after '01', and the scan
                                ' resumes with the rest.
                                If sAudField.Length > 0 AndAlso sAudField.IndexOf("#") < 0 Then
                                    'So that #00 is tagged on if necessary
                                    sAudField &= "#00"
                                End If
                                If AudFieldTerminator < sPossibleAUDField.Length Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AudFieldTerminator)
                                Else
                                    sPossibleAUDField = String.Empty
                                End If
                                ' Quote characters are removed and each resulting field is kept
                                ' once.
                                sAudField = sAudField.Replace("‘", "")
                                sAudField = sAudField.Replace("’", "")
                                sAudField = sAudField.Replace("‛", "")
                                sAudField = sAudField.Replace(ChrW(&H201C), "")
                                sAudField = sAudField.Replace("'", "")
                                sAudField = sAudField.Replace("""", "")

                                If Not oAUDDictionary.ContainsKey(sAudField) Then
                                    oAUDDictionary.Add(sAudField, "")
                                End If

                                AUSLoc = sPossibleAUDField.IndexOf("aus:")
                                AUDLoc = sPossibleAUDField.IndexOf("aud:")
                            End While
                        End If
                        nCount += 1
                    End If
                End While

            End If

        Next

        'Only run this on the very first Action/WP and
        'not iteratively, there shouldn't be any asked for UDFs
        'after the first one...
        If Not bIterative Then
            ' The AUD request below runs on every pass, so AUD ids made concrete by the expansion
            ' are checked too.
            ProcessUDFs(oUDFDictionary, nActionID, sCaseCode)
        End If
        ProcessAUDs(oAUDDictionary, nActionID, sCaseCode)

    End Sub

    ''' <summary>
    ''' Builds a UDFS document with the case code and one UDF element per key, then asks the
    ''' database which UDFs are missing or must be prompted. An element is named with the text after
    ''' 'udf:' only when its key starts with that prefix in any case.
    ''' </summary>
    Private Shared Sub ProcessUDFs(oUDFs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)

        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("UDFS")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oUDFs

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")

            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("UDF")
                oFieldsXMLE.AppendChild(xFieldE)

                If KV.Key.Substring(0, nColonPos + 1).ToUpper = "UDF:" Then
                    Dim sFieldName As String = KV.Key.Substring(nColonPos + 1)
                    [oF] = oFieldsXML.CreateAttribute("name")
                    [oF].Value = sFieldName
                    xFieldE.Attributes.SetNamedItem([oF])
                End If

            End If

        Next

        PromptForMissingUDFs(oFieldsXML)

    End Sub

    ''' <summary>
    ''' Builds an AUDS document with the case code and one AUD element per key, split into name,
    ''' type and number, then asks the database which ones still need values.
    ''' </summary>
    Private Shared Sub ProcessAUDs(oAUDs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)


        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("AUDS")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oAUDs

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")
            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("AUD")
                oFieldsXMLE.AppendChild(xFieldE)

                Select Case KV.Key.Substring(0, nColonPos + 1).ToUpper
                    Case "AUD:", "AUS:"

                        Dim sFieldName As String = String.Empty
                        Dim sTypeName As String = String.Empty
                        Dim nFieldNumber As String = String.Empty
                        sFieldName = KV.Key.Substring(nColonPos + 1)

                        ' The text after the colon splits at the first '.' into name and type, and
                        ' the type splits at '#' into type and number. So 'aud:buyer.name#01'
                        ' gives name 'buyer', type 'name', number '01'. 'aud:buyer#05' has no dot,
                        ' so the name keeps '#05', the type is empty and the number defaults to
                        ' '01'.
                        If sFieldName.IndexOf(".") > -1 Then
                            sTypeName = sFieldName.Substring(sFieldName.IndexOf(".") + 1)
                            sFieldName = sFieldName.Substring(0, sFieldName.IndexOf("."))
                        End If
                        If sTypeName.IndexOf("#") > -1 Then
                            nFieldNumber = sTypeName.Substring(sTypeName.IndexOf("#") + 1)
                            sTypeName = sTypeName.Substring(0, sTypeName.IndexOf("#"))
                        Else
                            nFieldNumber = "01"
                        End If
                        ' Numbers are cut to two characters, so '012' becomes '01'.
                        If nFieldNumber.Length > 2 Then
                            nFieldNumber = nFieldNumber.Substring(0, 2)
                        End If

                        Dim num As Integer
                        ' A number that is not an integer takes the element out of the request;
                        ' the attributes below are still set on the detached element.
                        If Not Integer.TryParse(nFieldNumber, num) Then
                            oFieldsXMLE.RemoveChild(xFieldE)
                        End If

                        [oF] = oFieldsXML.CreateAttribute("name")
                        [oF].Value = sFieldName
                        xFieldE.Attributes.SetNamedItem([oF])

                        [oF] = oFieldsXML.CreateAttribute("type")
                        [oF].Value = sTypeName
                        xFieldE.Attributes.SetNamedItem([oF])

                        [oF] = oFieldsXML.CreateAttribute("number")
                        [oF].Value = nFieldNumber
                        xFieldE.Attributes.SetNamedItem([oF])
                End Select
            End If

        Next

        PromptForMissingAUDs(oFieldsXML)

    End Sub

    ''' <summary>
    ''' Gives each included document its own temp folder and a copy of TempFile named from the
    ''' cleaned document Name, then fills that copy. Copying keeps TempFile untouched, which matters
    ''' because duplicates and per-party copies share it.
    ''' </summary>
    Private Shared Sub InsertUDFsForDocumentsToGenerate(oList As List(Of DocumentToGenerate), ByVal oParser As UDFParsing)

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFDictionary As New Dictionary(Of String, String)

        RaiseEvent ShowGenProgress()

        Dim nTotalCount As Integer = 0
        Dim nCount As Integer = 0
        For Each orec As DocumentToGenerate In oList
            If orec.IncludeDocument Then nTotalCount += 1
        Next

        For Each orec As DocumentToGenerate In oList
            If orec.IncludeDocument Then
                nCount += 1
                RaiseEvent ChangeGenProgress(nCount, nTotalCount)
                orec.TempGenLocation = CreateATempFolder(False)
                ' For example, Name 'Letter BUYER 2' with TempFile 'a.docx' gives '<new
                ' folder>\Letter BUYER 2.docx'.
                orec.TempGenFile = System.IO.Path.Combine(orec.TempGenLocation, MakeFilePathEvenSafer(orec.Name) & System.IO.Path.GetExtension(orec.TempFile))
                KHNetworkSecurity.NetworkSecurity.FileCopy(orec.TempFile, orec.TempGenFile)
                InsertFieldNames(orec, oParser)
            End If
        Next

        RaiseEvent CloseGenProgress()

    End Sub

    ''' <summary>
    ''' Fills every sys: parse item that has no value yet by raising DoSysFunction with its key. The
    ''' handler's ByRef result is stored even when empty, and with no handler the item stays empty.
    ''' </summary>
    Private Shared Sub ProcessSYSFunctions(oOwner As Windows.Window, oParser As UDFParsing)

        For Each sKey As String In oParser.ParseItems.Keys
            If sKey.IndexOf("sys:") = 0 Then
                Dim sValue As String = String.Empty
                With oParser.ParseItems(sKey)
                    If String.IsNullOrEmpty(.sValue) Then
                        RaiseEvent DoSysFunction(oOwner, sKey, sValue)
                        .sValue = sValue
                    End If
                End With
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sends the UDF request to GetMissingOrMustPromptUDFs and raises PromptForMissingUDF for each
    ''' returned FIELDNAME. A database error is treated as no rows, so nothing is prompted.
    ''' </summary>
    Public Shared Sub PromptForMissingUDFs(oXML As System.Xml.XmlDocument)

        Dim oDS As DataSet = Nothing

        Try

            oDS = DBCode.FillDataSet("GetMissingOrMustPromptUDFs",
                                         {oXML.OuterXml})
        Catch ex As Exception
            'return empty over an error
        End Try

        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            ' When RepeatAfterListChange is set, the user is warned first, with Cancel as the
            ' default button. Cancel sets HardCancelC and skips every prompt; OK prompts as usual.
            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                          "select individuals or items from a list." & vbCrLf & vbCrLf &
                          "The program prompted you to enter such data." & vbCrLf & vbCrLf &
                          "The Generation cannot complete until all the required" & vbCrLf &
                          "information has been entered.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, "Please select required items") = MsgBoxResult.Cancel Then
                HardCancelC = True
            Else
                For Each orec As DataRow In oDS.Tables(0).Rows
                    RaiseEvent PromptForMissingUDF(CStr(orec("FIELDNAME")))
                Next
            End If
        End If

        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' AUD counterpart: each returned row's FIELDNAME, FIELDTYPE and FIELDNUMBER, converted to an
    ''' integer, go to PromptForMissingAUD.
    ''' </summary>
    Public Shared Sub PromptForMissingAUDs(oXML As System.Xml.XmlDocument)

        Dim oDS As DataSet = Nothing

        Try

            oDS = DBCode.FillDataSet("GetMissingOrMustPromptAUDs",
                                         {oXML.OuterXml})
        Catch ex As Exception
            'return empty over an error
        End Try

        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                          "select individuals or items from a list." & vbCrLf & vbCrLf &
                          "The program prompted you to enter such data." & vbCrLf & vbCrLf &
                          "The Generation cannot complete until all the required" & vbCrLf &
                          "information has been entered.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, "Please select required items") = MsgBoxResult.Cancel Then
                HardCancelC = True
            Else
                For Each orec As DataRow In oDS.Tables(0).Rows
                    RaiseEvent PromptForMissingAUD(CStr(orec("FIELDNAME")), CStr(orec("FIELDTYPE")), CInt(orec("FIELDNUMBER")))
                Next
            End If
        End If

        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

    End Sub

#Region "Case Associates"

    ''' <summary>
    ''' Relays to the MaintainCaseAssociates event. The ByRef code and type written by a handler
    ''' come back to the caller.
    ''' </summary>
    Friend Shared Sub RaiseMaintainCaseAssociates(oOwner As Windows.Window, sAssociateType As String, nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
        RaiseEvent MaintainCaseAssociates(oOwner, sAssociateType, nForceNewConnum, NewAssociateCode, NewAssociateType)
    End Sub

    ''' <summary>
    ''' Relays to EditCaseAssociate with the associate's name code, type and sequence.
    ''' </summary>
    Friend Shared Sub RaiseEditCaseAssociate(oOwner As Windows.Window, sNameCode As String, sAssociateType As String, nSeq As Integer)
        RaiseEvent EditCaseAssociate(oOwner, sNameCode, sAssociateType, nSeq)
    End Sub

#End Region

#Region "System Contacts"

    ''' <summary>
    ''' Relays the contact code and every contact detail, in the same order, to the
    ''' EditClientContact event.
    ''' </summary>
    Friend Shared Sub RaiseEditClientContact(oOwner As Windows.Window,
                                          ContactCode As String,
                                          OtherContactDetailsInitials As String,
                                          OtherContactDetailsFullName As String,
                                          OtherContactDetailsHomePhone As String,
                                          OtherContactDetailsFWorkPhone As String,
                                          OtherContactDetailsMobile As String,
                                          OtherContactDetailsFirstName As String,
                                          OtherContactDetailsSurname As String,
                                          OtherContactDetailsSalutation As String,
                                          OtherContactDetailsPPSNumber As String,
                                          OtherContactDetailsTitle As String,
                                          OtherContactDetailsAddress As String,
                                          OtherContactDetailsEamilAddress As String,
                                          OtherContactDetailsDOB As String,
                                          OtherContactDetailsMarriageDate As String,
                                          OtherContactDetailsOccupation As String,
                                          OtherContactDetailsDateofDeath As String,
                                          OtherContactDetailsMaritalStatus As String,
                                          OtherContactDetailsFaxNumber As String,
                                          OtherContactDetailsPostalCode As String,
                                          OtherContactDetailsCounty As String,
                                          OtherContactDetailsClientNumber As String)

        RaiseEvent EditClientContact(oOwner,
                                    ContactCode,
                                    OtherContactDetailsInitials,
                                    OtherContactDetailsFullName,
                                    OtherContactDetailsHomePhone,
                                    OtherContactDetailsFWorkPhone,
                                    OtherContactDetailsMobile,
                                    OtherContactDetailsFirstName,
                                    OtherContactDetailsSurname,
                                    OtherContactDetailsSalutation,
                                    OtherContactDetailsPPSNumber,
                                    OtherContactDetailsTitle,
                                    OtherContactDetailsAddress,
                                    OtherContactDetailsEamilAddress,
                                    OtherContactDetailsDOB,
                                    OtherContactDetailsMarriageDate,
                                    OtherContactDetailsOccupation,
                                    OtherContactDetailsDateofDeath,
                                    OtherContactDetailsMaritalStatus,
                                    OtherContactDetailsFaxNumber,
                                    OtherContactDetailsPostalCode,
                                    OtherContactDetailsCounty,
                                    OtherContactDetailsClientNumber
                                    )

    End Sub

    ''' <summary>
    ''' Relays to MaintainClientContacts.
    ''' </summary>
    Friend Shared Sub RaiseMaintainClientContacts(oOwner As Windows.Window)
        RaiseEvent MaintainClientContacts(oOwner)
    End Sub

#End Region

#Region "Members and Constants"
#End Region

#Region "Events"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Call this when you wish to display a dialog that allows a user to maintain the popup paragraphs for a given partner and precedent type
    ''' </summary>
    ''' <param name="oOwner"></param>
    ''' <remarks></remarks>
    Friend Shared Sub RaiseMaintainPopupParagraphs(ByVal oOwner As System.Windows.Window)
        RaiseEvent MaintainPopupParagraphs(oOwner)
    End Sub
    ''' <summary>
    ''' Call this if you want this method to let you know when you should open up a dialog that allows the user to add a popup paragraph
    ''' </summary>
    ''' <param name="sFile">The name of the recently generated precedent to open. If user is the author then they will be able to add any popup paragraphs</param>
    ''' <remarks>Works in conjunction with the main framework class</remarks>
    Friend Shared Sub RaiseLaunchDocument(ByVal sFile As String)
        ' The file path is passed through unchanged to the LaunchPrecedent handlers.
        RaiseEvent LaunchPrecedent(sFile)
    End Sub

    ''' <summary>
    ''' If you wish to launch the document assist module then simply call this method
    ''' </summary>
    ''' <remarks>Only raises the event if the user has privileges</remarks>
    Friend Shared Sub RaiseStartDocAssist()
        ' MyAuthorisations always returns an instance, so the check depends only on whether the
        ' handler may use Document Assists.
        If MyAuthorisations?.CanDocumentAssists Then
            RaiseEvent StartDocAssist()
        End If
    End Sub
    ''' <summary>
    ''' Returns the name of the process that is currently being executed
    ''' </summary>
    ''' <returns>String containing the name of the process</returns>
    ''' <remarks>Used extensively when looking at the registry and setting up folders</remarks>
    Public Shared Function GetMyRunName() As String
        Dim myProcess As Process = Process.GetCurrentProcess
        Dim sName As String = myProcess.ProcessName
        Dim nPos As Integer
        nPos = sName.IndexOf(".")
        ' Everything from the first dot is dropped, so "Gen.Host" becomes "Gen". This name becomes
        ' a folder level under Evlavel.
        If nPos > -1 Then
            sName = sName.Substring(0, nPos)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' Returns the location of the Evlavel temp folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>This folder is where the Evlavel data and preview folders are located</remarks>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            ' A cached path is returned at once; an empty cache means no earlier call succeeded.
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If
            Try
                ' Local application data is preferred, with the system temp path as a fallback.
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                ' A trailing backslash is removed before checking that the base folder exists.
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            ' The layout is <local app data>\Evlavel\<run name>\Temp. Each level is created in
            ' turn and any failure returns "".
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            sPath = Path.Combine(sPath, GetMyRunName)

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            sPath = Path.Combine(sPath, "Temp")

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelTempFolderPath = sPath
            Return sPath

        End Get
    End Property

    ''' <summary>
    ''' Returns root application folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property EvlavelApplicationFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            ' The same caching, base folder choice and trailing-backslash rule as
            ' EvlavelTempFolderPath.
            If Not String.IsNullOrEmpty(msEvlavelApplicationFolderPath) Then
                Return msEvlavelApplicationFolderPath
            End If
            Try
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' The layout is <local app data>\Evlavel\<run name>, so the temp folder sits inside
            ' this one.
            sPath = Path.Combine(sPath, GetMyRunName)

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelApplicationFolderPath = sPath
            Return sPath

        End Get
    End Property

    ''' <summary>
    ''' Returns the location of the Evlavel document generation folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>In this folder the various partners and precedents are stored, thus cutting down on download time. It also allows for user generated and inserted text etc</remarks>
    Public Shared ReadOnly Property EvlavelDocGenFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            ' Cached like the other folder properties. This folder is <local app
            ' data>\Evlavel\AzurePrecedents, with no run-name level, so every process name shares
            ' it.
            If Not String.IsNullOrEmpty(msEvlavelDocGenFolderPath) Then
                Return msEvlavelDocGenFolderPath
            End If
            Try
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' PrepareDocuments takes blob names relative to this folder, and precedents below it
            ' are cached under the matching subfolder.
            sPath = Path.Combine(sPath, "AzurePrecedents")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelDocGenFolderPath = sPath
            Return sPath

        End Get
    End Property
    ''' <summary>
    ''' Creates a Guid based folder for temporary work.
    ''' Hence - we *never* use the same directory
    ''' </summary>
    ''' <param name="bClear">if true, the existing temp folders are cleared as well</param>
    ''' <returns>String containing the newly generated folder path</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        ' Returns a new, empty folder under EvlavelTempFolderPath, named with a GUID without
        ' dashes (32 hex characters), or an empty string when it cannot be created. Every call
        ' also clears the Roaming counterpart of the temp path. bClear also clears every existing
        ' subfolder of the temp path.
        Dim sPathRet As String
        Dim sBase As String
        Dim sUseme As String
        Dim sXPathProfiles As String
        Dim asDirs() As String
        Dim sDir As String
        Dim nCount As Integer

        sBase = EvlavelTempFolderPath


        sXPathProfiles = sBase
        ' When the temp path contains '\Local\' in any case, the same path under '\Roaming\' is
        ' cleared: each of its subfolders is emptied and deleted, with errors ignored. For
        ' example, '...\AppData\Local\Evlavel\Gen\Temp' maps to
        ' '...\AppData\Roaming\Evlavel\Gen\Temp'.
        Dim nFoundIt As Integer = sXPathProfiles.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase)

        If nFoundIt > -1 Then
            Dim sCurrentSection As String
            sCurrentSection = sXPathProfiles.Substring(nFoundIt, 7)
            sXPathProfiles = sXPathProfiles.Replace(sCurrentSection, "\Roaming\")
            Try
                asDirs = Directory.GetDirectories(sXPathProfiles)
                For nCount = 0 To asDirs.Count - 1
                    sDir = asDirs(nCount)
                    Try
                        ClearFolder(sDir, True)
                    Catch
                        'do nothing
                    End Try
                Next nCount
            Catch ex As Exception
                'do nothing we continue anyway
            End Try
        End If
        '
        If bClear Then
            ' bClear deletes every GUID folder already in the temp path, whichever call created
            ' it.
            Try
                asDirs = Directory.GetDirectories(sBase)
                For nCount = 0 To asDirs.Count - 1
                    sDir = asDirs(nCount)
                    Try
                        ClearFolder(sDir, True)
                    Catch
                        'do nothing
                    End Try
                Next nCount
            Catch ex As Exception
                'do nothing we continue anyway
            End Try
        End If
        ' A fresh GUID per call means no two calls return the same folder.
        sUseme = System.Guid.NewGuid().ToString().Replace("-", "")

        sUseme = Path.Combine(sBase, sUseme)
        Try
            Directory.CreateDirectory(sUseme)
        Catch ex As Exception
            Return ""
        End Try

        sPathRet = sUseme
        Return sPathRet

    End Function
    ''' <summary>
    ''' Deletes files and subfolders in a folder.
    ''' </summary>
    ''' <param name="sPath">folder to clear</param>
    ''' <param name="bDeleteFolderItself">if true the folder itself is also deleted</param>
    ''' <remarks></remarks>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        ' Deletes every file, first resetting its attributes to Normal so read-only files can be
        ' deleted. It then clears each subfolder recursively and finally removes the folder itself
        ' when asked. Listings are copied to lists first so deleting does not disturb the
        ' enumeration. Every error is ignored, and a missing folder is left alone.
        If Directory.Exists(sPath) Then
            Dim files = Directory.EnumerateFiles(sPath)
            Dim lstFiles As New List(Of String)
            Dim ii As Integer = 0
            Do While ii < files.Count
                lstFiles.Add(files(ii))
                ii += 1
            Loop
            ii = 0
            Do While ii < lstFiles.Count
                Try
                    Try
                        KHNetworkSecurity.NetworkSecurity.FileSetAttributes(lstFiles(ii), FileAttributes.Normal)
                    Catch
                        'whatever
                    End Try
                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(lstFiles(ii))
                Catch
                    'whatever
                End Try
                ii += 1
            Loop
            Dim dirs = Directory.EnumerateDirectories(sPath)
            Dim lstDirs As New List(Of String)
            Dim jj As Integer = 0
            Do While jj < dirs.Count
                lstDirs.Add(dirs(jj))
                jj += 1
            Loop
            jj = 0
            Do While jj < lstDirs.Count
                Try
                    ClearFolder(lstDirs(jj), True)
                Catch ex As Exception
                    'do nothing
                End Try
                jj += 1
            Loop
            Try
                If bDeleteFolderItself Then
                    Directory.Delete(sPath, True)
                End If
            Catch
                'whatever
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Call to set the data "service" to null so that the next call will reconnect
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Discard()
        ' Sets the shared data object to Nothing.
        moData = Nothing
    End Sub
    ''' <summary>
    ''' Fetches the unique case code for the selected matter.
    ''' </summary>
    ''' <param name="nActionID">nActionID</param>
    ''' <returns>String containing the case code</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCaseCode(ByVal nActionID As Integer) As String
        '
        '
        Dim sRet As String = String.Empty
        ' Returns the CASECODE of the first row CCFetchAllDiary gives for the action, or an empty
        ' string when the query fails or returns no rows.
        Dim moDS As DataSet = Nothing
        '
        Try
            moDS = DBCode.FillDataSet("CCFetchAllDiary", nActionID.ToString)
        Catch
            'do nothing
        End Try
        '
        If Not (moDS Is Nothing) Then
            If Not (moDS.Tables Is Nothing) Then
                If moDS.Tables.Count > 0 Then
                    If Not (moDS.Tables(0).Rows Is Nothing) Then
                        If moDS.Tables(0).Rows.Count > 0 Then
                            sRet = moDS.Tables(0).Rows(0)("CASECODE")
                        End If
                    End If
                End If
            End If
        End If
        '
        Try
            If Not (moDS Is Nothing) Then
                moDS.Dispose()
            End If
        Catch
            'do nothing
        End Try
        '
        Try
            moDS = Nothing
        Catch
            'do nothing
        End Try
        '
        GetCaseCode = sRet

    End Function

    ''' <summary>
    ''' Returns the type of file so that the appropriate preview control can be used
    ''' </summary>
    ''' <param name="sFile">Full path to file</param>
    ''' <returns>String containing the file extension. Files of the same type can be previewed in the same manner</returns>
    ''' <remarks>This method is also referenced in the PopupParagraphsForm and the ChooseFromOptionsForm</remarks>
    Friend Shared Function GetFileTypeForPreview(ByVal sFile As String) As String
        ' For 'C:\Docs\a.docx' returns 'DOCX'. A path with no extension, or one Path.GetExtension
        ' rejects, returns an empty string.
        Dim sExt As String = String.Empty
        Try
            sExt = Path.GetExtension(sFile)
        Catch
            'We don't care about this exception and also we don't want method calls terminated by it
        End Try
        If Not String.IsNullOrEmpty(sExt) Then
            If sExt.Substring(0, 1) = "." Then
                sExt = sExt.Substring(1)
            End If
        End If
        sExt = sExt.ToUpper
        Return sExt
    End Function

    ''' <summary>
    ''' Replaces certain non-acceptable characters in a string
    ''' </summary>
    ''' <param name="sOrg">Original string</param>
    ''' <returns>String with swapped characters</returns>
    ''' <remarks></remarks>
    Friend Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        ' Keeps letters a to z and A to Z, digits, '#', '$', '@', space and '.', and replaces
        ' every other character with one '_', so the length is unchanged: 'Smith/Jones: Lease'
        ' becomes 'Smith_Jones_ Lease'. Path separators and colons are replaced too, and the calls
        ' here pass names, not full paths.
        Dim nLen As Integer
        Dim nIndex As Integer
        Dim sChar As String
        Dim bValid As Boolean
        Dim sRet As String = ""


        nLen = sOrg.Length

        For nIndex = 1 To nLen
            sChar = sOrg.Substring(nIndex - 1, 1)
            bValid = True
            Select Case True
                Case sChar >= "a" And sChar <= "z"
                Case sChar >= "A" And sChar <= "Z"
                Case sChar >= "0" And sChar <= "9"
                Case sChar = "#"
                Case sChar = "$"
                Case sChar = "@"
                Case sChar = " "
                Case sChar = "."
                Case Else
                    bValid = False
            End Select
            If bValid Then
                sRet = sRet & sChar
            Else
                sRet = sRet & "_"
            End If
        Next nIndex


        Return sRet

    End Function

    ''' <summary>
    ''' Returns the client name and matter description for a given matter name
    ''' </summary>
    ''' <param name="sMatter">Must be the name of the case in Evlavel</param>
    ''' <param name="sClientName">Updated with the client name</param>
    ''' <param name="sMatterDescription">Updated with the matter description</param>
    ''' <remarks>These properties are exposed in the header footer class for usage in Reader</remarks>
    Friend Shared Sub GetCaseDetails(ByVal sMatter As String, ByRef sClientName As String, ByRef sMatterDescription As String)
        Dim oXsearch As XmlDocument
        Dim oSearchRoot As XmlElement
        Dim oXAttr As XmlAttribute
        Dim oField As XmlElement
        Dim oDS As DataSet = Nothing
        Dim bIsOk As Boolean
        '
        '
        oXsearch = New XmlDocument
        ' The search asks XMLGetCaseFields, as handler 'ADM', for the matter description and
        ' client name of the case.
        oSearchRoot = oXsearch.CreateElement("search")
        oXsearch.AppendChild(oSearchRoot)
        oXAttr = oXsearch.CreateAttribute("case")
        oXAttr.Value = sMatter
        oSearchRoot.Attributes.SetNamedItem(oXAttr)
        oXAttr = oXsearch.CreateAttribute("handler")
        oXAttr.Value = "ADM"
        oSearchRoot.Attributes.SetNamedItem(oXAttr)
        '
        oField = oXsearch.CreateElement("Field")
        oSearchRoot.AppendChild(oField)
        oXAttr = oXsearch.CreateAttribute("ID")
        oXAttr.Value = "mat:description"
        oField.Attributes.SetNamedItem(oXAttr)

        oField = oXsearch.CreateElement("Field")
        oSearchRoot.AppendChild(oField)
        oXAttr = oXsearch.CreateAttribute("ID")
        oXAttr.Value = "cnt:name"
        oField.Attributes.SetNamedItem(oXAttr)
        '
        '
        Try
            oDS = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", oXsearch.OuterXml)
        Catch
            'do nothing
        End Try
        ' The result must have a first table with rows and the columns RetrievalCode, Prompt and
        ' VALUE; otherwise the method returns with the outputs unchanged.
        bIsOk = False
        If Not (oDS Is Nothing) Then
            If oDS.Tables IsNot Nothing Then
                If oDS.Tables.Count > 0 Then
                    bIsOk = True
                End If
            End If
        End If
        If Not bIsOk Then
            Try
                oDS.Dispose()
                oDS = Nothing
            Catch ex As Exception
                'do nothing
            End Try
            Exit Sub
        End If

        bIsOk = False
        If oDS.Tables(0).Rows Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
            Catch ex As Exception
                'do nothing
            End Try
            Exit Sub
        Else
            If oDS.Tables(0).Rows.Count = 0 Then
                Try
                    oDS.Dispose()
                    oDS = Nothing
                Catch ex As Exception
                    'do nothing
                End Try
                Exit Sub
            Else
                If oDS.Tables(0).Columns Is Nothing Then
                    Try
                        oDS.Dispose()
                        oDS = Nothing
                    Catch ex As Exception
                        'do nothing
                    End Try
                    Exit Sub
                Else
                    If Not oDS.Tables(0).Columns.Contains("RetrievalCode") Then
                        Try
                            oDS.Dispose()
                            oDS = Nothing
                        Catch ex As Exception
                            'do nothing
                        End Try
                        Exit Sub
                    Else
                        If Not oDS.Tables(0).Columns.Contains("Prompt") Then
                            Try
                                oDS.Dispose()
                                oDS = Nothing
                            Catch ex As Exception
                                'do nothing
                            End Try
                            Exit Sub
                        Else
                            If Not oDS.Tables(0).Columns.Contains("VALUE") Then
                                Try
                                    oDS.Dispose()
                                    oDS = Nothing
                                Catch ex As Exception
                                    'do nothing
                                End Try
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If
        End If
        '
        '
        Dim oDR As DataRow
        '
        For Each oDR In oDS.Tables(0).Rows
            ' Each row is matched on RetrievalCode, and a repeated code leaves the last row's
            ' value.
            Select Case oDR.Item("RetrievalCode")
                Case "mat:description"
                    sMatterDescription = oDR("VALUE")
                Case "cnt:name"
                    sClientName = oDR("VALUE")
            End Select
        Next
        '
        Try
            oDS.Dispose()
            oDS = Nothing
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether or not the user has privileges to give authorisations.
    ''' The supervisor status is looked up once and then cached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property IsSupervisor() As Boolean
        Get
            ' The first read triggers the lookup. If the value is still 0 afterwards, for example
            ' because the query threw, it is fixed at 2 so later reads do not query again.
            If mnIsSupervisor = 0 Then
                GetSupervisorStatusAndPrivileges()
            End If
            If mnIsSupervisor = 1 Then
                Return True
            ElseIf mnIsSupervisor = 2 Then
                Return False
            Else
                mnIsSupervisor = 2
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' gets the context key
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub GetCK()
        Dim ds As DataSet = Nothing
        Dim dr1 As DataRow = Nothing
        ' The first row's CK column becomes the context key; any failure keeps the previous key.
        Try
            ds = DBCode.FillDataSetWithoutTransaction("GetCK")
            dr1 = ds.Tables(0).Rows.Item(0)
        Catch ex As Exception
            'do nothing
        End Try
        Try
            If dr1 IsNot Nothing Then
                ContextKey = dr1("CK")
                dr1 = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' gets supervisor status and privileges
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub GetSupervisorStatusAndPrivileges()
        ' Looks up the current handler. Supervisor status and every privilege are granted only
        ' when the stored Supervisor value equals HashString('Yes', handler & 'Supervisor');
        ' otherwise the BitWiseID bits apply. No tables means no supervisor and no privileges, and
        ' an exception leaves both values as they were.
        Try
            Dim ds As DataSet = DBCode.FillDataSetWithoutTransaction("GetHandlerNETLogon", msCurrentHandler)
            If ds.Tables.Count = 0 Then
                mnIsSupervisor = 2
                mnPrivileges = 0
                Exit Sub
            End If
            Dim Supervisor As String, nBitWise As Long
            ' With no row, the empty supervisor text never equals the non-empty Base64 hash, so
            ' the handler is treated as a non-supervisor with no privileges.
            If ds.Tables(0).Rows.Count = 0 Then
                Supervisor = "" 'irrelevant but provide meaningful assignment
                nBitWise = 0
            Else
                Supervisor = ds.Tables(0).Rows(0)("Supervisor")
                nBitWise = ds.Tables(0).Rows(0)("BitWiseID")
            End If
            If HashString("Yes", msCurrentHandler & "Supervisor") = Supervisor Then
                mnIsSupervisor = 1
                mnPrivileges = MaxPrivileges
            Else
                mnIsSupervisor = 2
                mnPrivileges = nBitWise
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' hashes a string
    ''' </summary>
    ''' <param name="StringToHash"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String) As String
        ' HMAC-SHA512, keyed with the prefix followed by the context key, with key and message
        ' both encoded as UTF-32 (four bytes per character). The 64-byte result is returned as 88
        ' Base64 characters. A stored value matches only if it was produced with the same
        ' encoding, key order and inputs.
        Dim UTF As New UTF32Encoding
        Dim key As Byte() = UTF.GetBytes(sPrefix & ContextKey)
        Dim message As Byte() = UTF.GetBytes(StringToHash)
        Dim myhmacsha512 As New HMACSHA512(key)
        Dim hashValue As Byte() = myhmacsha512.ComputeHash(message)
        Return Convert.ToBase64String(hashValue)
    End Function

    ''' <summary>
    ''' Docks out the precedent generator preview
    ''' </summary>
    ''' <param name="oOwner">The window that is calling this method</param>
    ''' <param name="oDTG">The DocumentToGenerate that you want to preview</param>
    ''' <remarks>Using shared variables, subsequent calls in a session will not re-dockout.</remarks>
    Friend Shared Sub DoDockout(ByVal oOwner As System.Windows.Window, ByVal oDTG As DocumentToGenerate)
        ' Saves the docked-out choice so later runs open docked out. The window is created once
        ' and then reused.
        Call RegCode.GetAppRegistryKey.SetValue("DockOutPreview", "yes")
        ShowDockedOutPreview = "yes"
        If ShowDockedOutPreview = "yes" Then
            If moDockedOutPreview Is Nothing Then
                moDockedOutPreview = New DockedOutPreview(oDTG)
            End If
        End If

        If moDockedOutPreview IsNot Nothing Then
            ' The window is re-owned, shown and Refocus raised only when its owner changes, so
            ' repeated calls from the same window do nothing more.
            If moDockedOutPreview IsNot oOwner AndAlso moDockedOutPreview.Owner IsNot oOwner Then
                moDockedOutPreview.Owner = oOwner
                moDockedOutPreview.Show()
                RaiseEvent Refocus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Previews the currently selected file
    ''' </summary>
    ''' <param name="pvPreview">The preview control in a window that is calling this method</param>
    ''' <param name="oDTG">The selected document to generate</param>
    ''' <remarks>If the preview is docked out, the docked out window shows the document instead</remarks>
    Friend Shared Sub DoPreview(ByVal pvPreview As PreviewControl, ByVal oDTG As DocumentToGenerate)
        ' When a docked-out window exists, the document goes there and pvPreview is not touched.
        ' Otherwise a visible control previews the document's FilePathUNC, and Nothing clears it.
        If moDockedOutPreview Is Nothing Then
            If pvPreview.Visibility = Visibility.Visible Then
                If oDTG Is Nothing Then
                    pvPreview.Clear()
                    Exit Sub
                End If
                pvPreview.PreviewFile(oDTG.Name, oDTG.FilePathUNC, GetFileTypeForPreview(oDTG.FilePathUNC), "", 0)
            End If
        Else
            moDockedOutPreview.DTG = oDTG
        End If
    End Sub
    ''' <summary>
    ''' Frees up garbage dictionary entries
    ''' </summary>
    ''' <remarks>Only call when ALL the files of the current process are not needed</remarks>
    Public Shared Sub Cleanup()
        ' Keys are copied to a list first because removing entries while enumerating the
        ' dictionary's Keys would throw.
        Dim oDTG As Guid
        Dim oList As New List(Of Guid)
        For Each oDTG In moGarbage.Keys
            oList.Add(oDTG)
        Next
        For Each oDTG In oList
            moGarbage(oDTG).Dispose()
            moGarbage.Remove(oDTG)
        Next
        oList = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Handler signatures for the events above. The ByRef parameters let a handler pass results
    ''' back to the code that raised the event.
    ''' </summary>
    Public Delegate Sub CreateCaseAssociateTypeEventHandler(ByVal oOwner As System.Windows.Window, ByVal sCode As String, ByRef bCreated As Boolean)
    Public Delegate Sub DoSysFunctionEventHandler(ByVal oOwner As System.Windows.Window, ByVal sSysFunctionString As String, ByRef sResult As String)
    Public Delegate Sub EditCaseAssociateEventHandler(ByVal oOwner As System.Windows.Window, ByVal sNameCode As String, ByVal sAssociateType As String, ByVal nSeq As Integer)
    Public Delegate Sub EditClientContactEventHandler(ByVal oOwner As System.Windows.Window, ByVal ContactCode As String, ByVal OtherContactDetailsInitials As String, ByVal OtherContactDetailsFullName As String, ByVal OtherContactDetailsHomePhone As String, ByVal OtherContactDetailsFWorkPhone As String, ByVal OtherContactDetailsMobile As String, ByVal OtherContactDetailsFirstName As String, ByVal OtherContactDetailsSurname As String, ByVal OtherContactDetailsSalutation As String, ByVal OtherContactDetailsPPSNumber As String, ByVal OtherContactDetailsTitle As String, ByVal OtherContactDetailsAddress As String, ByVal OtherContactDetailsEamilAddress As String, ByVal OtherContactDetailsDOB As String, ByVal OtherContactDetailsMarriageDate As String, ByVal OtherContactDetailsOccupation As String, ByVal OtherContactDetailsDateofDeath As String, ByVal OtherContactDetailsMaritalStatus As String, ByVal OtherContactDetailsFaxNumber As String, ByVal OtherContactDetailsPostalCode As String, ByVal OtherContactDetailsCounty As String, ByVal OtherContactDetailsClientNumber As String)
    Public Delegate Sub ErrorUpdatingPrecedentEventHandler(oOwner As System.Windows.Window, ByVal sFilePath As String, oError As KHDocManager.DocManagerResult)
    Public Delegate Sub LaunchPrecedentEventHandler(ByVal sFile As String)
    Public Delegate Sub MaintainCaseAssociatesEventHandler(oOwner As System.Windows.Window, ByVal sAssociateType As String, nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
    Public Delegate Sub MaintainClientContactsEventHandler(oOwner As System.Windows.Window)
    Public Delegate Sub MaintainPopupParagraphsEventHandler(oOwner As System.Windows.Window)
    Public Delegate Sub PromptForMissingAUDEventHandler(sAUDFieldName As String, sAUDAssociateType As String, nAUDAssociateNumber As Integer)
    Public Delegate Sub PromptForMissingUDFEventHandler(sUDFFieldName As String)
    Public Delegate Sub StartDocAssistEventHandler()

    Friend Delegate Sub RefocusEventHandler()

    Public Delegate Sub ChangeGenProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangeParseProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangePrepareProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub CloseGenProgressEventHandler()
    Public Delegate Sub CloseParseProgressEventHandler()
    Public Delegate Sub ClosePrepareProgressEventHandler()

    Public Delegate Sub ShowGenProgressEventHandler()
    Public Delegate Sub ShowParseProgressEventHandler()
    Public Delegate Sub ShowPrepareProgressEventHandler()

    ''' <summary>
    ''' One HandlerAuthorisations instance is stored in the application's resources under
    ''' 'MyAuthorisations', so its answers are cached for the whole application. Without a current
    ''' application, a new uncached instance is returned on every read.
    ''' </summary>
    Friend Shared ReadOnly Property MyAuthorisations As HandlerAuthorisations
        Get
            Dim oResult As HandlerAuthorisations = Nothing
            Try
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Resources IsNot Nothing AndAlso Not System.Windows.Application.Current.Resources.Contains("MyAuthorisations") Then
                    System.Windows.Application.Current.Resources.Add("MyAuthorisations", New HandlerAuthorisations)
                End If
            Catch
                'Do nothing
            End Try
            Try
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Resources IsNot Nothing Then
                    oResult = TryCast(System.Windows.Application.Current.Resources("MyAuthorisations"), HandlerAuthorisations)
                End If
            Catch
                'Do nothing
            End Try
            If oResult Is Nothing Then
                oResult = New HandlerAuthorisations
            End If
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Reads the first manifest resource whose name contains 'revenuedebtbreakdown.xml'
    ''' (case-sensitive) into a new XmlDocument. Names are listed from the calling assembly, but the
    ''' stream is opened from this assembly, so the resource has to be reachable from both. If no
    ''' name matches, the document is returned empty, with no root.
    ''' </summary>
    Friend Shared ReadOnly Property RevenueDebtBreakdownXML As XmlDocument
        Get
            Dim sXML As String = ""
            For Each sName As String In Assembly.GetCallingAssembly.GetManifestResourceNames
                If sName.IndexOf("revenuedebtbreakdown.xml") > -1 Then
                    Dim sr As New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream(sName))
                    sXML = sr.ReadToEnd
                    sr.Close()
                    sr.Dispose()
                    Exit For
                End If
            Next
            Dim oXML As New XmlDocument
            If Not String.IsNullOrEmpty(sXML) Then
                oXML.LoadXml(sXML)
            End If
            Return oXML
        End Get
    End Property

End Class

Public Class DependentAction
    ''' <summary>
    ''' Rows from CheckDependentActionsCompleted for the action, one per dependent action. A query
    ''' error gives an empty list with bAnyUndone False.
    ''' </summary>
    Public Shared Function ListDependentActions(ByVal nActionID As Integer, ByRef bAnyUndone As Boolean) As List(Of DependentAction)
        Dim oResults As New List(Of DependentAction)
        Dim oDS As DataSet = Nothing
        bAnyUndone = False
        Try
            oDS = DBCode.FillDataSet("CheckDependentActionsCompleted", {nActionID.ToString})
        Catch
            'Do nothing
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oItem As New DependentAction
                oItem.TimeFrame = CStr(oRow("TimeFrame"))
                ' Any time frame other than 'Any Time' is prefixed with its amount, so amount 3
                ' and frame 'Days' give '3 Days'.
                If oRow("TimeFrame") <> "Any Time" Then oItem.TimeFrame = oRow("TimeFrameAmount").ToString & " " & oItem.TimeFrame
                oItem.DependentActionCode = CStr(oRow("DependentActionCode"))
                oItem.DependentActionDescription = CStr(oRow("Description"))
                ' A Done value of 0 marks the action as not done and sets bAnyUndone, which
                ' GetDocumentsToGenerate uses to stop generation.
                If oRow("Done") = 0 Then
                    bAnyUndone = True
                    oItem.Done = False
                Else
                    oItem.Done = True
                End If
                oResults.Add(oItem)
            Next
        End If
        Try
            If oDS IsNot Nothing Then oDS.Dispose()
        Catch
            'Do nothing
        End Try
        Try
            oDS = Nothing
        Catch
            'Do nothing
        End Try
        Return oResults
    End Function
    Public Property TimeFrame As String
    Public Property DependentActionCode As String
    Public Property DependentActionDescription As String
    Public Property Done As Boolean
    ''' <summary>
    ''' Binding helpers: undone actions show red and bold, done ones black and normal.
    ''' </summary>
    Public ReadOnly Property ForegroundBrush As System.Windows.Media.Brush
        Get
            If Done Then
                Return System.Windows.Media.Brushes.Black
            Else
                Return System.Windows.Media.Brushes.Red
            End If
        End Get
    End Property
    Public ReadOnly Property FontWeight As System.Windows.FontWeight
        Get
            If Done Then
                Return System.Windows.FontWeights.Normal
            Else
                Return System.Windows.FontWeights.Bold
            End If
        End Get
    End Property
End Class

''' <summary>
''' One stored field value of an SDLT form, with the form's id and name repeated on every item.
''' </summary>
Friend Class SDLTItem
    Public Property sFieldName As String
    Public Property sFieldValue As String
    Public Property nFormID As Integer
    Public Property sFormName As String
    Public Property bIsText As Boolean

    ''' <summary>
    ''' Lists the form's fields from GetSDLTParameterandQuery. An IsText value that cannot be
    ''' converted leaves it False, and a query error gives an empty list.
    ''' </summary>
    Public Shared Function ListSDLTItems(ByVal nSDLTFormID As Integer)
        Dim oDS As DataSet = Nothing
        Dim oRes As New List(Of SDLTItem)
        Try
            oDS = DBCode.FillDataSet("GetSDLTParameterandQuery", {nSDLTFormID.ToString})
        Catch
            'Do nothing
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oItem As New SDLTItem
                oItem.nFormID = nSDLTFormID
                oItem.sFormName = CStr(oRow("FormName"))
                oItem.sFieldName = CStr(oRow("FieldName"))
                oItem.sFieldValue = CStr(oRow("Value"))
                Try
                    oItem.bIsText = CBool(oRow("IsText"))
                Catch
                    'Do nothing
                End Try

                oRes.Add(oItem)
            Next
        End If
        Try
            If oDS IsNot Nothing Then oDS.Dispose()
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

        Return oRes
    End Function

End Class

''' <summary>
''' Answers whether the handler may use named permission groups, caching each answer so every group
''' is looked up once per instance.
''' </summary>
Friend Class HandlerAuthorisations
    Private moAuthorisations As Dictionary(Of String, Boolean)
    Private msCurrentHandler As String = String.Empty
    ''' <summary>
    ''' For a supervisor, as reported by KHSkins, the group is checked with
    ''' HandlerIsAuthorisedToControlGroup and allowed when the result is non-zero. Anyone else is
    ''' allowed every group. The answer is cached either way.
    ''' </summary>
    Private Function CanDoThis(ByVal sThis As String) As Boolean
        CanDoThis = False
        If moAuthorisations.ContainsKey(sThis) Then
            CanDoThis = moAuthorisations(sThis)
        Else
            If KHSkins.KHSkin.IsSupervisor Then
                CanDoThis = DBCode.ExecuteScalar("HandlerIsAuthorisedToControlGroup", {msCurrentHandler, sThis}) <> 0
            Else
                CanDoThis = True
            End If
            moAuthorisations.Add(sThis, CanDoThis)
        End If
    End Function
    Public ReadOnly Property CanMaintainClientAndCaseDetails As Boolean
        Get
            Return CanDoThis("Maintain Client and Case details")
        End Get
    End Property
    Public ReadOnly Property ShowMaintainClientAndCaseDetails As System.Windows.Visibility
        Get
            If CanDoThis("Maintain Client and Case details") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Opening precedents needs both the Action Flow Setup and Precedents groups. And evaluates
    ''' both sides, so both answers get cached.
    ''' </summary>
    Public ReadOnly Property CanOpenPrecedents As Boolean
        Get
            Return CanDoThis("Action Flow Setup") And CanDoThis("Precedents")
        End Get
    End Property
    Public ReadOnly Property ShowOpenPrecedents As System.Windows.Visibility
        Get
            If CanDoThis("Action Flow Setup") And CanDoThis("Precedents") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CanDocumentAssists As Boolean
        Get
            Return CanDoThis("Document Assists")
        End Get
    End Property
    Public ReadOnly Property ShowDocumentAssists As System.Windows.Visibility
        Get
            If CanDoThis("Document Assists") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Always True, for bindings that need a constant.
    ''' </summary>
    Public ReadOnly Property TrueIsTrue As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The handler is captured at construction, so an instance keeps answering for the handler that
    ''' was logged on when it was created.
    ''' </summary>
    Public Sub New()
        moAuthorisations = New Dictionary(Of String, Boolean)
        msCurrentHandler = ComponentLogon.LogonHandler.sHandler
    End Sub
End Class

''' <summary>
''' sSeq is the '??' or '99' sequencer recorded for an associate type, and sPrefix is the field
''' prefix it came from.
''' </summary>
Friend Class CAType
    Public Property sSeq As String
    Public Property sPrefix As String
End Class
