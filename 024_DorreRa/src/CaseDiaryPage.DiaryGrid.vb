' Sets up and drives the diary grid of the case diary page. The constructor registers sortable and
' filterable column keys, hides controls based on global settings, restores the PDF preview zoom
' from the registry, and hooks grid, scroll and matter events. A change to the visible columns
' restarts a 100 ms dispatcher timer, and its tick relabels filter headers depending on which icon
' columns are shown. Scrolling to the end of a list that finishes with a Nothing entry starts a
' fetch anchored on the last real action. The drag handlers accept dropped files and template rows
' unless the matter is closed; files are copied into the case diary, and template rows are
' finished later by a timer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    Public mnDoDiaryAttachmentGridBindAfterLoad As Integer = 0
    Private mbScrollToTop As Boolean = False
    ''' <summary>
    ''' Set to True by the scroll handler before FetchAndSelectAction runs, so the fetch code can
    ''' tell that a load-on-scroll was requested. Nothing in this file sets it back to False.
    ''' </summary>
    Private mbFullFetch As Boolean = False

    ''' <summary>
    ''' Starts True. While it is True, grdDiary58_FilterChanged neither selects a row nor reloads
    ''' attachments, so filter changes made during loading don't trigger that work.
    ''' </summary>
    Private mbLoading As Boolean = True
    Private strSelectedTaskType As String = String.Empty
    Private count As Integer = 0
    Dim AttachmentDt As New DataTable
    Dim Attachmentselectedrow As Integer = 0

    Dim _AssignFE As String = ""

    Public Sub New()
        ' The method name is logged before InitializeComponent, so the log records construction
        ' even if building the XAML tree throws.
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler DiaryActionWindow.ReloadAction, AddressOf ReloadAttachments

        'set up sorting and filtering handler
        moDBSortingAndFilteringHandler.OwnerGrid = "CaseDiaryPage_grdDiary58"
        ' Each AddColumnNode call registers a grid key with two further strings. The khDate node
        ' passes an empty third string, while the others pass a label. The header timer later
        ' looks up the same keys through KHColumnHeader, so a key renamed here must also be
        ' renamed in dtSetColumnChooserHeaders_Tick.
        moDBSortingAndFilteringHandler.DefaultSortColumnName = "khDate"
        moDBSortingAndFilteringHandler.AddColumnNode("khDate", "Dates", String.Empty)
        moDBSortingAndFilteringHandler.AddColumnNode("khHandler", "FNCodes", "Handler")
        moDBSortingAndFilteringHandler.AddColumnNode("khTeams", "TMCodes", "Team")
        moDBSortingAndFilteringHandler.AddColumnNode("khCompletion", "Completions", "Completion")
        moDBSortingAndFilteringHandler.AddColumnNode("khActionType", "ActionTypes", "ActionType")
        moDBSortingAndFilteringHandler.AddColumnNode("khPriority", "Priorities", "Priority")
        moDBSortingAndFilteringHandler.AddColumnNode("khDelegationStatus", "DelegationStatuses", "DelegationStatus")
        moDBSortingAndFilteringHandler.AddColumnNode("khFlag", "Flags", "Flag")
        moDBSortingAndFilteringHandler.AddColumnNode("khAttachments", "Attachments", "Attachments")
        moDBSortingAndFilteringHandler.AddColumnNode("khHighlighted", "Highlighteds", "Highlighted")
        moDBSortingAndFilteringHandler.AddColumnNode("khWorkFlow", "Workflows", "Workflow")

        ' With blob storage in use, the attachment path column is hidden and also removed from the
        ' column chooser, so the user cannot show it again.
        If Globals.UseAzureBlobStorage Then
            gcAttFilePath.Visible = False
            gcAttFilePath.ShowInColumnChooser = False
        End If

        ' VisibleColumns is a dependency property with no ordinary change event, so a property
        ' descriptor is used to watch it on dxgTaskView. Every change calls moVCPD_ValueChanged,
        ' which restarts the header timer.
        moVCPD = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(DevExpress.Xpf.Grid.GridViewBase.VisibleColumnsProperty, dxgTaskView.GetType)

        moVCPD.AddValueChanged(dxgTaskView, AddressOf moVCPD_ValueChanged)

        ' ScrollChanged is a routed event raised by the inner ScrollViewer, so it is attached with
        ' AddHandler on the grid instead of a Handles clause. It drives the load-on-scroll logic.
        grdDiary58.AddHandler(System.Windows.Controls.ScrollViewer.ScrollChangedEvent, New System.Windows.Controls.ScrollChangedEventHandler(AddressOf grdDiary58_ScrollChanged))

        ' When the global flag for automatic PDF conversion in Outlook is on, both the PDF email
        ' button and the combined email button are collapsed.
        If Globals.OutlookAutomaticallyConvertsToPDF Then
            bEmailPDF.Visibility = Visibility.Collapsed
            bEmailBoth.Visibility = Visibility.Collapsed
        End If


        'showing first document before the fit to width flag is loaded from registry 
        Dim bFit As Boolean = True
        ' The preview starts at fit-to-width. A flag that is missing, doesn't parse or fails to
        ' read keeps fit-to-width on. A stored "False" gives bFit False, so the zoom factor is
        ' read next. The zoom-changed handler is attached only after this restore, so applying
        ' these values cannot call PDFZoomSettingChanged.
        Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()

        Try
            'zoom fit flag
            If Not Boolean.TryParse(oReg.GetValue("CaseDiaryPageZoomFit", "True"), bFit) Then bFit = True
            pvPreview.PDFFitToWidth = bFit
        Catch
            'Do nothing - stay zoomed to width
            bFit = True
            pvPreview.PDFFitToWidth = bFit
        End Try

        ' If not zoomed to width, see if zoom factor is stored
        If bFit = False Then
            Dim dZoom As Double = 100
            Try
                ' A factor that doesn't parse, or one equal to 0, turns fit-to-width back on
                ' instead of being applied. For example, "150" sets PDFZoomFactor to 150, while
                ' "0" or "abc" restores fit-to-width.
                If Double.TryParse(oReg.GetValue("CaseDiaryPageZoomFactor", "100"), dZoom) Then
                    If dZoom <> 0 Then
                        pvPreview.PDFZoomFactor = dZoom
                    Else
                        pvPreview.PDFFitToWidth = True
                    End If
                Else
                    pvPreview.PDFFitToWidth = True
                End If
            Catch
                'Do nothing - stay fit to width at 100
                pvPreview.PDFFitToWidth = True
            End Try
        End If

        'now set up the event handler for the change
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
        ' If the lookup throws, or the resource is not a CaseDiaryItemSource, moDiaryItemsSource
        ' stays Nothing and the exception is discarded.
        Try
            moDiaryItemsSource = TryCast(Me.FindResource("MyCaseDiaryItemSource"), CaseDiaryItemSource)
        Catch ex As Exception
        End Try

        ' The registered post button shows only for an open matter when the global flag is on. It
        ' is decided here once, from the matter that is current at construction time.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            bAttachmentLogRegisteredPost.Visibility = Visibility.Collapsed
        Else
            If Globals.UseLogRegisteredPost Then
                bAttachmentLogRegisteredPost.Visibility = Visibility.Visible
            Else
                bAttachmentLogRegisteredPost.Visibility = Visibility.Collapsed
            End If
        End If

        ' Subscribes to matter switches on the main window's current matter object, so the page
        ' can react when another matter is opened.
        AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged

        ' The construction time in ticks becomes the starting value for the last case plan change.
        mdatLastCasePlanItemChange = DateTime.Now.Ticks

        ' Each new page clears the KHCaseDiary temp subfolder through Globals.ClearTempSubfolder.
        Globals.ClearTempSubfolder("KHCaseDiary") '07/01/2020

        ' Both search controls are given their grid and this page as owner, so each searches only
        ' its own grid.
        grdDiary58_Search.oGrid = grdDiary58
        grdDiary58_Search.oOwner = Me

        dxgAttachments_Search.oGrid = dxgAttachments
        dxgAttachments_Search.oOwner = Me

        pvPreview.AutoShowNavigationButtons = True

    End Sub

    Private Sub StartSetColumnChooserHeaders()
        ' Any pending timer is stopped and dropped first, so several column changes within 100 ms
        ' collapse into a single tick. The Tick handler is wired with Handles on this field, so
        ' assigning a new timer to the field attaches it.
        If dtSetColumnChooserHeaders IsNot Nothing Then
            Try
                dtSetColumnChooserHeaders.Stop()
            Catch
            End Try
            dtSetColumnChooserHeaders = Nothing
        End If
        dtSetColumnChooserHeaders = New DispatcherTimer()
        dtSetColumnChooserHeaders.Interval = TimeSpan.FromMilliseconds(100)
        dtSetColumnChooserHeaders.Start()
    End Sub

    Private Sub dtSetColumnChooserHeaders_Tick(sender As Object, e As EventArgs) Handles dtSetColumnChooserHeaders.Tick
        ' The timer is stopped and cleared on its first tick, so the relabelling runs once per
        ' restart.
        If dtSetColumnChooserHeaders IsNot Nothing Then
            Try
                dtSetColumnChooserHeaders.Stop()
            Catch
            End Try
            dtSetColumnChooserHeaders = Nothing
        End If

        ' For each icon column the rule is the same. When the column is visible, its filter header
        ' text is cleared and shifted 4 pixels left. When it is hidden, the header shows a
        ' readable name with zero margin. For example, hiding grdDiary58_FlagColumn makes the
        ' khFlag header read "Flag". The Nothing checks skip keys whose header doesn't exist yet.
        If moDBSortingAndFilteringHandler.KHColumnHeader("khCompletion") IsNot Nothing Then
            If grdDiary58_StatusColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khCompletion").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khCompletion").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khCompletion").Header = "Completed or Generated"
                moDBSortingAndFilteringHandler.KHColumnHeader("khCompletion").Margin = New Thickness(0)
            End If
        End If
        If moDBSortingAndFilteringHandler.KHColumnHeader("khActionType") IsNot Nothing Then
            If grdDiary58_ActionTypeColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khActionType").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khActionType").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khActionType").Header = "Action Type"
                moDBSortingAndFilteringHandler.KHColumnHeader("khActionType").Margin = New Thickness(0)
            End If
        End If
        If moDBSortingAndFilteringHandler.KHColumnHeader("khPriority") IsNot Nothing Then
            If grdDiary58_PriorityColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khPriority").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khPriority").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khPriority").Header = "Priority"
                moDBSortingAndFilteringHandler.KHColumnHeader("khPriority").Margin = New Thickness(0)
            End If
        End If
        If moDBSortingAndFilteringHandler.KHColumnHeader("khDelegationStatus") IsNot Nothing Then
            If grdDiary58_DelegationStatusColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khDelegationStatus").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khDelegationStatus").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khDelegationStatus").Header = "Delegation Status"
                moDBSortingAndFilteringHandler.KHColumnHeader("khDelegationStatus").Margin = New Thickness(0)
            End If
        End If
        If moDBSortingAndFilteringHandler.KHColumnHeader("khFlag") IsNot Nothing Then
            If grdDiary58_FlagColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khFlag").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khFlag").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khFlag").Header = "Flag"
                moDBSortingAndFilteringHandler.KHColumnHeader("khFlag").Margin = New Thickness(0)
            End If
        End If
        If moDBSortingAndFilteringHandler.KHColumnHeader("khAttachments") IsNot Nothing Then
            If grdDiary58_AttachmentsColumn.Visible = True Then
                moDBSortingAndFilteringHandler.KHColumnHeader("khAttachments").Header = String.Empty
                moDBSortingAndFilteringHandler.KHColumnHeader("khAttachments").Margin = New Thickness(-4, 0, 0, 0)
            Else
                moDBSortingAndFilteringHandler.KHColumnHeader("khAttachments").Header = "Attachments"
                moDBSortingAndFilteringHandler.KHColumnHeader("khAttachments").Margin = New Thickness(0)
            End If
        End If
    End Sub

    Private Sub moVCPD_ValueChanged(sender As Object, e As System.EventArgs)
        ' Does no relabelling itself. It only restarts the delayed timer, so headers are set after
        ' the column change has been applied.
        StartSetColumnChooserHeaders()
    End Sub

    Private Sub grdDiary58_ScrollChanged(sender As Object, e As System.Windows.Controls.ScrollChangedEventArgs)
        ' A fetch starts only when all of these hold: the user scrolls down, the viewport bottom
        ' is within one unit of the extent, and the list ends with a Nothing entry. For example,
        ' offset 900 plus viewport 100 gives 1000, and with an extent of 1000.5 that exceeds
        ' 999.5, so the fetch starts. Upward scrolls and lists without the trailing Nothing do
        ' nothing.
        If moDiaryItems IsNot Nothing AndAlso
           e.VerticalChange > 0 AndAlso
           e.VerticalOffset + e.ViewportHeight > e.ExtentHeight - 1 AndAlso
           moDiaryItems.Count > 0 AndAlso
           moDiaryItems.Item(moDiaryItems.Count - 1) Is Nothing Then
            mbFullFetch = True
            gWait.Visibility = Visibility.Visible
            ' The fetch is anchored on the ACTIONID of the last real item, the one just before the
            ' trailing Nothing. When Nothing is the only entry, 0 is passed. The wait overlay is
            ' shown first.
            If moDiaryItems.Count > 1 Then
                FetchAndSelectAction(moDiaryItems.Item(moDiaryItems.Count - 2).ACTIONID)
            Else
                FetchAndSelectAction(0)
            End If
        End If
    End Sub

    Private Sub PDFZoomSettingChanged()
        'store the setting in registry
        Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        ' The fit flag is saved as True/False text, which Boolean.TryParse in the constructor
        ' reads back. A factor of 0 is not written, so the last nonzero factor stays in the
        ' registry.
        oReg.SetValue("CaseDiaryPageZoomFit", pvPreview.PDFFitToWidth.ToString)
        If pvPreview.PDFZoomFactor <> 0 Then oReg.SetValue("CaseDiaryPageZoomFactor", pvPreview.PDFZoomFactor.ToString)
    End Sub
    Private Sub grdDiary58_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles grdDiary58.ContextMenuOpening
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' The selected item is read before Globals.StopGrabbing is called.
        Dim SelObj As CaseDiaryItem = GetFirstSelectedDiaryItem()
        Globals.StopGrabbing()
        ' A closed matter never offers paste. Otherwise paste is offered whenever the clipboard
        ' holds a copy list. Paste-to-action appears only when exactly one row is selected and it
        ' resolves to a CaseDiaryItem; if resolving it throws, the item is hidden.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            cmPasteDocsToAction.Visibility = Visibility.Collapsed
            cmPasteDocs.Visibility = Visibility.Collapsed
        Else

            If DocumentListItem.ClipBoardContainsCopyList = True Then
                If grdDiary58.SelectedItems Is Nothing Then
                    cmPasteDocsToAction.Visibility = Visibility.Collapsed
                ElseIf grdDiary58.SelectedItems.Count <> 1 Then
                    cmPasteDocsToAction.Visibility = Visibility.Collapsed
                Else
                    Try
                        If SelObj Is Nothing Then
                            cmPasteDocsToAction.Visibility = Visibility.Collapsed
                        Else
                            cmPasteDocsToAction.Visibility = Visibility.Visible
                        End If
                    Catch
                        cmPasteDocsToAction.Visibility = Visibility.Collapsed
                    End Try
                End If
                cmPasteDocs.Visibility = Visibility.Visible
            Else
                cmPasteDocs.Visibility = Visibility.Collapsed
            End If
        End If
        ' Opening the menu cancels any pending dtDiarySelectedItemChanged timer, so its delayed
        ' work does not run while the menu is open.
        If dtDiarySelectedItemChanged IsNot Nothing Then
            dtDiarySelectedItemChanged.Stop()
            dtDiarySelectedItemChanged.Enabled = False
            dtDiarySelectedItemChanged = Nothing
        End If
    End Sub
    Private Sub grdDiary58_DragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles grdDiary58.DragEnter
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' A closed matter rejects every drag. Dropped files are accepted as a copy. A dragged
        ' DataRow is accepted only when its table has an ACTIONCODE column, which the code treats
        ' as a template row. Everything else is refused. Setting Handled keeps later handlers of
        ' the routed event from replacing this effect.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent("System.Data.DataRow") Then
                Dim bIsTemplate As Boolean = False
                Dim oRow As DataRow = CType(e.Data.GetData("System.Data.DataRow"), DataRow)
                If oRow.Table IsNot Nothing Then
                    With oRow.Table
                        If .Columns IsNot Nothing Then
                            If .Columns.Contains("ACTIONCODE") Then bIsTemplate = True
                        End If
                    End With
                End If
                oRow = Nothing
                If bIsTemplate = True Then
                    e.Effects = DragDropEffects.Copy
                Else
                    e.Effects = DragDropEffects.None
                End If
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub grdDiary58_DragLeave(sender As Object, e As System.Windows.DragEventArgs) Handles grdDiary58.DragLeave
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' Uses the same acceptance rules as DragEnter and DragOver. All three handlers must change
        ' together, or the cursor and the drop result will disagree.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent("System.Data.DataRow") Then
                Dim bIsTemplate As Boolean = False
                Dim oRow As DataRow = CType(e.Data.GetData("System.Data.DataRow"), DataRow)
                If oRow.Table IsNot Nothing Then
                    With oRow.Table
                        If .Columns IsNot Nothing Then
                            If .Columns.Contains("ACTIONCODE") Then bIsTemplate = True
                        End If
                    End With
                End If
                oRow = Nothing
                If bIsTemplate = True Then
                    e.Effects = DragDropEffects.Copy
                Else
                    e.Effects = DragDropEffects.None
                End If
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub grdDiary58_DragOver(sender As Object, e As System.Windows.DragEventArgs) Handles grdDiary58.DragOver
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' Repeats the DragEnter test on every move. A row from a table with WORKTYPE and
        ' ACTIONCODE columns gives Copy, while a row whose table lacks ACTIONCODE gives None.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent("System.Data.DataRow") Then
                Dim bIsTemplate As Boolean = False
                Dim oRow As DataRow = CType(e.Data.GetData("System.Data.DataRow"), DataRow)
                If oRow.Table IsNot Nothing Then
                    With oRow.Table
                        If .Columns IsNot Nothing Then
                            If .Columns.Contains("ACTIONCODE") Then bIsTemplate = True
                        End If
                    End With
                End If
                oRow = Nothing
                If bIsTemplate = True Then
                    e.Effects = DragDropEffects.Copy
                Else
                    e.Effects = DragDropEffects.None
                End If
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub grdDiary58_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles grdDiary58.Drop
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        Dim pos As System.Windows.Point
        Dim ht As System.Windows.Media.HitTestResult = Nothing
        Dim vis As System.Windows.Media.Visual = Nothing
        Dim oEditCell As Object = Nothing
        Dim oRowHandle As DevExpress.Xpf.Grid.EditGridCellData = Nothing
        ' Effects is set to None at the start and no branch changes it, so the drag source is
        ' never told that a copy took place.
        pos = e.GetPosition(grdDiary58)
        e.Effects = DragDropEffects.None
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Handled = True
        Else
            Try
                ' Hit-tests the drop point and tries the DataContext of the visual found there as
                ' a grid cell. Each step discards failures and leaves its value as Nothing.
                ht = System.Windows.Media.VisualTreeHelper.HitTest(grdDiary58, pos)
            Catch
            End Try

            If ht IsNot Nothing Then
                Try
                    vis = TryCast(ht.VisualHit, System.Windows.Media.Visual)
                Catch
                End Try
            End If

            oEditCell = vis

            If oEditCell IsNot Nothing Then
                Try
                    oRowHandle = TryCast(CType(oEditCell, Object).DataContext, DevExpress.Xpf.Grid.EditGridCellData)
                Catch
                End Try
            End If

            If oRowHandle IsNot Nothing Then
                Dim loDiaryRow As CaseDiaryItem = oRowHandle.Data
            End If

            'work out what has been dropped here maybe multiples
            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then 'files from exchange drop first
                Dim bPasteSilent As Boolean = False
                Dim bAskBeforePasteSilent As Boolean = False
                Dim optionsImport As New List(Of String)
                optionsImport.Add(ResCode.GetResourceString("PasteDocumentsCase", {Globals.CaseLabel}))
                optionsImport.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                ' The document class starts as GEN and is replaced by the saved
                ' CaseDiaryDocClassPicked setting when a row exists. A failing call, a Nothing
                ' result or a result with no tables ends the drop without copying.
                Dim sDocClass As String = "GEN"
                Dim oDs As DataSet = Nothing
                Try
                    oDs = (DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", {CurrentUser.msCurrentHandler, "CaseDiaryDocClassPicked"}))
                Catch
                    Return
                End Try
                If oDs Is Nothing Then Return
                If oDs.Tables.Count = 0 Then
                    oDs.Dispose()
                    oDs = Nothing
                    Return
                End If

                If oDs.Tables(0).Rows.Count > 0 Then
                    sDocClass = oDs.Tables(0).Rows(0).Item("Value").ToString
                End If
                oDs.Dispose()
                oDs = Nothing
                Try
                    ' A stored CaseDiaryDocClassAsk of "False" means the question is switched off,
                    ' so the files are copied straight away with the saved class. Any other value,
                    ' or no row, shows the dialog.
                    oDs = (DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", {CurrentUser.msCurrentHandler, "CaseDiaryDocClassAsk"}))
                Catch
                    Return
                End Try
                If oDs Is Nothing Then Return
                If oDs.Tables.Count = 0 Then
                    oDs.Dispose()
                    oDs = Nothing
                    Return
                End If

                If oDs.Tables(0).Rows.Count > 0 Then
                    If oDs.Tables(0).Rows(0).Item("Value").ToString = "False" Then
                        bAskBeforePasteSilent = True
                    End If
                End If
                oDs.Dispose()
                oDs = Nothing
                If bAskBeforePasteSilent = True Then
                    'just do it
                    DocumentListItem.CopyDocuments("", e.Data, Globals.oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.CaseDiary, sDocClass)
                Else
                    ' Only an answer of 1 copies the files. If bAskBeforePasteSilent is True after
                    ' the dialog, both settings are saved: ask becomes "False" and the picked
                    ' class is stored, so later drops skip the question.
                    Dim nDialogAnswer1 As Integer = Globals.ShowMessageWithDocumentClassSelector(Window.GetWindow(Me), ResCode.GetResourceString("PasteDocumentsCaseQuestion", {Globals.oMainWindow.moCurrentMatter.MatterDescription, Globals.CaseLabel}), ResCode.GetResourceString("PasteDocumentsQuestionHeader"), MessageDialog.IconType.Question, optionsImport, Nothing, 1, False, True, bPasteSilent, bAskBeforePasteSilent, False, sDocClass)
                    If nDialogAnswer1 <> 1 Then 'not OK
                    Else
                        If bAskBeforePasteSilent = True Then 'ask is off
                            DBCode.ExecuteNonQueryStayConnected("SetUserSettings", {CurrentUser.msCurrentHandler, "CaseDiaryDocClassAsk", "False"})
                            DBCode.ExecuteNonQueryStayConnected("SetUserSettings", {CurrentUser.msCurrentHandler, "CaseDiaryDocClassPicked", sDocClass})
                        End If
                        DocumentListItem.CopyDocuments("", e.Data, Globals.oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.CaseDiary, sDocClass)
                    End If
                End If

            ElseIf (e.Data.GetDataPresent("System.Data.DataRow")) Then
                ' Repeats the template test from DragEnter. A DataRow without an ACTIONCODE column
                ' does nothing here.
                Dim bIsTemplate As Boolean = False
                Dim oRow As DataRow = CType(e.Data.GetData("System.Data.DataRow"), DataRow)
                If oRow.Table IsNot Nothing Then
                    With oRow.Table
                        If .Columns IsNot Nothing Then
                            If .Columns.Contains("ACTIONCODE") Then bIsTemplate = True
                        End If
                    End With
                End If
                oRow = Nothing
                If bIsTemplate = True Then
                    ' Any pending case plan timers for template preview, double click or an
                    ' earlier drop are stopped and cleared first, so only the timer for this drop
                    ' will fire.
                    If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
                        mdtAddToCaseFromTemplatePreview.Stop()
                        mdtAddToCaseFromTemplatePreview.Enabled = False
                        mdtAddToCaseFromTemplatePreview = Nothing
                    End If
                    If mdtDoCasePlanDoubleClick IsNot Nothing Then
                        mdtDoCasePlanDoubleClick.Stop()
                        mdtDoCasePlanDoubleClick.Enabled = False
                        mdtDoCasePlanDoubleClick = Nothing
                    End If
                    If mdtDoCasePlanDragDrop IsNot Nothing Then
                        mdtDoCasePlanDragDrop.Stop()
                        mdtDoCasePlanDragDrop.Enabled = False
                        mdtDoCasePlanDragDrop = Nothing
                    End If
                    If Globals.oMainWindow.moCurrentMatter.Closed Then
                        ClearTemplateActionVariables()
                    Else
                        TemplateWorkCode = ""
                        TemplateWorkCodeDescription = ""

                        ' The work type comes from the dragged row's WORKTYPE column, read only
                        ' when lkActionTypes has a value. An empty code shows the prompt, marks
                        ' the event handled, clears the template fields and stops.
                        If lkActionTypes.EditValue IsNot Nothing Then
                            TemplateWorkCode = CType(e.Data.GetData("System.Data.DataRow"), DataRow)("WORKTYPE").ToString.Trim
                        End If

                        If lkActionTypes.DisplayText IsNot Nothing Then
                            TemplateWorkCodeDescription = lkActionTypes.DisplayText
                        End If


                        Try

                            If TemplateWorkCode = "" Then
                                Dim options As New List(Of String)
                                options.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectActionType"), ResCode.GetResourceString("ContactCategory"), MessageDialog.IconType.Question, options, Nothing, 1)
                                e.Handled = True
                                ClearTemplateActionVariables()
                                Return
                            End If

                            ' The row and its ACTIONCODE are kept in shared fields. The rest of
                            ' the drop is left to the Tick of mdtDoCasePlanDragDrop 100 ms later,
                            ' outside the drag-drop event. Exceptions in this block are discarded.
                            oTemplateRow = CType(e.Data.GetData("System.Data.DataRow"), DataRow)

                            TemplateActionCode = oTemplateRow("ACTIONCODE").ToString

                            mdtDoCasePlanDragDrop = New System.Windows.Forms.Timer
                            mdtDoCasePlanDragDrop.Interval = 100
                            mdtDoCasePlanDragDrop.Start()
                            e.Handled = True
                        Catch
                        End Try

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub grdDiary58_FilterChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles grdDiary58.FilterChanged
        DiaryItem.LogDiary(Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        ' While mbLoading is True nothing happens. Otherwise the first visible row is selected if
        ' there is one, and the attachments grid is reloaded even when the filter leaves no rows.
        If mbLoading = False Then
            If grdDiary58.VisibleRowCount > 0 Then
                grdDiary58.SelectItem(0)
            End If
            LoadAttachmentsGrid()
        End If
    End Sub
End Class
