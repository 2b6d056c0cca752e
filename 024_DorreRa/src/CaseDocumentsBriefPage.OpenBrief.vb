' Loads a brief's sections and documents into this page and lets the user move sections, reorder
' the brief, regenerate it and work with brief templates. OpenBrief reads the sections of oBrief,
' then each section's documents. It then adds a section with ID 0 that holds the matter documents
' not in the brief. It binds the section list to lvBriefMaintenance and every document to the
' gSectionDocuments grid, grouped by section label. The move and reorder operations each run a
' named database command and, when it reports affected rows, call OpenBrief(False, False) to
' rebuild everything from the database. State shared across calls includes oBrief, the cached
' not-in-brief list, bLoadedBefore and mbFixSectionDocumentsGrouping.
#If DEBUG Then
#Const ReviewConsole = False
#Const InputDialogConsole = False
#Const EnableStackTrace = False
#End If

Imports System.Management
Imports System.Windows.Forms
Imports System.Drawing
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DorreRa.KHSkins
Imports BelnoRen
Imports System.Windows

Partial Public Class CaseDocumentsBriefPage
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"


    ''' <summary>
    ''' Cache of the documents not in the brief. It is filled by OpenBrief on the first call or when
    ''' bReloadNotInBriefDocs is True, and reused unchanged on other calls. The same list object
    ''' becomes the SectionDocuments of the ID 0 section.
    ''' </summary>
    Private moDocsNotInBriefList As List(Of BriefDocInfo)

#End Region


#Region "Move Sections/Documents"


    ''' <summary>
    ''' Moves the single selected section one place or to an end, then reloads and reselects it.
    ''' Nothing happens if the brief is finalised, if the selection count is not 1, if the selected
    ''' item is not a BriefSectionItem, if it is the ID 0 section, or if the command affects no
    ''' rows.
    ''' </summary>
    Private Sub MoveBriefSection(ByVal dmdDirection As DocMoveDirections, ByVal dmdMagnitude As DocMoveMagnitude)
        ' A finalised brief only gets an informational message with an OK button; the database is
        ' not touched.
        If oBrief.Finalised = 1 Then
            Dim oButtons As New List(Of String) : oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim iResponse As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
            'Then return - no need to post a this.
            Return
        End If
        If lvBriefMaintenance.SelectedItems IsNot Nothing Then
            If lvBriefMaintenance.SelectedItems.Count = 1 Then
                Dim oSectionItem As BriefSectionItem = Nothing
                Try
                    ' If the selected item cannot be assigned as a BriefSectionItem, the empty
                    ' Catch leaves oSectionItem as Nothing and the method ends quietly.
                    oSectionItem = lvBriefMaintenance.SelectedItem
                Catch
                End Try
                If oSectionItem IsNot Nothing Then
                    ' ID 0 marks the section for documents not in this brief, which OpenBrief
                    ' builds in memory, so it has no database row to move.
                    If oSectionItem.SectionID = 0 Then
                        Dim oButtons As New List(Of String) : oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Dim iResponse As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotMovePseudoSection", New String() {Globals.CaseLabel}), ResCode.GetResourceString("CannotMovePseudoSectionHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                        Return
                    Else
                        ' Direction and magnitude pick one of four commands. Down with FirstOrLast
                        ' runs MoveBriefSectionBottom and Down alone runs MoveBriefSectionDown.
                        ' Any other direction runs MoveBriefSectionTop with FirstOrLast, otherwise
                        ' MoveBriefSectionUp.
                        If dmdDirection = DocMoveDirections.Down Then
                            If dmdMagnitude = DocMoveMagnitude.FirstOrLast Then
                                If DBCode.ExecuteNonQueryStayConnected("MoveBriefSectionBottom", {oSectionItem.SectionID.ToString}) <= 0 Then
                                    Return
                                End If
                            Else
                                If DBCode.ExecuteNonQueryStayConnected("MoveBriefSectionDown", {oSectionItem.SectionID.ToString}) <= 0 Then
                                    Return
                                End If
                            End If
                        Else
                            If dmdMagnitude = DocMoveMagnitude.FirstOrLast Then
                                If DBCode.ExecuteNonQueryStayConnected("MoveBriefSectionTop", {oSectionItem.SectionID.ToString}) <= 0 Then
                                    Return
                                End If
                            Else
                                If DBCode.ExecuteNonQueryStayConnected("MoveBriefSectionUp", {oSectionItem.SectionID.ToString}) <= 0 Then
                                    Return
                                End If
                            End If
                        End If
                        ' OpenBrief builds new section objects, so the old item cannot be
                        ' reselected directly. Selection and expansion go by SectionID instead.
                        ' Passing False keeps the cached not-in-brief documents.
                        OpenBrief(False, False)
                        SelectBriefSection(oSectionItem.SectionID)
                        ExpandBriefSection(oSectionItem.SectionID, 0)
                    End If
                End If
            End If
        End If
    End Sub

#End Region


#Region "Open Doc Brief Section"

    ''' <summary>
    ''' Rebuilds the section list and document grid for oBrief. bForceReload first refetches oBrief
    ''' from the brief list. bReloadNotInBriefDocs requeries the not-in-brief documents instead of
    ''' reusing the cache. If the section query returns nothing, no tables or no rows, the method
    ''' exits early with both controls unbound, and the ID 0 section is not added.
    ''' </summary>
    Public Sub OpenBrief(ByVal bForceReload As Boolean, ByVal bReloadNotInBriefDocs As Boolean)
        Globals.FWDoEvents()
        BusyOrNot.SetBusy()
        If bForceReload Then
            'reload the details from the server to avoid stale/old data 
            Dim refetchBrief As Integer = oBrief.ID
            ' Matches by ID only; if no brief in the list has that ID, oBrief keeps its current
            ' object.
            For Each refetchedBrief As BriefInfo In BriefSelectionDialog.LoadBriefList(BriefSelectionDialog.ReadBriefList)
                If refetchedBrief.ID = refetchBrief Then
                    'found it:
                    oBrief = refetchedBrief
                    Exit For
                End If
            Next
        End If
        If moDocsNotInBriefList Is Nothing Then
            'First time we come into this method, we need to force a rebuild
            '   of the not-in-brief docs node.
            bReloadNotInBriefDocs = True
        End If

        ' Resets the brief ribbon buttons to a neutral state: name and delete disabled, the toggle
        ' hidden and blank, Finalise and Unlock collapsed. The block below makes one of Finalise
        ' or Unlock visible only when the matter is not closed. For a closed matter, Regenerate
        ' and Reorder keep whatever enabled state they had.
        Dim oRibbonBarHome As RibbonBarHome = Globals.oMainWindow.MainRibbonBar.grbHome
        With oRibbonBarHome
            .dpDocumentManager_BriefSectionName.SetEnabled(False)
            .dpDocumentManager_BriefSectionDelete.SetEnabled(False)
            .dpDocumentManager_BriefSectionToggle.Visibility = Visibility.Hidden
            .dpDocumentManager_BriefSectionToggle.DisabledTooltip = ""
            .dpDocumentManager_BriefSectionToggle.Caption = ""
            '
            .dpDocumentManager_BriefMaintenanceFinalise.Visibility = Visibility.Collapsed
            .dpDocumentManager_BriefMaintenanceUnlock.Visibility = Visibility.Collapsed
        End With
        '
        If Not Globals.oMainWindow.moCurrentMatter.Closed Then
            If oBrief.Finalised Then
                With Globals.oMainWindow.MainRibbonBar.grbHome
                    .dpDocumentManager_BriefMaintenanceUnlock.Visibility = Visibility.Visible
                    .dpDocumentManager_BriefMaintenanceRegenerate.SetEnabled(False)
                    .dpDocumentManager_BriefMaintenanceReorder.SetEnabled(False)
                End With
            Else
                With Globals.oMainWindow.MainRibbonBar.grbHome
                    .dpDocumentManager_BriefMaintenanceFinalise.Visibility = Visibility.Visible
                    .dpDocumentManager_BriefMaintenanceRegenerate.SetEnabled(True)
                    .dpDocumentManager_BriefMaintenanceReorder.SetEnabled(True)
                End With
            End If
        End If

        ' Unbinds both controls and drops the brief's section list before reading, so an early
        ' exit leaves nothing stale on screen.
        Me.lvBriefMaintenance.ItemsSource = Nothing
        oBrief.oSections = Nothing

        Me.gSectionDocuments.ItemsSource = Nothing

        Dim oSectionsList As New List(Of BriefSectionItem)
        Dim oDocList As New List(Of BriefDocInfo)
        Dim oResult As DataSet
        Dim oSectionResult As DataSet
        ' Sections are read for the current matter code and this brief's ID.
        oResult = DBCode.FillDataSetWithoutTransactionStayConnected("GetBriefSections", {Globals.oMainWindow.moCurrentMatter.MatterCode, oBrief.ID.ToString})
        If oResult IsNot Nothing Then
            Dim oSectionItem As BriefSectionItem
            ' Shutdown is checked after pumping messages because FWDoEvents can let closing start.
            ' In that case the timers are stopped and the columns are not touched.
            If oResult.Tables.Count = 0 Then
                oResult.Dispose()
                oResult = Nothing
                Globals.FWDoEvents()
                If Globals.ClosingDown Then
                    Try
                        KillMyTimers(True)
                    Catch ex As System.Exception

                    End Try
                    Exit Sub
                End If
                SetBriefMaintenanceListViewColumns()
                Exit Sub
            End If
            If oResult.Tables(0).Rows.Count = 0 Then
                'We have no Sections.
                oResult.Dispose()
                oResult = Nothing
                Globals.FWDoEvents()
                If Globals.ClosingDown Then
                    Try
                        KillMyTimers(True)
                    Catch ex As System.Exception

                    End Try
                    Exit Sub
                End If
                SetBriefMaintenanceListViewColumns()
                Exit Sub
            End If

            ' One BriefSectionItem per section row. Each is filled with its documents and added to
            ' the list even if reading those documents fails.
            For Each oRow In oResult.Tables(0).Rows
                oSectionItem = New BriefSectionItem
                oSectionItem.SectionID = oRow.item("SectionID")
                oSectionItem.IsCoverPage = oRow.item("CoverPage")
                If oRow.item("CoverPage") Then
                    oSectionItem.bTypeCover = Visibility.Visible
                    oSectionItem.bTypeNormal = Visibility.Hidden
                Else
                    oSectionItem.bTypeCover = Visibility.Hidden
                    oSectionItem.bTypeNormal = Visibility.Visible
                End If
                oSectionItem.Sequence = oRow.item("Sequence")
                oSectionItem.Section = oRow.item("Section")
                oSectionItem.BriefID = oRow.item("ID") 'brief id
                oSectionItem.BriefTitle = oRow.item("Title") 'brief title
                oSectionItem.SectionDocuments = New List(Of BriefDocInfo)
                ' Real sections start with both expand and collapse hidden; only the ID 0 section
                ' may set CanExpand below.
                oSectionItem.CanExpand = Visibility.Hidden
                oSectionItem.CanCollapse = Visibility.Hidden
                ' Move buttons are hidden on every section of a finalised brief, matching the
                ' ribbon state set above.
                If oBrief.Finalised Then
                    oSectionItem.ShowSectionMoveButtons = Visibility.Hidden
                Else
                    oSectionItem.ShowSectionMoveButtons = Visibility.Visible
                End If
                ' Any failure while reading this section's documents is logged. The section
                ' is still listed, holding whatever documents were added before the failure.
                ' ShowDocuments is then not collapsed.
                Try
                    ' Each section's documents come from a separate query keyed by the section's
                    ' ID.
                    oSectionResult = DBCode.FillDataSetWithoutTransactionStayConnected("SectionDocuments", {oRow.item("SectionID").ToString})
                    If oSectionResult.Tables.Count > 0 Then
                        If oSectionResult.Tables(0).Rows.Count > 0 Then
                            For Each oDocRow In oSectionResult.Tables(0).Rows
                                Dim oDocument As New BriefDocInfo
                                oDocument.SectionObject = oSectionItem
                                oDocument.MatterUniqueID = oDocRow.item("MatterUniqueID")
                                ' SectionID and SectionObject both link the document back to its
                                ' section item: one by ID, one by object.
                                oDocument.SectionID = oRow.item("SectionID") 'link back to BriefSectionItem
                                'And don't forget we KNOW oSectionItem.Section = oRow("Section")
                                oDocument.DocumentName = oDocRow.item("DocumentName")
                                oDocument.recordid = oDocRow.item("recordid")
                                oDocument.SortOrder = oDocRow.item("SortOrder")
                                ' Builds the group label shown in the grid. Adding 1999 and
                                ' dropping the first digit gives a three-digit sequence. For
                                ' example, sequence 5 gives 2004, then "004", so the label reads
                                ' "004 - Pleadings (3 documents)". The count is the row count of
                                ' this section's query, and the plural "s" is dropped only when it
                                ' is exactly 1.
                                oDocument.Section = (1999 + oSectionItem.Sequence).ToString.Substring(1) & " - " & oSectionItem.Section & " (" & oSectionResult.Tables(0).Rows.Count.ToString & " document" & IIf(oSectionResult.Tables(0).Rows.Count = 1, "", "s").ToString & ")"
                                oDocument.SectionNameOnly = oSectionItem.Section.ToString.Trim
                                oDocument.IMDocID = oDocRow.item("IMDOCID")
                                oDocument.TrackReference = oDocRow.item("TrackReference")
                                oDocument.FileLocation = oDocRow.item("FileLocation")
                                'Date Open Document
                                oDocument.DocumentDate = Format(oDocRow.item("Filedate"), "dd MMM yyyy")
                                oDocument.DocumentDateTime = oDocRow.item("Filedate")
                                oDocument.DocumentType = oDocRow.item("DocumentType")
                                oDocument.DocumentClass = oDocRow.item("DocumentClass")
                                If oBrief.Finalised Then
                                    oDocument.ShowDocMoveButtons = Visibility.Hidden
                                Else
                                    oDocument.ShowDocMoveButtons = Visibility.Visible
                                End If
                                oDocument.Priority = oDocRow.item("Priority").ToString
                                oDocument.ActionType = oDocRow.item("ActionType").ToString
                                oSectionItem.SectionDocuments.Add(oDocument)
                                oDocList.Add(oDocument)
                            Next
                        End If
                    End If
                    ' Only an empty section gets its documents area collapsed; a section with
                    ' documents keeps its existing ShowDocuments value.
                    If oSectionItem.SectionDocuments.Count = 0 Then
                        oSectionItem.ShowDocuments = Visibility.Collapsed
                    End If
                Catch ex As System.Exception
                    Application.LogHandledError(ex)
                End Try
                oSectionsList.Add(oSectionItem)
            Next

            'catering for imanage disabled
            Dim iManageDocs As System.Xml.XmlDocument = Nothing
            ' Every path leaves iManageDocs holding XML for the not-in-brief query. That is the
            ' listing when IManageHandler accepts the matter and returns one, or an empty IMDocs
            ' element when the matter is not accepted, the listing fails or returns Nothing, or
            ' the check itself throws.
            Try
                If IManageHandler.CheckImanageMatter(Globals.oMainWindow.moCurrentMatter) Then
                    Try
                        Dim IMDb As String = ""
                        Try
                            ' A failure reading the matter's IMMatter value leaves IMDb empty
                            ' rather than stopping the listing.
                            IMDb = Globals.oMainWindow.moCurrentMatter.IMMatter
                        Catch
                        End Try
                        iManageDocs = IManageHandler.ListIMDocs(IMDb)
                    Catch ex As System.Exception
                    End Try
                    If iManageDocs Is Nothing Then
                        ' Use an empty IMDocs element instead.
                        iManageDocs = New System.Xml.XmlDocument
                        iManageDocs.LoadXml("<IMDocs/>")
                    End If
                Else
                    ' Use an empty IMDocs element instead.
                    iManageDocs = New System.Xml.XmlDocument
                    iManageDocs.LoadXml("<IMDocs/>")
                End If
            Catch
                ' Use an empty IMDocs element instead.
                iManageDocs = New System.Xml.XmlDocument
                iManageDocs.LoadXml("<IMDocs/>")
            End Try
            ' Builds the in-memory ID 0 section for documents not in this brief. It has no cover
            ' or normal marker, no move buttons, and its documents area stays collapsed.
            oSectionItem = New BriefSectionItem
            oSectionItem.SectionID = 0
            oSectionItem.bTypeCover = Visibility.Hidden
            oSectionItem.bTypeNormal = Visibility.Hidden
            oSectionItem.IsCoverPage = False
            oSectionItem.Sequence = 0
            oSectionItem.Section = "Documents Not Included in this Brief"
            oSectionItem.BriefID = oBrief.ID
            oSectionItem.BriefTitle = oBrief.TITLE
            ' A fresh list is made only when reloading. Otherwise the cached list from an earlier
            ' call is reused below.
            If bReloadNotInBriefDocs Then
                moDocsNotInBriefList = New List(Of BriefDocInfo)
            End If
            oSectionItem.ShowDocuments = Visibility.Collapsed
            oSectionItem.CanExpand = Visibility.Hidden
            oSectionItem.CanCollapse = Visibility.Hidden
            oSectionItem.ShowSectionMoveButtons = Visibility.Hidden
            Try
                If bReloadNotInBriefDocs Then
                    ' The query gets the current handler, the matter code, the brief ID and the
                    ' XML built above as its parameters.
                    oSectionResult = DBCode.FillDataSetWithoutTransactionStayConnected("DocumentsNotInBrief", {CurrentUser.msCurrentHandler, Globals.oMainWindow.moCurrentMatter.MatterCode, oBrief.ID.ToString, iManageDocs.OuterXml})
                    If oSectionResult.Tables.Count > 0 Then
                        If oSectionResult.Tables(0).Rows.Count > 0 Then
                            oSectionItem.CanExpand = Visibility.Visible
                            ' The label uses a fixed "999" prefix in place of a sequence. For
                            ' example, one row gives "999 - Documents Not Included in this Brief
                            ' (1 document)". It is built once and shared by every row.
                            Dim sNamos As String = "999 - " & oSectionItem.Section & " (" & oSectionResult.Tables(0).Rows.Count.ToString & " document" & IIf(oSectionResult.Tables(0).Rows.Count = 1, "", "s").ToString & ")"
                            For Each oDocRow In oSectionResult.Tables(0).Rows
                                Dim oDocument As New BriefDocInfo
                                oDocument.SectionObject = oSectionItem
                                ' SectionID, recordid and SortOrder are all zero for these
                                ' documents because none of them has a row in any brief section.
                                oDocument.SectionID = 0 'link back to BriefSectionItem
                                'And don't forget we KNOW oSectionItem.Section = oRow("Section")
                                oDocument.DocumentName = oDocRow.item("DocumentName")
                                oDocument.MatterUniqueID = oDocRow.item("MatterUniqueID")
                                oDocument.recordid = 0
                                oDocument.SortOrder = 0
                                oDocument.Section = sNamos
                                oDocument.IMDocID = oDocRow.item("IMDOCID")
                                oDocument.TrackReference = oDocRow.item("TrackReference")
                                oDocument.FileLocation = oDocRow.item("FileLocation")
                                'Date Open Document
                                oDocument.DocumentDate = Format(oDocRow.item("FileDate"), "dd MMM yyyy")
                                oDocument.DocumentDateTime = oDocRow.item("FileDate")
                                oDocument.DocumentType = oDocRow.item("DocumentType")
                                oDocument.DocumentClass = oDocRow.item("DocumentClass")
                                oDocument.ShowDocMoveButtons = Visibility.Hidden
                                oDocument.Priority = oDocRow.item("Priority").ToString
                                oDocument.ActionType = oDocRow.item("ActionType").ToString
                                moDocsNotInBriefList.Add(oDocument)
                                oDocList.Add(oDocument)
                            Next
                        End If
                    End If
                Else
                    ' Cached documents must be repointed at this new section item, since the
                    ' previous one from an earlier call has been discarded. Their label count is
                    ' the cached list's size.
                    If moDocsNotInBriefList.Count > 0 Then
                        oSectionItem.CanExpand = Visibility.Visible
                    End If
                    For Each oDoc As BriefDocInfo In moDocsNotInBriefList
                        Dim sNamos As String = Nothing
                        sNamos = "999 - " & oSectionItem.Section & " (" & moDocsNotInBriefList.Count.ToString & " document" & IIf(moDocsNotInBriefList.Count = 1, "", "s").ToString & ")"
                        oDoc.SectionObject = oSectionItem
                        oDoc.SectionID = 0
                        oDoc.recordid = 0
                        oDoc.SortOrder = 0
                        oDoc.Section = sNamos
                        oDoc.ShowDocMoveButtons = Visibility.Hidden
                        oDocList.Add(oDoc)
                    Next
                End If
                ' The section shares the cache object, so later additions to moDocsNotInBriefList
                ' also appear in this section. An exception above leaves SectionDocuments at its
                ' default.
                oSectionItem.SectionDocuments = moDocsNotInBriefList
            Catch ex As System.Exception
                Application.LogHandledError(ex)
            End Try
            oSectionsList.Add(oSectionItem)

        Else
            Globals.FWDoEvents()
            If Globals.ClosingDown Then
                Try : KillMyTimers(True) : Catch : End Try
                Exit Sub
            End If
            SetBriefMaintenanceListViewColumns()
            Exit Sub
        End If
        If oResult IsNot Nothing Then
            oResult.Dispose()
            oResult = Nothing
        End If

        Try
            ' oBrief.oSections and the list view point to the same list object, so changes through
            ' one are seen by the other.
            Me.lvBriefMaintenance.ItemsSource = oSectionsList
            oBrief.oSections = oSectionsList
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' The SelectionChanged handler is detached while the grid's source, current item and
        ' selection are reset, so these programmatic changes do not run
        ' gSectionDocuments_SelectionChanged. It is attached again afterwards.
        RemoveHandler Me.gSectionDocuments.SelectionChanged, AddressOf Me.gSectionDocuments_SelectionChanged

        Me.gSectionDocuments.ItemsSource = oDocList

        Me.gSectionDocuments.CurrentItem = Nothing
        Me.gSectionDocuments.CurrentColumn = Me.gSectionDocuments.Columns(0)
        Me.gSectionDocuments.CurrentColumn = Nothing
        Me.gSectionDocuments.SelectedItem = Nothing
        AddHandler Me.gSectionDocuments.SelectionChanged, AddressOf gSectionDocuments_SelectionChanged

        'Moving the grid around the Ribbon causes column widths to revert to default..
        ' So we set the (hidden, select and icon) column widths manually
        ' and we will auto-set the narrative column width based on the available grid width.
        Globals.FWDoEvents()
        ' Checked again after pumping messages, as a shutdown may have begun while the grid was
        ' rebound.
        If Globals.ClosingDown Then
            Try
                KillMyTimers(True)
            Catch ex As System.Exception

            End Try
            Exit Sub
        End If
        ' The flag stays True only while column widths and grouping are being changed, and is
        ' cleared right after GroupBy.
        mbFixSectionDocumentsGrouping = True

        SetBriefMaintenanceListViewColumns()

        With Me.gSectionDocumentsTableView
            .AutoWidth = False
            ' Column 0 is hidden by zero width, column 1 is fixed at 38 and the date column at
            ' 100. Column 2 takes the rest less 160. For example, a grid 900 wide gives column 2 a
            ' width of 740.
            Me.gSectionDocuments.Columns(0).Width = 0
            Me.gSectionDocuments.Columns(1).Width = 38
            Me.gSectionDocuments.Columns(2).Width = gSectionDocuments.ActualWidth - 160
            Me.gSectionDocuments.Columns(3).Width = 100 'Date
            .AutoWidth = True
        End With

        ' Grouping by the Section column places each document under the label built when it was
        ' read, including the "999" group for documents not in the brief.
        Me.gSectionDocuments.ClearGrouping()
        Me.gSectionDocuments.ClearSorting()
        Me.gSectionDocuments.GroupBy(Me.gSectionDocuments.Columns.Item("Section"))

        mbFixSectionDocumentsGrouping = False

        ' The first load applies the default search view. Later loads reapply the current view, so
        ' the user's choices survive a reload.
        If bLoadedBefore Then
            gSectionDocuments_Search.SetCurrentView()
        Else
            gSectionDocuments_Search.SetDefaultView()
        End If
        bLoadedBefore = True
    End Sub

#End Region

#Region " Template Save "

    ''' <summary>
    ''' Opens the save-template dialog modally for the current brief, then disposes it once the
    ''' dialog closes.
    ''' </summary>
    Private Sub SaveBriefTemplate()
        Dim oBriefTemplateSave As New SaveBriefTemplateDialog
        oBriefTemplateSave.Owner = Window.GetWindow(Me)
        oBriefTemplateSave.SourceBrief = oBrief
        oBriefTemplateSave.ShowDialog()
        oBriefTemplateSave.Dispose()
    End Sub

#End Region

#Region " Templates List "

    ''' <summary>
    ''' Opens the template list dialog modally and disposes it once the dialog closes.
    ''' </summary>
    Private Sub ListBriefTemplates()
        Dim oBrowse As New BriefTemplatesDialog
        oBrowse.Owner = Window.GetWindow(Me)
        oBrowse.ShowDialog()
        oBrowse.Dispose()
    End Sub

