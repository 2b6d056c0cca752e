Imports System.Diagnostics.Process
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Imports System.Data
Imports System.Xaml
Imports System.Windows.Markup
Imports Microsoft.Win32

Imports KHNetworkSecurity

Imports ComponentLogon
Imports EvlavelData
Imports KHDocManager
Imports KHSkins
Imports KHCommonControls
Imports System.Data.SqlClient
Imports KHAzureFunctions
Imports System.Text
Imports System.Windows


Partial Public Class KHNetDocumentGenerator

#Region "Events"

#Region " Close ParseProgress "

    Public Shared Event CloseParseProgress As CloseParseProgressEventHandler

#End Region

#Region " Close GenerateProgress "

    Public Shared Event ShowGenProgress As ShowGenProgressEventHandler

    Public Shared Event ChangeGenProgress As ChangeGenProgressEventHandler

    Public Shared Event CloseGenProgress As CloseGenProgressEventHandler

#End Region

#Region " Error Updating Precedent "

    Public Shared Event ErrorUpdatingPrecedent As ErrorUpdatingPrecedentEventHandler

#End Region

#Region " Create CaseAssociate Type "

    Public Shared Event CreateCaseAssociateType As CreateCaseAssociateTypeEventHandler

#End Region

#End Region


    ''' <summary>
    ''' Builds one SDLT XML file from the items for nSDLTFormID and passes it through the same
    ''' preparation pipeline as other documents. Returns Nothing if logon fails.
    ''' </summary>
    Public Shared Function GetSDLTsToGenerate(ByVal oOwner As System.Windows.Window, ByVal nSDLTFormID As Integer, ByVal nActionID As Integer) As System.Collections.Generic.List(Of DocumentToGenerate)

        BusyOrNot.SetBusy()

        'show preview if docked out
        ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

        ' A failed logon returns Nothing before any state changes. Callers must tell this apart
        ' from an empty list.
        If Not LogonHandler.LogonToEvlavel("DorreRa") Then Return Nothing
        GetCK()
        msCurrentHandler = LogonHandler.sHandler

        'get PrivacyStatus and Supervisor status
        GetSupervisorStatusAndPrivileges()

        'get the casecode
        Dim sCAseCode As String = String.Empty
        ' A lookup failure is ignored. The case code stays empty and the case details and file
        ' name are built from that empty value.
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

        'define document to generate
        Dim oDocumentsToGenerate As New System.Collections.Generic.List(Of DocumentToGenerate)
        Dim oSDLTItems As Generic.List(Of SDLTItem) = SDLTItem.ListSDLTItems(nSDLTFormID)
        Dim oSDLTDocumentToGenerate As New DocumentToGenerate

        'get the path of the temporary folder
        Dim sTempFolder As String = CreateATempFolder(False)

        'create sdlt xml document
        Dim oSDLTDocument As New Xml.XmlDocument()
        ' The declaration is created without an encoding and then given "utf-8".
        ' `XmlDocument.Save` writes the file in the encoding the declaration names.
        Dim oSDLTNewXmlDeclaration As Xml.XmlDeclaration = oSDLTDocument.CreateXmlDeclaration("1.0", Nothing, Nothing)
        oSDLTNewXmlDeclaration.Encoding = System.Text.Encoding.UTF8.WebName
        oSDLTDocument.AppendChild(oSDLTNewXmlDeclaration)

        Dim oSDLTNewRootNode As Xml.XmlElement = oSDLTDocument.CreateElement("SDLTXML")
        oSDLTDocument.AppendChild(oSDLTNewRootNode)

        Dim oSDLTNewElement As Xml.XmlElement = oSDLTDocument.CreateElement("SDLT")
        oSDLTNewRootNode.AppendChild(oSDLTNewElement)

        'create Items
        If oSDLTItems.Count > 0 Then
            oSDLTDocumentToGenerate.Document = oSDLTItems(0).sFormName
            ' The pattern is FormName_CaseCode_ddMMyyyy_HHmmss. Names made within the same second
            ' for the same form and case are identical.
            oSDLTDocumentToGenerate.Name = oSDLTItems(0).sFormName & "_" & MakeFilePathEvenSafer(sCAseCode) & "_" & Date.Now.ToString("ddMMyyyy_HHmmss")
            oSDLTDocumentToGenerate.IsOptional = False
            oSDLTDocumentToGenerate.IncludeDocument = True
            For Each oSDLTItem As SDLTItem In oSDLTItems
                Dim oSDNewItemElement As Xml.XmlElement = oSDLTDocument.CreateElement(oSDLTItem.sFieldName)
                oSDLTNewElement.AppendChild(oSDNewItemElement)

                Dim newAtt As Xml.XmlAttribute = oSDLTDocument.CreateAttribute("isText")
                newAtt.Value = oSDLTItem.bIsText.ToString
                oSDNewItemElement.Attributes.SetNamedItem(newAtt)
                newAtt = oSDLTDocument.CreateAttribute("Value")
                newAtt.Value = oSDLTItem.sFieldValue.ToString

                ' Non-text values have ": " collapsed to ":" and are wrapped in square brackets
                ' unless already present. For example "a: b" becomes "[a:b]" and "[x" becomes
                ' "[x]". An empty value stays empty.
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


                oSDNewItemElement.Attributes.SetNamedItem(newAtt)

            Next
        End If

        'add to the list
        oSDLTDocumentToGenerate.TempLocation = sTempFolder
        oSDLTDocumentToGenerate.FilePath = System.IO.Path.Combine(sTempFolder, "SDLT.sdlt")
        oSDLTDocumentToGenerate.OverrideFilePathUNC(oSDLTDocumentToGenerate.FilePath)

        oSDLTDocumentToGenerate.TempFile = oSDLTDocumentToGenerate.FilePath

        ' The file must exist on disk before the pipeline runs, because FilePath and TempFile both
        ' point at it.
        oSDLTDocument.Save(oSDLTDocumentToGenerate.FilePath)

        oDocumentsToGenerate.Add(oSDLTDocumentToGenerate)

        BusyOrNot.SetBusy()

        'get the documents
        Dim oGeneratedDocuments As System.Collections.Generic.List(Of DocumentToGenerate) = GetDocumentsToGenerate(oDocumentsToGenerate, oOwner, nActionID, sCAseCode, msCurrentHandler)

        ' Any error while closing the docked preview is ignored. The field is cleared so the next
        ' call starts without a preview.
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
    ''' Builds the list for a document code. The whole logon, case lookup and list load is repeated
    ''' while a generation pass sets Redo. Unlike the action-based overload, the list is reloaded
    ''' from scratch on every pass.
    ''' </summary>
    Public Shared Function GetDocumentsToGenerateForTDOC(ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sDocumentCodeToGenerate As String) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oGeneratedDocuments As System.Collections.Generic.List(Of DocumentToGenerate)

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

            Dim oDocumentsToGenerate As System.Collections.Generic.List(Of DocumentToGenerate) = DocumentToGenerate.ListDocuments(sDocumentCodeToGenerate)

            Dim bShowProperties As Boolean = False
            For Each oItem As DocumentToGenerate In oDocumentsToGenerate
                ' The selection window is needed if any document is excluded by default, lets the
                ' user change inclusion, or has no precedent. Cancelling it, or getting Nothing
                ' back, leaves an empty list.
                If Not oItem.IncludeDocument Or oItem.AllowIncludeChange Or Not oItem.PrecedentExists Then
                    bShowProperties = True
                    Exit For
                End If
            Next

            If bShowProperties Then
                Dim oDynPropDlg As New DocumentSelectionWindow(nActionID)
                oDynPropDlg.Owner = oOwner
                oDynPropDlg.ShowDialog()

                If Not oDynPropDlg.Cancelled Then
                    oDocumentsToGenerate = oDynPropDlg.DocumentsToGenerate
                    If oDocumentsToGenerate Is Nothing Then oDocumentsToGenerate = New System.Collections.Generic.List(Of DocumentToGenerate)
                Else
                    oDocumentsToGenerate = New System.Collections.Generic.List(Of DocumentToGenerate)
                End If

                oDynPropDlg = Nothing
            Else
                oDocumentsToGenerate = PrepareDocuments(oOwner, oDocumentsToGenerate)
            End If

            For Each oDocument As DocumentToGenerate In oDocumentsToGenerate

                ' A "?" in the name means the user must supply the name. Cancelling any one naming
                ' dialog abandons the whole run with an empty list.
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

            ' A document with DocNaming is copied next to its generated file under that name,
            ' keeping the original extension. An existing file of that name is reused, not
            ' overwritten. Name is changed even if the copy fails, and a failed copy leaves
            ' TempGenFile unchanged.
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
    ''' Action-based entry point. It returns Nothing on logon failure, on a no-access result and on
    ''' a hard cancel. A cancelled naming dialog gives an empty list.
    ''' </summary>
    Public Shared Function GetDocumentsToGenerate(ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oDocumentsPreAiA As Generic.List(Of DocumentToGenerate) = Nothing
        Dim nPrevCount As Integer = 0
        Dim oDocumentsToGenerate As System.Collections.Generic.List(Of DocumentToGenerate)

        ' These shared flags are cleared once per call. HardCancelC is tested after every pass.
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
            Dim nListDependentActions As System.Collections.Generic.List(Of DependentAction) = DependentAction.ListDependentActions(nActionID, bNoAccess)

            ' When the dependent actions cannot be accessed, those actions are shown and nothing
            ' is generated.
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

            ' On the first pass, or when a redo pass sees a different number of documents, the
            ' list is reloaded and may show the selection window again. With an unchanged count
            ' the previous pass's list and choices are reused, and only PrepareDocuments runs on
            ' them.
            If oDocumentsPreAiA Is Nothing Then
                oDocumentsPreAiA = DocumentToGenerate.ListDocuments(nActionID)

                For Each oItem As DocumentToGenerate In oDocumentsPreAiA
                    If Not oItem.IncludeDocument Or oItem.AllowIncludeChange Or Not oItem.PrecedentExists Then
                        bShowProperties = True
                        Exit For
                    End If
                Next

            Else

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

            ' Recorded after selection so the next redo pass compares against the list the user
            ' ended up with.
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

            ' A hard cancel closes all three progress windows and returns Nothing, skipping the
            ' rename and preview cleanup below.
            If HardCancelC Then
                RaiseEvent ClosePrepareProgress()
                RaiseEvent CloseParseProgress()
                RaiseEvent CloseGenProgress()
                Return Nothing
            End If

        Loop While Redo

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
    ''' Same as the overload below with popups allowed.
    ''' </summary>
    Friend Shared Function GetDocumentsToGenerate(ByVal oList As System.Collections.Generic.List(Of DocumentToGenerate), ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal CurrentHandler As String) As System.Collections.Generic.List(Of DocumentToGenerate)
        Return GetDocumentsToGenerate(oList, oOwner, nActionID, sCaseCode, CurrentHandler, False)
    End Function

    ''' <summary>
    ''' Prepares the given documents in a fixed order. UDFs come first, then SYS fields, case
    ''' associates and a second UDF pass, then contacts. Run commands and helper programs follow,
    ''' then a full content parse, and finally UDF insertion. Nothing means cancel or redo, and an
    ''' empty list means nothing to generate.
    ''' </summary>
    Friend Shared Function GetDocumentsToGenerate(ByVal oList As System.Collections.Generic.List(Of DocumentToGenerate), ByVal oOwner As System.Windows.Window, ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal CurrentHandler As String, ByVal bSkipPopups As Boolean) As System.Collections.Generic.List(Of DocumentToGenerate)

        Dim oPopupList As System.Collections.Generic.List(Of SysPopupEntry) = Nothing
        Dim oRunList As System.Collections.Generic.List(Of SysRunEntry) = Nothing

        Dim oParsing As UDFParsing

        'raise the show parse progress bar event
        RaiseEvent ShowParseProgress()
        RaiseEvent ChangeParseProgress(1, 8)

        'first parse UDFs as we may need them for the docs to generate exe
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ProcessUDFsForDocumentsToGenerate(oList, nActionID, sCaseCode, False)
            ' A hard cancel here drops the list so every later stage is skipped and an empty list
            ' is returned.
            If HardCancelC Then
                oList = Nothing
            End If
        End If

        RaiseEvent ChangeParseProgress(2, 8)


        'process SYS field for document to generate
        'get the popups that are to be run and the exes to be run
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ProcessSYSFieldsForDocumentsToGenerate(sCaseCode, nActionID, CurrentHandler, oOwner, oList, bSkipPopups, oPopupList, oRunList)
            ' If SYS processing leaves no popup list, the run is abandoned and an empty list is
            ' returned.
            If oPopupList Is Nothing Then
                oList = Nothing
            End If
        End If

        RaiseEvent ChangeParseProgress(3, 8)

        'get any case associate details which may be required for the subject
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oList = ProcessCaseAssociatesForDocumentsToGenerate(sCaseCode, oOwner, oList)
            ' The second UDF pass runs after case associates are chosen, so values that depend on
            ' them can resolve.
            ProcessUDFsForDocumentsToGenerate(oList, nActionID, sCaseCode, True)
        End If

        RaiseEvent ChangeParseProgress(4, 8)

        'process the contact details for the actionid
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oList = ProcessCaseContactsForDocumentsToGenerate(sCaseCode, oOwner, oList)
        End If

        RaiseEvent ChangeParseProgress(5, 8)

        'run the run commands
        oParsing = New UDFParsing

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

            ' Redo set during the run-command parse returns Nothing, which makes the calling loop
            ' start the whole sequence again.
            If Redo Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

        End If

        RaiseEvent ChangeParseProgress(6, 8)

        If oRunList IsNot Nothing Then
            For Each oRun As SysRunEntry In oRunList
                Dim p As New Process
                p.StartInfo.FileName = oRun.Exe
                If Not String.IsNullOrEmpty(oRun.Parameters) Then
                    p.StartInfo.Arguments = oRun.Parameters
                End If
                p.StartInfo.WindowStyle = ProcessWindowStyle.Normal

                p.Start()
                ' Only Wait entries block until the program exits. Other entries keep running
                ' while preparation continues.
                If oRun.RunMode = SysRunEntry.RunModes.Wait Then
                    p.WaitForExit()
                End If
            Next
        End If

        RaiseEvent ChangeParseProgress(7, 8)

        'now need to parse the document(s) contents for any other UDFs (or any UDFs with parameters)
        oParsing = New UDFParsing
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oParsing.ParseSettings.CurrentHandler = CurrentHandler
            oParsing.ParseSettings.sCase = sCaseCode
            oParsing.ParseSettings.nActionID = nActionID
            oParsing.ParseSettings.SysPopups = oPopupList

            oParsing.BuildParseItemList(oList)

            ProcessSYSFunctions(oOwner, oParsing)

            oParsing.ProcessItems(oOwner)

            If HardCancelC Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            ' Redo is held False while the progress window closes and set True only afterwards.
            ' Handlers of CloseParseProgress therefore see no redo pending, while the caller still
            ' repeats.
            If HardCancelA > 0 Then
                HardCancelA = 0
                Redo = False
                RaiseEvent CloseParseProgress()
                Redo = True
                Return Nothing
            End If

            ' Only the value 2 triggers a redo. Any other value is left as it is.
            If HardCancelB = 2 Then
                HardCancelB = 0
                Redo = True
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            If Redo Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

        End If

        RaiseEvent ChangeParseProgress(8, 8)
        'go through the list and insert the UDFs
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            InsertUDFsForDocumentsToGenerate(oList, oParsing)
        End If

        'the documents are prepared for generation or the user has cancelled so just return an empty list
        If oList Is Nothing Then
            RaiseEvent CloseParseProgress()
            Return New System.Collections.Generic.List(Of DocumentToGenerate)
        Else
            RaiseEvent CloseParseProgress()
            Return oList
        End If

    End Function

End Class
