Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports KHNetCls2
Imports ComponentLogon
Imports KeyholeNetDoc

Imports EvlavelData


Partial Public Class KHNetDocumentGenerator

    ''' <summary>
    ''' Expands associate fields. "@" sequencers add SubFields in place, and "??" or "99" fields
    ''' clone the document once per chosen associate. Returns an empty list when the user aborts.
    ''' </summary>
    Private Shared Function ProcessCaseAssociatesForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)

        'scan all fields in each document in olist including subfields
        'check if the field contains a casetype code that needs a generation of multiple documents
        Dim oNewList As New List(Of DocumentToGenerate)
        Dim oAssociatesUsedInActions As New Dictionary(Of String, List(Of CaseAssociate))
        For Each oDoc As DocumentToGenerate In oList

            Dim dFields As New Dictionary(Of String, CAType)

            ' Only direct Field children of Fields are scanned. SubFields appended below sit under
            ' a Field, so they are never rescanned or rewritten by the expansion pass.
            For Each oNode As XmlNode In oDoc.Fields.SelectNodes("Fields/Field")

                'check fields
                Dim oAttrib As XmlAttribute
                Dim sPrefix As String = String.Empty
                oAttrib = oNode.Attributes.GetNamedItem("id")
                ' Any position in the id counts, not just the start. If more than one prefix
                ' appears, "can:" wins over "aud:", which wins over "aus:".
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
                        ' Normalises the sequencer to two characters, or three when the third is
                        ' "?". For example "@,?x" gives "@,?", "??!" gives "??", and a single
                        ' character is left as is. The trimming matters because the expansion pass
                        ' does not trim.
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

                        If sSeq = "??" Or sSeq = "99" Then
                            sFieldName = sFieldName.Substring(0, iSplit)
                            Dim iPeriod As Integer = sFieldName.LastIndexOf(".")
                            If iPeriod > -1 Then
                                sFieldName = sFieldName.Substring(iPeriod + 1)
                                ' Keyed by the last dotted segment only. The first field of a type
                                ' fixes its sSeq and sPrefix, and later duplicates are ignored.
                                ' Fields without a period are never expanded.
                                If Not dFields.ContainsKey(sFieldName) Then
                                    Dim oType As New CAType
                                    oType.sSeq = sSeq
                                    oType.sPrefix = sPrefix
                                    dFields.Add(sFieldName, oType)
                                End If
                            End If

                        ElseIf sSeq = "@," Or sSeq = "@&" Or sSeq.ToLower = "@r" Or sSeq = "@,?" Or sSeq = "@&?" Or sSeq = "@r?" Then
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
                                    ' Cancelling the multiselect abandons the whole run, including
                                    ' documents already built.
                                    If oForm.Cancelled Then
                                        oForm = Nothing
                                        Return New List(Of DocumentToGenerate)
                                    End If
                                    oForm = Nothing

                                    'user has chosen possibly a subset of the list
                                    'update the list of parties for this field - the same selection list of parties will be produced for every document (a document being a letter involve

                                    Dim CurrentCount As Integer = oParticipants.Count
                                    ' Walks backwards so RemoveAt does not shift items that have
                                    ' not been visited yet.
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
                            ' Drops the leading "@": "@," gives ",". "@R" becomes "r" through
                            ' ToLower. The "?" has already been removed above.
                            oAttrib.Value = sSeq.Substring(1).ToLower
                            oNode.Attributes.SetNamedItem(oAttrib)

                            ' "all" fields keep the action attribute but get no SubFields. They
                            ' are expanded per party in the document loop instead.
                            If sConCode.ToLower = "all" Then
                                Continue For
                            End If

                            Dim oSubFields As XmlElement = oDoc.Fields.CreateElement("SubFields")
                            oNode.AppendChild(oSubFields)

                            'for every associate create a subfield node 
                            For Each oAssoc As CaseAssociate In oParticipants
                                Dim oSub As XmlNode = oDoc.Fields.CreateElement("Field")
                                oSubFields.AppendChild(oSub)
                                oAttrib = oDoc.Fields.CreateAttribute("id")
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
                ' Documents with no expandable fields pass through as the same instance.
                oNewList.Add(oDoc)
            Else
                ' The original document seeds the expansion but only its clones reach the output.
                Dim mList As New List(Of DocumentToGenerate)
                mList.Add(oDoc)
                For Each sAssocCodeType As String In dFields.Keys
                    Dim oParticipants As List(Of CaseAssociate) = Nothing
                    ' Participants are cached by oDoc.Document, not by associate type. A second
                    ' expansion type in the same document, or a later entry for the same Document,
                    ' reuses the first list. With 2 participants and 2 types this gives 2 x 2 = 4
                    ' clones.
                    If oAssociatesUsedInActions.ContainsKey(oDoc.Document) Then
                        oParticipants = oAssociatesUsedInActions.Item(oDoc.Document)
                    Else
                        If dFields(sAssocCodeType).sSeq = "??" Then
                            'check caase for list of casetypes
                            oParticipants = CaseAssociate.ListAssociates(sCaseCode, sAssocCodeType, False)
                            If oParticipants.Count = 0 Then
                                ' When the scalar is non-zero there is no prompt, and a
                                ' placeholder is used directly.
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
                                        ' The placeholder associate has Seq 1, so the fields get
                                        ' "#01" and one document is still produced.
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
                                Dim oForm As New CaseAssociateSelectionDialog(sCaseCode, sAssocCodeType, oDoc, False)
                                oForm.Owner = oOwner
                                oForm.ShowDialog()
                                If oForm.Cancelled Then
                                    If oForm.Skip Then
                                        oParticipants = New List(Of CaseAssociate)
                                        oParticipants.Add(New CaseAssociate)
                                        ' Skip produces one document whose fields get "#-1" rather
                                        ' than a real sequence.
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
                                    oParticipants = oForm.SelectedCaseAssociates
                                    oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                                End If
                                oForm = Nothing
                            End If
                        ElseIf dFields(sAssocCodeType).sSeq = "99" Then
                            'multiple times
                            oParticipants = CaseAssociate.ListAssociates(sCaseCode, sAssocCodeType, False)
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
                            ' Stored even when empty. With no associates and Cancel chosen, this
                            ' document produces no clones.
                            oAssociatesUsedInActions.Add(oDoc.Document, oParticipants)
                        End If
                    End If

                    ' Nothing aborts the whole run and returns an empty list, dropping documents
                    ' already built. An empty list only drops this document, because the loops
                    ' below then produce no clones. A cancelled MsgBox leaves the empty list from
                    ' ListAssociates, so it only drops the document.
                    If oParticipants Is Nothing Then
                        'hard cancel if only one result (like the case above ,all others just result in the document being skipped with no cancel) there are probably a collection of participants for the case type in mParticipants?
                        Return New List(Of DocumentToGenerate)
                    Else

                        ' mList is rebuilt while it is being read, so it is copied first. Each
                        ' pass multiplies every document so far by the participants of one type.
                        Dim oNew As New List(Of DocumentToGenerate)
                        For Each mDoc As DocumentToGenerate In mList
                            oNew.Add(mDoc)
                        Next
                        mList = New List(Of DocumentToGenerate)
                        For Each mDoc As DocumentToGenerate In oNew
                            For Each oParty As CaseAssociate In oParticipants
                                'create new documemt
                                Dim sPrefix As String = String.Empty
                                Dim mNew As DocumentToGenerate = mDoc.Clone
                                'allow rename. It is possible to select only one participant in a single generation scenerio (@, not @,?) 
                                If oParticipants.Count > 1 Or sAssocCodeType.ToLower = "all" Then
                                    If String.IsNullOrEmpty(oParty.ConType) Then
                                        mNew.Name = mDoc.Name & " " & oParty.Seq.ToString
                                    Else
                                        mNew.Name = mDoc.Name & " " & oParty.ConType.Trim & " " & oParty.Seq.ToString
                                    End If
                                End If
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
                                                    ' Only fields of the type expanded in this pass are
                                                    ' rewritten. Other types are left for their own
                                                    ' pass.
                                                    If sFieldName.Substring(iPeriod + 1).ToLower = sAssocCodeType.ToLower Then
                                                        ' Keeps the id as it was before the rewrite, on the
                                                        ' cloned node.
                                                        Dim oAttribSource As XmlAttribute = mNew.Fields.CreateAttribute("substitutes")
                                                        oAttribSource.Value = oAttrib.Value
                                                        oNode.Attributes.SetNamedItem(oAttribSource)
                                                        Dim sSourcePrefix As String = String.Empty
                                                        Dim sPrefixAndFieldName As String = String.Empty
                                                        Dim sSuffix As String = String.Empty
                                                        Dim sUnMappedFieldName As String = sFieldName
                                                        ' For "all", the last segment becomes the party's
                                                        ' ConType in lower case, or stays "all" when the
                                                        ' party has none.
                                                        If sAssocCodeType.ToLower = "all" Then
                                                            'replace the con type with the specific contype (of one for the generation of the letter and adjust the suffix for remaining portion of the field name, or "" if none)
                                                            If String.IsNullOrEmpty(oParty.ConType) Then
                                                                sFieldName = sFieldName.Substring(0, iPeriod) & "." & sAssocCodeType.ToLower
                                                            Else
                                                                sFieldName = sFieldName.Substring(0, iPeriod) & "." & oParty.ConType.ToLower
                                                            End If
                                                        End If

                                                        If oAttrib.Value.IndexOf(sPrefix) = 0 Then
                                                            sPrefixAndFieldName = sPrefix & sFieldName
                                                            sSourcePrefix = sPrefix & sUnMappedFieldName
                                                            ' The suffix skips the source prefix and field name
                                                            ' plus three characters: the "#" and the
                                                            ' two-character sequence. For "can:a.b#??!" the
                                                            ' source prefix "can:a.b" has length 7, so the
                                                            ' suffix starts at 10 and keeps "!".
                                                            sSuffix = oAttrib.Value.Substring(sSourcePrefix.Length + 3)
                                                        Else
                                                            sPrefixAndFieldName = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(sPrefix)) & sPrefix & sFieldName
                                                            sSourcePrefix = oAttrib.Value.Substring(0, oAttrib.Value.IndexOf(sPrefix)) & sPrefix & sUnMappedFieldName
                                                            sSuffix = oAttrib.Value.Substring(sSourcePrefix.Length + 3)
                                                        End If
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
                For Each oD As DocumentToGenerate In mList
                    oNewList.Add(oD)
                Next
            End If
        Next
        Return oNewList

    End Function

    ''' <summary>
    ''' bSuccess is passed ByRef so handlers can set it. With no handlers attached it keeps the
    ''' caller's value.
    ''' </summary>
    Public Shared Sub RaiseCreateCaseAssociateType(ByVal oOwner As Window, ByVal sCode As String, ByRef bSuccess As Boolean)
        RaiseEvent CreateCaseAssociateType(oOwner, sCode, bSuccess)
    End Sub

    ''' <summary>
    ''' Client-contact counterpart of the associate expansion. It also records integer ordinals that
    ''' are not direct client keys, so they can be renumbered with each clone.
    ''' </summary>
    Private Shared Function ProcessCaseContactsForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)

        'scan all fields in each document in olist including subfields
        'check if the field contains a casetype code that needs a generation of multiple documents
        Dim oNewList As New List(Of DocumentToGenerate)
        Dim bMultiGeneration As Boolean = False
        Dim sGenCode As String
        Dim oClientContactsUsedInActions As New Dictionary(Of String, List(Of ClientContact))
        Dim oKeyedListClients As Dictionary(Of Integer, ClientContact) = ClientContact.KeyedListClients(sCaseCode)
        Dim oKeyedListIndirectClients As New Dictionary(Of String, Integer)

        For Each oDoc As DocumentToGenerate In oList

            bMultiGeneration = False
            sGenCode = String.Empty
            For Each oNode As XmlNode In oDoc.Fields.SelectNodes("Fields/Field")
                Dim oAttrib As XmlAttribute
                oAttrib = oNode.Attributes.GetNamedItem("id")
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

                        ' The ordinal is everything after the first "#", neither trimmed nor cut.
                        ' Unlike associate fields, "??" and "99" must match exactly, with nothing
                        ' following.
                        Dim sOrdinal As String = sCode.Substring(sCode.IndexOf("#") + 1)
                        'code may be extended with multiselect symbol (currently ,/& or @)
                        'code may also have a substitute code for the multiselect (that didnt work) so far (2.1.19)


                        If sOrdinal = "??" Or sOrdinal = "99" Then
                            bMultiGeneration = True
                            ' If several fields ask for multi generation, the last code scanned
                            ' decides between "??" and "99".
                            sGenCode = sOrdinal
                        ElseIf sOrdinal = "@," Or sOrdinal = "@&" Or sOrdinal.ToLower = "@r" Or sOrdinal = "@,?" Or sOrdinal = "@&?" Or sOrdinal.ToLower = "@r?" Then
                            sCode = sCode.Substring(0, sCode.IndexOf("#"))
                            'find associates of that type
                            Dim oParticipants As List(Of ClientContact) = ClientContact.ListClients(sCaseCode)

                            'insert an action child node (it will take a @, or @& only) - the processors arnt concerned with the '?' in a multiselect if the sequencer was '@,?' or '@&?' but this matters for fileMachine processing signalling?
                            oAttrib = oDoc.Fields.CreateAttribute("action")
                            ' The action is written before the "?" is removed at the end of the
                            ' multiselect block, so "@,?" gives ",?" here. That later strip only
                            ' changes the local sOrdinal.
                            oAttrib.Value = sOrdinal.Substring(1).ToLower
                            oNode.Attributes.SetNamedItem(oAttrib)
                            '
                            'add some new subfield nodes if necessary - one for each client type. 
                            '
                            Dim oSubFields As XmlElement = oDoc.Fields.CreateElement("SubFields")
                            ' SubFields is appended before any selection, so a field with no
                            ' clients still gets an empty SubFields.
                            oNode.AppendChild(oSubFields)

                            'if multiselect clientcontact symbol set up the multiselectclientscontactform and query for the selected clients
                            If sOrdinal = "@,?" Or sOrdinal = "@&?" Or sOrdinal = "@r?" Then
                                'we can assume there will be clients because the case would not reach this far if there were no clients
                                If oParticipants.Count > 0 Then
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
                                    ' Cancelling the multiselect abandons the whole run, including
                                    ' documents already built.
                                    If oForm.Cancelled Then
                                        oForm = Nothing
                                        Return New List(Of DocumentToGenerate)
                                    End If
                                    oForm = Nothing

                                    'user has chosen possibly a subset of the list
                                    'update the list of parties for this field - the same selection list of parties will be produced for every document (a document being a letter involve

                                    Dim CurrentCount As Integer = oParticipants.Count
                                    ' Walks backwards so RemoveAt does not shift items that have
                                    ' not been visited yet.
                                    For mIndex = oParticipants.Count To 1 Step -1
                                        If oParticipants(mIndex - 1).Selected = False Then
                                            oParticipants.RemoveAt(mIndex - 1)
                                        End If
                                    Next
                                End If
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
                                    ' (100 + Seq).ToString.Substring(1) gives a two-digit
                                    ' sequence: Seq 3 gives "103", then "03". It only holds for
                                    ' Seq 0 to 99, because Seq 105 gives "205", then "05". Seq -1
                                    ' is written out as "#-1" because the padding would turn 99
                                    ' into "9".
                                    oAttrib.Value = "lcn:" & sCode & "#" & (100 + oClient.Seq).ToString.Substring(1)
                                End If
                                oSub.Attributes.SetNamedItem(oAttrib)
                            Next

                            'end of multiselect handler else a single value returned
                        Else
                            'sets up the indirect client sequences (in potentially all fields not just subfields) to be matched across documents at replacement of primary active concept (in the document/subfields) while entries are expanded in a subsequent step
                            Dim iOrdinalInt As Integer = 0
                            Try
                                iOrdinalInt = CInt(sOrdinal)
                            Catch
                                'all soart of things could (and do!)be put into this ordinal field - but not ones that can be converted to integers
                            End Try
                            ' CInt throws on non-numeric text and leaves 0, so "0", "00" and
                            ' unparsable ordinals are never recorded. Ordinals already keyed in
                            ' oKeyedListClients are not treated as indirect.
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
                If oClientContactsUsedInActions.ContainsKey(oDoc.Document) Then
                    oParticipants = oClientContactsUsedInActions.Item(oDoc.Document)
                Else
                    If sGenCode = "??" Then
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
                        ' With no clients this stays an empty list, so the document is dropped
                        ' without a prompt.
                        oClientContactsUsedInActions.Add(oDoc.Document, oParticipants)
                    End If
                End If

                ' Here a cancelled selection without Skip leaves oParticipants as Nothing, so it
                ' aborts the whole run. The associate version instead keeps an empty list and
                ' drops only the document.
                If oParticipants Is Nothing Then
                    'hard cancel
                    Return New List(Of DocumentToGenerate)
                Else

                    Dim oNew As New List(Of DocumentToGenerate)
                    For Each mDoc As DocumentToGenerate In mList
                        oNew.Add(mDoc)
                    Next
                    mList = New List(Of DocumentToGenerate)
                    For Each mDoc As DocumentToGenerate In oNew
                        For Each oClient As ClientContact In oParticipants
                            'create new documemt
                            Dim mNew As DocumentToGenerate = mDoc.Clone
                            ' Renamed only when there is more than one contact, as Name & "
                            ' Contact " & Seq.
                            If oParticipants.Count > 1 Then
                                mNew.Name = mDoc.Name & " Contact " & oClient.Seq.ToString
                            End If
                            'loop through the existing fields and add the ordinal to the fields with the same client type at position  that does not have a seq 
                            For Each oNode As XmlNode In mNew.Fields.SelectNodes("Fields/Field")
                                Dim oAttrib As XmlAttribute
                                oAttrib = oNode.Attributes.GetNamedItem("id")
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
                                                If oClient.Seq = -1 Then
                                                    oAttrib.Value = "lcn:" & sCode & "#-1"
                                                Else
                                                    'field may have ?? in there from document if not all participants. Should the ?'s be tagged to be used or not?
                                                    oAttrib.Value = "lcn:" & sCode & "#" & (100 + oClient.Seq).ToString.Substring(1)
                                                End If
                                            Else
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
                For Each oD As DocumentToGenerate In mList
                    oNewList.Add(oD)
                Next
            End If

            'create a new docuement for each contype associated with the field.
        Next
        Return oNewList
    End Function

End Class