#End Region

#Region " Brief Regeneration "

    ''' <summary>
    ''' Opens the brief generation wizard for oBrief. A finalised brief returns at once with no
    ''' message. An already generated brief first asks for confirmation.
    ''' </summary>
    Public Sub RegenerateBrief()
        If oBrief.Finalised Then
            Exit Sub
        End If
        If oBrief.Generated Then
            Dim oButtons As New List(Of String) : oButtons.Add(ResCode.GetResourceString("BriefAlreadyGeneratedThis")) : oButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            ' A response of 0 or 2 aborts. Any other value falls through and starts the wizard
            ' again.
            Select Case Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefAlreadyGenerated"), ResCode.GetResourceString("BriefAlreadyGeneratedHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 2)
                Case 0
                    Exit Sub
                Case 2
                    Exit Sub
            End Select
        End If
        Dim oBriefGenerator As New BriefGenerationWizard(oBrief, oBrief.ID)
        oBriefGenerator.Owner = Window.GetWindow(Me)
        oBriefGenerator.ShowActivated = True
        ' Show is modeless, so this method returns while the wizard is still open and does not
        ' reload the brief itself.
        oBriefGenerator.Show()
    End Sub

#End Region

#Region " Reorder All Documents In Brief"

    ''' <summary>
    ''' Runs a single command that reorders all documents in the brief. The page is rebuilt only
    ''' when that command reports at least one affected row. There is no finalised check here;
    ''' OpenBrief disables the Reorder ribbon button for a finalised brief on an open matter.
    ''' </summary>
    Public Sub ReorderBrief()
        Dim iResult = DBCode.ExecuteNonQueryStayConnected("ReorderAllBriefDocuments", {oBrief.ID.ToString})
        If iResult > 0 Then
            OpenBrief(False, False)
        End If

    End Sub

#End Region


End Class
