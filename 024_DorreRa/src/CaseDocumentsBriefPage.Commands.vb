' Turns ribbon command names into actions on the brief page: document properties, reclassification
' and email for the documents grid, and adding, deleting, toggling, renaming and moving sections
' and documents of the open brief. ProcessPage is the single entry point. It matches the action
' string and calls one handler. For "Move" commands it inspects the focused element to decide
' whether a section or a document moves. The handlers share the page's oBrief, the
' gSectionDocuments grid and the lvBriefMaintenance list, and the editing handlers here refuse to
' act when oBrief.Finalised is 1. Changes are written through named DBCode commands, shown by
' calling OpenBrief to reload the page, and followed by reselecting the affected item by its ID,
' while emailing is deferred through a short Forms timer whose Tick handler runs the shared
' DocumentHandler.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHNetworkSecurity
Imports DevExpress.Xpf.Grid
Imports KHCommonControls.WPF
Imports KHSkins

Partial Public Class CaseDocumentsBriefPage : Inherits UserControl : Implements ICenterForm

    ''' <summary>
    ''' Dispatches one command name to its handler. Names that are not listed and do not start with
    ''' "Move" fall through Case Else and do nothing. Matching is exact and case-sensitive under the
    ''' default Option Compare Binary.
    ''' </summary>
    Public Sub ProcessPage(ByVal sAction As String)
        Select Case sAction
            Case "dpDocumentManager_Properties"
                ShowDocProperties()

            Case "dpDocumentManager_Classify"
                ReclassifyDocs()

            Case "dpDocumentManager_Email"
                DocumentEmail()

                '' BRIEF BUILDER RIBBON OPTIONS
                '' Brief Builder Tab
            Case "AddBriefSection"
                AddBriefSection()

            Case "DeleteBriefSection"
                DeleteBriefSection()

            Case "ToggleBriefSection"
                ToggleBriefSection()

            Case "NameBriefSection"
                RenameBriefSection()

                '' Save Template group
            Case "SaveBriefTemplate"
                SaveBriefTemplate()

            Case "ListBriefTemplates"
                ListBriefTemplates()

            Case "RegenerateBrief"
                RegenerateBrief()

            Case "ReorderBrief"
                ReorderBrief()

            Case "BriefProperties"
                ShowBriefProperties()

            Case "VerifyDocuments"
                ' Saves the current override cursor so the wait cursor can be undone on both the
                ' success and the failure path.
                Dim oCursor As Cursor = Mouse.OverrideCursor
                Mouse.OverrideCursor = Cursors.Wait

                ' VerifyBriefDocuments is called with the second argument False. Only a True
                ' result shows the confirmation here, so any reporting of a failed verification is
                ' left to that method.
                If VerifyBriefDocuments(oBrief, False) = True Then
                    ' The cursor is restored before the modal message appears so the dialog is not
                    ' shown under the wait cursor. The restore after End If covers the failure
                    ' path and repeats harmlessly after success.
                    Mouse.OverrideCursor = oCursor

                    Dim asResponse As New List(Of String)
                    asResponse.Add(KHSkin.GetResourceString("OkButton"))

                    ShowMessage(
                        Window.GetWindow(Me),
                        ResCode.GetResourceString("VerifiedAllBriefDocsContent"),
                        ResCode.GetResourceString("VerifiedAllBriefDocsHeader"),
                        MessageDialog.IconType.Information,
                        asResponse,
                        Nothing,
                        1)
                End If

                Mouse.OverrideCursor = oCursor

            Case "FinaliseBrief"
                FinaliseBrief()

            Case "ReopenBrief"
                ReopenBrief()


            Case "OpenBriefWord"
                oBrief.OpenDoc(BriefInfo.BriefDocType.Word, Window.GetWindow(Me))

            Case "OpenBriefPDF"
                oBrief.OpenDoc(BriefInfo.BriefDocType.PDF, Window.GetWindow(Me))

            Case Else
                ' IndexOf("Move") = 0 means the name starts with "Move". Only MoveTop, MoveUp,
                ' MoveDown and MoveBottom are then acted on, and which control holds focus decides
                ' whether a section or a document moves.
                If sAction.IndexOf("Move") = 0 Then
                    '' -----------------------------------------------------------------------------------------------
                    '' Get the focused item to see what I need to be moving
                    Dim oFocus As Object = Nothing

                    Try
                        ' Looks up the focused element in the window's focus scope. Any exception
                        ' is swallowed, so oFocus stays Nothing and the command is ignored.
                        oFocus = FocusManager.GetFocusedElement(Window.GetWindow(Me))
                    Catch
                    End Try

                    If oFocus IsNot Nothing Then

                        Dim oLVI As ListViewItem = Nothing
                        Dim oSec As BriefSectionItem = Nothing

                        ' First case: focus is on a list row whose DataContext is a
                        ' BriefSectionItem, which moves a section.
                        oLVI = TryCast(oFocus, ListViewItem)

                        If oLVI IsNot Nothing Then
                            Try
                                oSec = TryCast(oLVI.DataContext, BriefSectionItem)
                            Catch
                            End Try
                        End If

                        If oSec IsNot Nothing Then
                            Select Case sAction
                                Case "MoveTop"
                                    ' Top and bottom use the FirstOrLast magnitude, while up and
                                    ' down use SingleItem. The same four-way mapping is repeated
                                    ' in the list and grid branches below.
                                    MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)

                                Case "MoveUp"
                                    MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)

                                Case "MoveDown"
                                    MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)

                                Case "MoveBottom"
                                    MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)

                            End Select

                        Else
                            ' Reached when focus is on anything other than a section row,
                            ' including a ListViewItem with some other DataContext. Such an item
                            ' is neither a ListView nor a GridRow, so it ends up doing nothing.
                            Dim oLV As ListView = Nothing
                            oLV = TryCast(oFocus, ListView)

                            If oLV IsNot Nothing Then

                                ' Only the list named lvBriefMaintenance counts when it holds
                                ' focus itself, and focus on any other ListView is ignored.
                                If oLV.Name = "lvBriefMaintenance" Then

                                    Select Case sAction
                                        Case "MoveTop"
                                            MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)

                                        Case "MoveUp"
                                            MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)

                                        Case "MoveDown"
                                            MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)

                                        Case "MoveBottom"
                                            MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)

                                    End Select

                                End If

                            Else
                                ' Third case: focus on a DevExpress grid row moves the selected
                                ' document within its section instead of a section.
                                If TypeOf oFocus Is DevExpress.Xpf.Grid.GridRow Then
                                    Select Case sAction
                                        Case "MoveTop"
                                            MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)

                                        Case "MoveUp"
                                            MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)

                                        Case "MoveDown"
                                            MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)

                                        Case "MoveBottom"
                                            MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)

                                    End Select

                                End If
                            End If
                        End If
                    End If
                End If

        End Select
    End Sub

#Region "Document Management"
    ''' <summary>
    ''' Opens a properties dialog only when exactly one grid row is selected. Rows whose SectionID
    ''' is 0 use the general document properties dialog, found by reloading the matter's document
    ''' list. Rows in a section use the brief-specific dialog with the brief attached.
    ''' </summary>
    Private Sub ShowDocProperties()
        '' Show the properties form for this document.  Show split between
        '' INI and standard
        Dim oAf As DocumentPropertiesDialog = Nothing
        Dim iRows() As Integer
        Dim oBDI As BriefDocInfo
        If gSectionDocuments.SelectedItems.Count = 1 Then
            Try
                oBDI = gSectionDocuments.SelectedItem

                If oBDI.SectionID = 0 Then
                    '' Normal INI style handling

                    Dim oDocs As List(Of DocumentListItem) = DocumentListItem.GetDocumentList(oMainWindow.moCurrentMatter, 0)
                    Dim oDoc As DocumentListItem = Nothing

                    If oDocs IsNot Nothing Then
                        For Each oDL As DocumentListItem In oDocs
                            ' Both keys must match as text. For example, IMDocID 1234 with
                            ' TrackReference 55 matches only a list item whose RowIMDocID is
                            ' "1234" and whose TrackReference is "55", and the first such item
                            ' wins.
                            If oDL.RowIMDocID = oBDI.IMDocID.ToString Then
                                If oDL.TrackReference.ToString = oBDI.TrackReference.ToString Then
                                    oDoc = oDL
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    If oDoc IsNot Nothing Then
                        oAf = New DocumentPropertiesDialog("")
                        oAf.oDoc = oDoc
                        oAf.Owner = Window.GetWindow(Me)
                        oAf.ShowDialog()

                        If Not oAf.Cancelled = True Then
                            '' Select the row
                            iRows = gSectionDocuments.GetSelectedRowHandles
                            ' Only the first selected row handle is refreshed, which is the only
                            ' one because exactly one item was selected on entry.
                            gSectionDocuments.RefreshRow(iRows(0))
                        End If

                        oAf.Dispose()
                        oAf = Nothing
                    End If
                Else
                    Dim oBDIP As New BriefDocPropertiesDialog
                    oBDIP.oBrief = oBrief
                    oBDIP.oDoc = oBDI
                    oBDIP.Owner = Window.GetWindow(Me)
                    oBDIP.ShowDialog()

                    If Not oBDIP.Cancelled = True Then
                        '' Select the row
                        iRows = gSectionDocuments.GetSelectedRowHandles
                        gSectionDocuments.RefreshRow(iRows(0))
                    End If
                    oBDIP.Dispose()
                End If
            Catch ex As Exception
                ' Any exception in the block lands here, but only the general dialog is cleaned
                ' up. Close and Dispose each sit in their own Try so a failure in Close does not
                ' prevent Dispose.
                If oAf IsNot Nothing Then
                    Try
                        oAf.Close()
                    Catch
                    End Try
                    Try
                        oAf.Dispose()
                    Catch
                    End Try
                    oAf = Nothing
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Assigns a new document class to the selected documents that are not in a brief section. The
    ''' dialog opens only when the focused selected row belongs to section 0. In a mixed selection,
    ''' rows from other sections are skipped one by one.
    ''' </summary>
    Private Sub ReclassifyDocs()
        Dim oAf As CategoriseDialog = Nothing
        Dim oBSI As BriefSectionItem
        Dim oResp As List(Of String)
        Dim iAns As Integer
        Dim sNewClass As String
        Dim sNewClassDescription As String

        '' There must be at least 1 - they can't all be sections
        If gSectionDocuments.SelectedItems.Count >= 1 Then

            oBSI = Nothing

            If gSectionDocuments.SelectedItems IsNot Nothing AndAlso gSectionDocuments.SelectedItems.Count >= 1 Then
                ' A finalised brief blocks the change with an information message before any
                ' dialog opens.
                If oBrief.Finalised = 1 Then
                    oResp = New List(Of String)
                    oResp.Add(KHSkin.GetResourceString("OkButton"))
                    iAns = ShowMessage(Window.GetWindow(Me),
                        ResCode.GetResourceString("BriefFinalised"),
                        ResCode.GetResourceString("BriefFinalisedHeader"),
                        MessageDialog.IconType.Information,
                        oResp,
                        Nothing,
                        1)
                    Exit Sub
                End If

                Try
                    ' SelectedItem is the focused row within the selection. If it is not a
                    ' BriefDocInfo or has no section object, oBSI stays Nothing and the method
                    ' ends silently.
                    oBSI = CType(gSectionDocuments.SelectedItem, BriefDocInfo).SectionObject

                Catch
                    '' no action is required
                End Try

                If oBSI IsNot Nothing Then
                    '' If this is section 0, then can do - otherwise it cannot be done
                    '' to a document assigned to a brief
                    If oBSI.SectionID = 0 Then

                        Try
                            oAf = New CategoriseDialog()
                            oAf.Owner = Window.GetWindow(Me)
                            oAf.ShowDialog()

                            If Not oAf.Cancelled = True Then
                                '' Save this set of docs to the given class
                                sNewClass = oAf.SelectedClassCode
                                sNewClassDescription = oAf.SelectedClassDescription

                                Dim bIManageDoc As Boolean = False
                                '' Now go through each of the selected docs and reclassify them
                                For Each oD As BriefDocInfo In gSectionDocuments.SelectedItems
                                    ' Documents in a brief section keep their class.
                                    If oD.SectionID <> 0 Then Continue For
                                    '' Check if the document is iManage
                                    If oD.IMDocID.ToString() = "" Then
                                        ' Only documents with an empty IMDocID are updated, by
                                        ' track reference, through ReclassifyDocManagerDoc. The
                                        ' in-memory DocumentClass changes only when the command
                                        ' reports at least one affected row, so a failed update
                                        ' leaves the old class showing.
                                        If DBCode.ExecuteNonQueryStayConnected("ReclassifyDocManagerDoc", oD.TrackReference.ToString(), sNewClass) > 0 Then
                                            oD.DocumentClass = sNewClass
                                        End If
                                    Else
                                        ' Documents with an IMDocID are left unchanged and only
                                        ' flagged. As a result, a single warning follows the loop
                                        ' however many such documents were selected.
                                        bIManageDoc = True
                                    End If
                                Next

                                ' Redraws every selected row, skipped ones included, so the grid
                                ' picks up the changed DocumentClass values.
                                For Each iRow As Integer In gSectionDocuments.GetSelectedRowHandles
                                    gSectionDocuments.RefreshRow(iRow)
                                Next

                                If bIManageDoc = True Then
                                    Dim asResponse As New List(Of String)
                                    asResponse.Add(KHSkin.GetResourceString("OkButton"))

                                    Dim iRet As Integer = ShowMessage(
                                        Window.GetWindow(Me),
                                        ResCode.GetResourceString("ImanageDocsCannotBeReclassified"),
                                        ResCode.GetResourceString("ImanageDocsCannotBeReclassifiedHeader"),
                                        MessageDialog.IconType.Exclamation,
                                        asResponse,
                                        Nothing,
                                        1
                                    )
                                End If

                            End If
                            ' Dispose runs on both the cancelled and the confirmed path. The Catch
                            ' below repeats Close and Dispose only for failures raised inside this
                            ' block.
                            oAf.Dispose()
                            oAf = Nothing
                        Catch ex As Exception
                            If Not oAf Is Nothing Then
                                Try
                                    oAf.Close()
                                Catch
                                End Try
                                Try
                                    oAf.Dispose()
                                Catch
                                End Try
                                oAf = Nothing
                            End If
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the email action indirectly. The verb is stored in msPDVerb and a 200 ms Windows
    ''' Forms timer is started, and its Tick handler does the work on the UI thread after this
    ''' command has returned.
    ''' </summary>
    Private Sub DocumentEmail()
        KillMyTimers(True)
        msPDVerb = "Email"
        Try
            ' Assigning a new timer to the WithEvents field mdtProcessDocument attaches the
            ' Handles clause of mdtProcessDocument_Tick to it, so no AddHandler is needed.
            mdtProcessDocument = New Forms.Timer()
            mdtProcessDocument.Interval = 200
            mdtProcessDocument.Start()

        Catch ex As Exception
            ' If creating or starting the timer fails, only the cursor is reset to the arrow and
            ' no email is attempted.
            Mouse.SetCursor(Cursors.Arrow)
        End Try

    End Sub

    Private Sub mdtProcessDocument_Tick(sender As Object, e As EventArgs) Handles mdtProcessDocument.Tick
        KillMyTimers(True)

        ' The verb saved in msPDVerb before the timer started decides whether DocumentHandler
        ' emails or opens the documents.
        DocumentHandler(msPDVerb)

    End Sub

    ''' <summary>
    ''' Copies each selected grid row into an NSDocItem carrying its ID, file path, type, name and
    ''' track reference, then hands the list to the shared DocumentProcessor. The verb "Email"
    ''' emails the documents, and any other verb opens them.
    ''' </summary>
    Private Sub DocumentHandler(ByVal sVerb As String)
        KillMyTimers(True)

        If gSectionDocuments.SelectedItems.Count >= 1 Then
            Dim oDocs As New List(Of NSDocItem)

            Dim oNSD As NSDocItem

            If gSectionDocuments.SelectedItems IsNot Nothing Then
                For Each oD As BriefDocInfo In gSectionDocuments.SelectedItems
                    oNSD = New NSDocItem
                    oNSD.IMDocID = oD.IMDocID
                    oNSD.FilePath = oD.FileLocation
                    oNSD.Type = oD.DocumentType
                    oNSD.DocumentName = oD.DocumentName
                    oNSD.TrackReference = oD.TrackReference
                    oDocs.Add(oNSD)
                Next
            End If

            ' The processor is created once per page and then reused. Its matter code, owner
            ' window and temp folder are set only at creation, while Documents is replaced on
            ' every call.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor()
                moDocumentProcessor.MatterCode = oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.OwnerWindow = Me.OwnerWindow
                moDocumentProcessor.msTempFolder = msTempFolder
            End If

            moDocumentProcessor.Documents = oDocs

            If sVerb = "Email" Then
                moDocumentProcessor.DocumentEmail()
            Else
                moDocumentProcessor.DocumentOpen()
            End If
        End If
    End Sub
#End Region

#Region "Manage Brief Sections"
    Private Sub AddBriefSection()
        '' Need to confirm that the Brief is not yet finalised
        If oBrief.Finalised = 1 Then
            Dim asResp As New List(Of String)
            asResp.Add(KHSkin.GetResourceString("OkButton"))
            Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                ResCode.GetResourceString("BriefFinalised"),
                ResCode.GetResourceString("BriefFinalisedHeader"),
                MessageDialog.IconType.Information,
                asResp,
                Nothing,
                1)
            Exit Sub
        End If

        ' CreateBriefSection receives only the brief ID. A result of zero affected rows leaves the
        ' page unchanged and skips the rename.
        If DBCode.ExecuteNonQueryStayConnected("CreateBriefSection", oBrief.ID.ToString()) > 0 Then
            '' Refresh the screen to hopefully show what has been created
            OpenBrief(False, False)

            '' Now, select the last item created - assume it is the highest sectionid and rename it
            Dim iID As Integer = -1
            ' Moves the selection each time a higher SectionID is seen, so IDs 0, 4 and 9 leave
            ' section 9 selected. RenameBriefSection then acts on that selection.
            For Each oSec As BriefSectionItem In lvBriefMaintenance.ItemsSource
                If oSec.SectionID > iID Then
                    iID = oSec.SectionID
                    lvBriefMaintenance.SelectedItem = oSec
                End If
            Next

            '' Now rename it
            RenameBriefSection()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the single selected section after a Yes/No confirmation. Section 0 is never deleted,
    ''' and with no selection or several rows selected nothing happens.
    ''' </summary>
    Private Sub DeleteBriefSection()
        Dim sResp As New List(Of String)

        If lvBriefMaintenance.SelectedItems IsNot Nothing AndAlso lvBriefMaintenance.SelectedItems.Count = 1 Then
            If oBrief.Finalised = 1 Then
                sResp = New List(Of String)
                sResp.Add(KHSkin.GetResourceString("OkButton"))
                Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                    ResCode.GetResourceString("BriefFinalised"),
                    ResCode.GetResourceString("BriefFinalisedHeader"),
                    MessageDialog.IconType.Information,
                    sResp,
                    Nothing,
                    1)
                Exit Sub
            End If

            Dim oSec As BriefSectionItem = Nothing

            Try
                oSec = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
            Catch
                '' no action is required
            End Try

            If oSec IsNot Nothing AndAlso oSec.SectionID <> 0 Then
                sResp = New List(Of String)
                sResp.Add(KHSkin.GetResourceString("YesButton"))
                sResp.Add(KHSkin.GetResourceString("NoButton"))

                Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                    ResCode.GetResourceString("ConfirmDeleteBriefSection", oSec.Section),
                    ResCode.GetResourceString("ConfirmDeleteBriefSectionHeader"),
                    MessageDialog.IconType.Question,
                    sResp,
                    Nothing,
                    2)

                ' A return of 0 or 2 ends without deleting, and any other value goes on to the
                ' delete command.
                Select Case iAns
                    Case 0, 2
                        '' EXIT WITHOUT ACTION !!!!!!
                        Exit Sub
                End Select

                If DBCode.ExecuteNonQueryStayConnected("DeleteBriefSection", oSec.SectionID.ToString()) > 0 Then
                    ' OpenBrief gets True as its second argument here, whereas edits that keep the
                    ' section pass False, False.
                    OpenBrief(False, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flips the type of the single selected section through ToggleBriefSectionType. It refuses
    ''' section 0, and it refuses the change when it would give the brief a second cover-page
    ''' section.
    ''' </summary>
    Private Sub ToggleBriefSection()
        If lvBriefMaintenance.SelectedItems IsNot Nothing AndAlso lvBriefMaintenance.SelectedItems.Count = 1 Then
            If oBrief.Finalised = 1 Then
                Dim sResp As New List(Of String)
                sResp.Add(KHSkin.GetResourceString("OkButton"))
                Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                    ResCode.GetResourceString("BriefFinalised"),
                    ResCode.GetResourceString("BriefFinalisedHeader"),
                    MessageDialog.IconType.Information,
                    sResp,
                    Nothing,
                    1)
                Exit Sub
            End If

            '' Check that there isnt' already a cover page in existence, except for this item
            '' i.e. only 1 cover page per brief
            Dim oSec As BriefSectionItem = Nothing
            Dim iCoverPageSectionID As Integer = 0
            ' Records the SectionID of the last section whose bTypeCover equals 0, and
            ' iCoverPageSectionID stays 0 when none matches. The loop reuses oSec, which is
            ' overwritten by the selected item below.
            For Each oSec In Me.oBrief.oSections
                If oSec.bTypeCover = 0 Then
                    iCoverPageSectionID = oSec.SectionID
                End If
            Next

            '' Now, if one exists, get the selected section
            Try
                oSec = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
            Catch
                '' no action is required
            End Try

            If oSec IsNot Nothing Then
                '' Do not toggle if this is Section 0
                If oSec.SectionID <> 0 Then
                    ' Applies only when such a section was found and the selected section's
                    ' bTypeNormal is 0. For example, with recorded ID 7, selecting section 12 is
                    ' refused with a message, while selecting section 7 goes on to the toggle.
                    If iCoverPageSectionID <> 0 AndAlso oSec.bTypeNormal = 0 Then
                        '' Todgle just this section ONLY if the cover page is the same section
                        '' i.e. they want to toggle OFF the currently selected cover page section
                        If oSec.SectionID <> iCoverPageSectionID Then
                            '' Trying to toggle a second section to be the cover page
                            '' Not allowed
                            Dim sResp As New List(Of String)
                            sResp.Add(KHSkin.GetResourceString("OkButton"))
                            Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("CannotHaveMultipleCoverPagesSections"),
                                    ResCode.GetResourceString("CannotHaveMultipleCoverPagesSectionsHeader"),
                                    MessageDialog.IconType.Information,
                                    sResp,
                                    Nothing,
                                    1)
                            Exit Sub
                        End If
                    End If

                    '' If I get
                    '' here, then the toggle can be done

                    If DBCode.ExecuteNonQueryStayConnected("ToggleBriefSectionType", oSec.SectionID.ToString()) > 0 Then
                        ' SectionID is captured before OpenBrief reloads the list. The loop below
                        ' then finds the reloaded item by that ID to restore the selection.
                        Dim iID As Integer = oSec.SectionID
                        OpenBrief(False, False)

                        '' Now, reselect the item
                        For Each oS As BriefSectionItem In lvBriefMaintenance.ItemsSource
                            If oS.SectionID = iID Then lvBriefMaintenance.SelectedItem = oS
                        Next

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the name dialog for the single selected section other than section 0, then reloads and
    ''' reselects that section by ID so the new name shows. Cancelling only disposes the dialog.
    ''' AddBriefSection also calls this straight after creating a section.
    ''' </summary>
    Private Sub RenameBriefSection()
        Dim oAf As BriefSectionNameDialog
        If lvBriefMaintenance.SelectedItems IsNot Nothing AndAlso lvBriefMaintenance.SelectedItems.Count = 1 Then
            If oBrief.Finalised = 1 Then
                Dim sResp As New List(Of String)
                sResp.Add(KHSkin.GetResourceString("OkButton"))
                Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                    ResCode.GetResourceString("BriefFinalised"),
                    ResCode.GetResourceString("BriefFinalisedHeader"),
                    MessageDialog.IconType.Information,
                    sResp,
                    Nothing,
                    1)
                Exit Sub
            End If

            Dim oSec As BriefSectionItem = Nothing

            Try
                oSec = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
            Catch
                '' no action is required
            End Try

            If oSec IsNot Nothing AndAlso oSec.SectionID <> 0 Then
                oAf = New BriefSectionNameDialog
                oAf.Owner = Window.GetWindow(Me)
                oAf.oSec = oSec
                oAf.ShowDialog()

                If oAf.Cancelled = True Then
                    oAf.Dispose()
                    oAf = Nothing
                Else
                    oAf.Dispose()
                    oAf = Nothing
                    '' I now have the new name set in the database, so I need to refresh to 
                    '' pick it up
                    Dim iID As Integer = oSec.SectionID
                    OpenBrief(False, False)

                    '' Now, reselect the item
                    For Each oS As BriefSectionItem In lvBriefMaintenance.ItemsSource
                        If oS.SectionID = iID Then lvBriefMaintenance.SelectedItem = oS
                    Next

                End If
            End If
        End If
    End Sub

#End Region

#Region "Manage Documents"
    ''' <summary>
    ''' Moves the single selected document one place, or to the first or last place, within its
    ''' section through MoveBriefDocumentWithinSection, keyed by the row's recordid.
    ''' </summary>
    Private Sub MoveBriefDocument(ByVal dmdDirection As DocMoveDirections, ByVal dmdMagnitude As DocMoveMagnitude)
        If oBrief.Finalised = 1 Then
            Dim sResp As New List(Of String)
            sResp.Add(KHSkin.GetResourceString("OkButton"))
            Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                ResCode.GetResourceString("BriefFinalised"),
                ResCode.GetResourceString("BriefFinalisedHeader"),
                MessageDialog.IconType.Information,
                sResp,
                Nothing,
                1)
            Exit Sub
        End If

        '' If there is more than one item in the SortGroups, it means that there is a sort order on this grid
        '' THAT IS BAD.  This is only allowed to be moved their entire section!
        If gSectionDocuments.SortInfo.Count > 1 Then
            Dim oResp As New List(Of String)
            oResp.Add(KHSkin.GetResourceString("YesButton"))
            oResp.Add(KHSkin.GetResourceString("NoButton"))
            Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                ResCode.GetResourceString("CannotMoveSortedSectionDoc"),
                ResCode.GetResourceString("CannotMoveSortedSectionDocHeader"),
                MessageDialog.IconType.Question,
                oResp,
                Nothing,
                2)

            ' A return of 0 or 2 leaves the grid layout and the document untouched.
            Select Case iAns
                Case 0, 2
                    Exit Sub
            End Select

            ' mbFixSectionDocumentsGrouping is True only while the three grid layout calls below
            ' run, and it is reset straight after.
            mbFixSectionDocumentsGrouping = True

            gSectionDocuments.ClearGrouping()
            gSectionDocuments.ClearSorting()
            gSectionDocuments.GroupBy("Section")

            mbFixSectionDocumentsGrouping = False

            Exit Sub
        End If

        If gSectionDocuments.SelectedItems.Count = 1 Then

            Dim oDoc As BriefDocInfo = Nothing

            Try
                oDoc = TryCast(gSectionDocuments.SelectedItem, BriefDocInfo)
            Catch
                '' No action required
            End Try

            If oDoc IsNot Nothing Then
                ' Documents in section 0 cannot be moved and get an information message instead.
                If oDoc.SectionID = 0 Then
                    Dim oResp As New List(Of String)
                    oResp.Add(KHSkin.GetResourceString("OkButton"))
                    Dim iAns As Integer = ShowMessage(Window.GetWindow(Me),
                        ResCode.GetResourceString("CannotMoveSectionDocsNotInBrief"),
                        ResCode.GetResourceString("CannotMoveSectionDocsNotInBriefHeader"),
                        MessageDialog.IconType.Information,
                        oResp,
                        Nothing,
                        1)
                    Exit Sub
                Else
                    ' Direction and magnitude go to the command as the integer values of their
                    ' enum members, converted to strings.
                    If DBCode.ExecuteNonQueryStayConnected("MoveBriefDocumentWithinSection", oDoc.recordid.ToString, CInt(dmdDirection).ToString, CInt(dmdMagnitude).ToString) > 0 Then
                        OpenBrief(False, False)
                        ' ExpandBriefSection receives the section ID and track reference read from
                        ' the pre-reload row object, so the moved document's section is shown
                        ' again after OpenBrief.
                        ExpandBriefSection(oDoc.SectionID, oDoc.TrackReference)
                    End If
                End If
            End If
        End If

    End Sub

#End Region

End Class
