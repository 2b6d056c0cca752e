Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports KHSkins

''' <summary>
''' The diary of the open matter: its threaded fetch (Threaders.moTDP), the case notices and
''' action types that come with it, the selection of actions, and the column filters and sorts of
''' the grid headers.
''' </summary>
Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

#Region "Fetching the diary"

    ''' <summary>
    ''' The page's diary load is the program's one threaded diary load, which Threaders watches
    ''' (ReloadPage waits for it through Threaders.IsThreading).
    ''' </summary>
    Private Property moTDP As ThreadedDiaryPage
        Get
            Return Threaders.moTDP
        End Get
        Set(ByVal value As ThreadedDiaryPage)
            Threaders.moTDP = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the open matter's diary on its own threads with the grid's search, header filters
    ''' and sort. Notices, action types, work type and actions arrive through the moTDP events;
    ''' moTDP_Finished then selects what the caller asked for. A load still running is dropped.
    ''' </summary>
    Public Sub FetchDiaryAction(ByVal nRetrievalMode As CaseDiaryRetrievalMode)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        Dim sMatterCode As String = String.Empty
        Try
            sMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        Catch
        End Try
        If String.IsNullOrEmpty(sMatterCode) Then
            moDiaryItemsSource.ItemsSource = Nothing
            gWait.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        DropDiaryLoad()

        Dim oTDP As New ThreadedDiaryPage
        With oTDP
            .RetrievalMode = nRetrievalMode
            .GetFullPage = mbFullFetch
            .MatterCode = sMatterCode
            .Search = grdDiary58_Search.txtSearch.Text
            .DateRange = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDate")
            .HandlerFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khHandler")
            .TeamFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khTeams")
            .CompletionFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khCompletion")
            .ActionTypeFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khActionType")
            .PriorityFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khPriority")
            .DelegationStatusFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDelegationStatus")
            .FlagFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khFlag")
            .AttachmentsFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khAttachments")
            .HighlightedsFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khHighlighted")
            .WorkflowFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khWorkFlow")
            Dim oSort As DBSortingAndFilteringSort = moDBSortingAndFilteringHandler.GetCurrentSort()
            If oSort IsNot Nothing Then
                .SortBy = oSort.SortBy
                .SortDown = oSort.SortDesc
            Else
                .SortBy = String.Empty
                .SortDown = True
            End If
            .TaskAddActionOriginalActionID = TaskAddActionOriginalActionID
            .TaskAddActionFromAction = TaskAddActionFromAction
            ' A matter opened at one of its actions selects that action once loaded.
            If nRetrievalMode = CaseDiaryRetrievalMode.NewMatterSelected AndAlso Globals.oMainWindow.moCurrentAction IsNot Nothing Then
                Dim nActionID As Integer = 0
                If Integer.TryParse(Convert.ToString(Globals.oMainWindow.moCurrentAction.ActionID), nActionID) Then .NewMatterPreselectedItem = nActionID
            End If
        End With
        ' The next load is one page again, until the grid is scrolled to its end.
        mbFullFetch = False
        moTDP = oTDP

        AddHandler oTDP.ActionsFinished, AddressOf moTDP_ActionsFinished
        AddHandler oTDP.ActionTypesFinished, AddressOf moTDP_ActionTypesFinished
        AddHandler oTDP.Finished, AddressOf moTDP_Finished
        AddHandler oTDP.NotificationFinished, AddressOf moTDP_NotificationFinished
        AddHandler oTDP.WorkTypeFinished, AddressOf moTDP_WorkTypeFinished

        If nRetrievalMode <> CaseDiaryRetrievalMode.NewItemCreated Then gWait.Visibility = Visibility.Visible
        oTDP.Setup()
        oTDP.Start()
    End Sub

    ''' <summary>
    ''' Detaches and disposes the diary load still held, so its results no longer reach the page.
    ''' </summary>
    Private Sub DropDiaryLoad()
        Dim oTDP As ThreadedDiaryPage = moTDP
        If oTDP Is Nothing Then Exit Sub
        Try
            RemoveHandler oTDP.ActionsFinished, AddressOf moTDP_ActionsFinished
            RemoveHandler oTDP.ActionTypesFinished, AddressOf moTDP_ActionTypesFinished
            RemoveHandler oTDP.Finished, AddressOf moTDP_Finished
            RemoveHandler oTDP.NotificationFinished, AddressOf moTDP_NotificationFinished
            RemoveHandler oTDP.WorkTypeFinished, AddressOf moTDP_WorkTypeFinished
        Catch
        End Try
        Try
            oTDP.Dispose()
        Catch
        End Try
        moTDP = Nothing
    End Sub

    ''' <summary>
    ''' The matter's notices (FetchAlarmNotification): the first row of the first table carries one
    ''' column per notice, named as its bar below; a notice with text is shown with that text.
    ''' </summary>
    Private Sub moTDP_NotificationFinished()
        Dim oRow As DataRow = Nothing
        Try
            If moTDP.moDSNotification.Tables.Count > 0 AndAlso moTDP.moDSNotification.Tables(0).Rows.Count > 0 Then
                oRow = moTDP.moDSNotification.Tables(0).Rows(0)
            End If
        Catch
        End Try
        ShowNotice(oRow, "WIP", spWIPNotificationMessage, lblWIPError)
        ShowNotice(oRow, "Debtors", spDebtorsNotificationMessage, lblDebtorNotification)
        ShowNotice(oRow, "Statute", spStatuteNotificationMessage, lblStatuteNotification)
        ShowNotice(oRow, "ExpectedBillDate", spExpectedBillDateNotificationMessage, lblExpectedBillDateNotification)
        ShowNotice(oRow, "LastAction", spLastActionNotificationMessage, lblLastActionNotification)
        ShowNotice(oRow, "LockupValue", spLockupValueNotificationMessage, lblLockupValueNotification)
        ShowNotice(oRow, "IsAlarmComment", spIsAlarmCommentNotificationMessage, lblIsAlarmCommentNotification)
        ShowNotice(oRow, "ApprovedForMoneyLaudering", spApprovedForMoneyLaudering, lblApprovedForMoneyLaudering)
        ShowNotice(oRow, "ClientWarningMessage", spClientWarningMessage, lblClientWarningMessage)
        ShowNotice(oRow, "RetiredField", spRetiredFieldNotification, lblRetiredFieldNotification)
        ShowNotice(oRow, "ClientRetiredField", spClientRetiredFieldNotification, lblClientRetiredFieldNotification)
        ShowNotice(oRow, "AMLApprovalDate", spAMLApprovalDate, lblAMLApprovalDate)
    End Sub

    Private Shared Sub ShowNotice(ByVal oRow As DataRow, ByVal sColumn As String, ByVal oBar As System.Windows.Controls.Grid, ByVal oText As System.Windows.Controls.TextBlock)
        Dim sText As String = String.Empty
        If oRow IsNot Nothing AndAlso oRow.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(oRow(sColumn)) Then
            sText = oRow(sColumn).ToString.Trim
        End If
        oText.Text = sText
        oBar.Visibility = If(sText = String.Empty, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' The matter's work type picks its case plan in the action type list.
    ''' </summary>
    Private Sub moTDP_WorkTypeFinished()
        If Not String.IsNullOrEmpty(ThreadedDiaryPage.MatterWorkType) Then
            lkActionTypes.EditValue = ThreadedDiaryPage.MatterWorkType.Trim
        End If
    End Sub

    ''' <summary>
    ''' The case plan lists the template actions of the chosen action type (GetCaseActionsForCaseType).
    ''' </summary>
    Private Sub lkActionTypes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Try
            If lkActionTypes.EditValue Is Nothing Then
                lstCasePlanActionList.ItemsSource = Nothing
            Else
                Dim oCaseTypeParam As New OleDbParameter("@CaseType", lkActionTypes.EditValue.ToString.Trim)
                lstCasePlanActionList.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseActionsForCaseType"), {oCaseTypeParam})
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One action of the open matter, as the diary lists it, for adding to the top of the grid.
    ''' </summary>
    Private Function GetSingleAction(ByVal nActionID As Integer) As List(Of CaseDiaryItem)
        Dim oTDP As New ThreadedDiaryPage
        oTDP.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        Dim oItems As List(Of CaseDiaryItem) = Nothing
        Try
            oItems = oTDP.GetActions(nActionID)
        Catch
        End Try
        oTDP.Dispose()
        If oItems IsNot Nothing Then oItems.RemoveAll(Function(o) o Is Nothing)
        Return oItems
    End Function

#End Region

#Region "Selection"

    ''' <summary>
    ''' The first selected row when it is a diary action, else Nothing.
    ''' </summary>
    Private Function GetFirstSelectedDiaryItem() As CaseDiaryItem
        If grdDiary58.SelectedItems Is Nothing OrElse grdDiary58.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(grdDiary58.SelectedItems(0), CaseDiaryItem)
    End Function

    ''' <summary>
    ''' Selects and focuses the loaded action with this id; an id that is not loaded leaves the
    ''' selection as it is.
    ''' </summary>
    Public Sub SelectDiaryItem(ByVal nActionID As Long)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oItems As List(Of CaseDiaryItem) = TryCast(grdDiary58.ItemsSource, List(Of CaseDiaryItem))
        If oItems Is Nothing Then Exit Sub
        Dim oItem As CaseDiaryItem = oItems.Find(Function(o) o IsNot Nothing AndAlso o.ACTIONID = nActionID)
        If oItem Is Nothing Then Exit Sub
        grdDiary58.UnselectAll()
        grdDiary58.CurrentItem = Nothing
        grdDiary58.SelectedItem = oItem
        grdDiary58.View.Focus()
        grdDiary58.CurrentItem = oItem
    End Sub

    ''' <summary>
    ''' Selects the attachment with this track reference in the attachments of the selected action.
    ''' </summary>
    Private Sub SelectDiaryAttachment(ByVal nTrackReference As Integer)
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        DiaryAttachmentgridbind(oAction.ACTIONID, nTrackReference)
    End Sub

    ''' <summary>
    ''' A change of selection is followed up once the selection has settled: 100 ms later the main
    ''' window's current action, the attachments and the preview follow the first selected action.
    ''' </summary>
    Private Sub grdDiary58_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles grdDiary58.SelectedItemChanged
        If dtDiarySelectedItemChanged IsNot Nothing Then
            dtDiarySelectedItemChanged.Stop()
            dtDiarySelectedItemChanged.Enabled = False
            dtDiarySelectedItemChanged = Nothing
        End If
        dtDiarySelectedItemChanged = New System.Windows.Forms.Timer()
        dtDiarySelectedItemChanged.Interval = 100
        dtDiarySelectedItemChanged.Start()
    End Sub

    Private Sub grdDiary58_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles grdDiary58.CurrentItemChanged
        If mbLoading Then Exit Sub
        If grdDiary58.CurrentItem IsNot Nothing AndAlso Not grdDiary58.SelectedItems.Contains(grdDiary58.CurrentItem) Then
            grdDiary58.SelectedItem = grdDiary58.CurrentItem
        End If
    End Sub

    Private Sub dtDiarySelectedItemChanged_Tick(sender As Object, e As EventArgs) Handles dtDiarySelectedItemChanged.Tick
        If dtDiarySelectedItemChanged IsNot Nothing Then
            dtDiarySelectedItemChanged.Stop()
            dtDiarySelectedItemChanged.Enabled = False
            dtDiarySelectedItemChanged = Nothing
        End If
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then
            Globals.oMainWindow.moCurrentAction = Nothing
            dxgAttachments.ItemsSource = Nothing
            pvPreview.Clear()
            Exit Sub
        End If
        Globals.oMainWindow.moCurrentAction = New CurrentAction With {.ActionID = oAction.ACTIONID.ToString}
        nPreviewRow = 0
        dtAttachmentLoad = New System.Windows.Forms.Timer()
        dtAttachmentLoad.Interval = 50
        dtAttachmentLoad.Start()
    End Sub

    ''' <summary>
    ''' A click on an empty part of the grid keeps the selection; a right click on a row that is not
    ''' selected selects it, so the menu acts on the row under the pointer.
    ''' </summary>
    Private Sub grdDiary58_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles grdDiary58.MouseDown
        If e.ChangedButton <> System.Windows.Input.MouseButton.Right Then Exit Sub
        Dim oCellData As GridCellData = TryCast(TryCast(e.OriginalSource, FrameworkElement)?.DataContext, GridCellData)
        If oCellData Is Nothing OrElse oCellData.Row Is Nothing Then Exit Sub
        If Not grdDiary58.SelectedItems.Contains(oCellData.Row) Then grdDiary58.SelectedItem = oCellData.Row
    End Sub

    ''' <summary>
    ''' A double click on an action opens its document or its details (mdtDoDiaryDoubleClick).
    ''' </summary>
    Private Sub dxgTaskView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgTaskView.RowDoubleClick
        If mdtDoDiaryDoubleClick IsNot Nothing Then
            mdtDoDiaryDoubleClick.Stop()
            mdtDoDiaryDoubleClick.Enabled = False
            mdtDoDiaryDoubleClick = Nothing
        End If
        mdtDoDiaryDoubleClick = New System.Windows.Forms.Timer()
        mdtDoDiaryDoubleClick.Interval = 100
        mdtDoDiaryDoubleClick.Start()
    End Sub

#End Region

#Region "Filters and sorts of the column headers"

    ''' <summary>
    ''' The handler, team and other headers that do not prompt for themselves ask the page: the
    ''' handler and team filters are picked from the matter's handlers and teams.
    ''' </summary>
    Private Sub moDBSortingAndFilteringHandler_PromptFilter(ByVal oMe As FilterColumnHeaderControl) Handles moDBSortingAndFilteringHandler.PromptFilter
        Dim sMatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
        Select Case oMe.PromptType
            Case FilterColumnHeaderControl.PromptTypeValue.Handler
                Dim oDialog As New HandlerFilterDialog("Diary", sMatterCode, oMe.Filter) With {.Owner = Window.GetWindow(Me)}
                oDialog.ShowDialog()
                If Not oDialog.Cancelled Then
                    oMe.Filter = oDialog.Filter
                    RefreshClick()
                End If
            Case FilterColumnHeaderControl.PromptTypeValue.Team
                Dim oDialog As New TeamFilterDialog("Diary", sMatterCode, oMe.Filter) With {.Owner = Window.GetWindow(Me)}
                oDialog.ShowDialog()
                If Not oDialog.Cancelled Then
                    oMe.Filter = oDialog.Filter
                    RefreshClick()
                End If
        End Select
    End Sub

    Private Sub moDBSortingAndFilteringHandler_StartSetColumnChooserHeaders() Handles moDBSortingAndFilteringHandler.StartSetColumnChooserHeaders
        StartSetColumnChooserHeaders()
    End Sub

    ''' <summary>
    ''' A stored view of the search bar carries the header filters and sorts with it.
    ''' </summary>
    Private Sub grdDiary58_Search_GetDBSortAndFilter(ByRef sDBSortAndFilter As String) Handles grdDiary58_Search.GetDBSortAndFilter
        Dim oDoc As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlElement = oDoc.CreateElement("DBSortAndFilter")
        oDoc.AppendChild(oRoot)
        For Each sName As String In {"khDate", "khHandler", "khTeams", "khCompletion", "khActionType", "khPriority", "khDelegationStatus", "khFlag", "khAttachments", "khHighlighted", "khWorkFlow"}
            moDBSortingAndFilteringHandler.AppendControlFilter(oRoot, sName)
        Next
        Dim oSort As DBSortingAndFilteringSort = moDBSortingAndFilteringHandler.GetCurrentSort()
        If oSort IsNot Nothing AndAlso Not String.IsNullOrEmpty(oSort.SortBy) Then
            Dim oSorting As System.Xml.XmlElement = oDoc.CreateElement("sorting")
            oSorting.SetAttribute("SortBy", oSort.SortBy)
            oSorting.SetAttribute("SortDesc", If(oSort.SortDesc, "1", "0"))
            oRoot.AppendChild(oSorting)
        End If
        Dim oSearch As System.Xml.XmlElement = oDoc.CreateElement("search")
        oSearch.InnerText = grdDiary58_Search.txtSearch.Text
        oRoot.AppendChild(oSearch)
        sDBSortAndFilter = oDoc.OuterXml
    End Sub

    Private Sub grdDiary58_Search_SetDBSortAndFilter(sDBSortAndFilter As String) Handles grdDiary58_Search.SetDBSortAndFilter
        moDBSortingAndFilteringHandler.SetDBSortAndFilter(sDBSortAndFilter)
    End Sub

    Private Sub grdDiary58_Search_ResetDBSortAndFilter() Handles grdDiary58_Search.ResetDBSortAndFilter
        moDBSortingAndFilteringHandler.ResetColumnHeaderFiltersAndSorts()
    End Sub

#End Region

#Region "Images of the diary items"

    ''' <summary>
    ''' The image file (under Images/Tasks) of a completion state, action type, priority or
    ''' delegation state of a diary item; empty for none.
    ''' </summary>
    Public Shared Function GetResourceName(ByVal sKey As String) As String
        Select Case sKey
            Case "COMPLETED" : Return "Taken.png"
            Case "GENERATE" : Return "generate256.png"
            Case "Reminder" : Return "ReminderIcon.png"
            Case "ChequeRequest" : Return "ChequeRequestIcon.png"
            Case "Dictation" : Return "DictationsIcon.png"
            Case "CorporateEntity" : Return "CorporateEntitiesIcon.png"
            Case "Action" : Return "Action.png"
            Case "Y" : Return "Attachments.png"
            Case "H" : Return "HighPriority.png"
            Case "L" : Return "Priority_Low.png"
            Case "P" : Return "appointment.png"
            Case "N" : Return "Note128.png"
            Case "E" : Return "Email128.png"
            Case "T" : Return "PhoneMessage128.png"
            Case "U" : Return "LetterUIcon.png"
            Case "S" : Return "LetterSIcon.ico"
            Case "M" : Return "LetterMIcon.ico"
            Case "C" : Return "CIcon.ico"
            Case "O" : Return "CourtIcon.ico"
            Case "1" : Return "HandLogo128.png"
            Case "2" : Return "HandLogo128 Tickv1.png"
            Case "F" : Return "FixedAction.png"
            Case "K" : Return "PhotoID128.png"
            Case "I" : Return "NonPhotoID.png"
            Case Else : Return String.Empty
        End Select
    End Function

    Public Shared Function GetImage(ByVal resourceName As String) As System.Windows.Media.Imaging.BitmapFrame
        Dim resourcesURI As New Uri("pack://application:,,,/Images/Tasks/" & resourceName, UriKind.Absolute)
        Return System.Windows.Media.Imaging.BitmapFrame.Create(resourcesURI)
    End Function

#End Region

    ''' <summary>
    ''' Does nothing: queued at Render priority and waited for, it lets pending layout and
    ''' rendering run first.
    ''' </summary>
    Private Sub DummySub()
    End Sub

End Class
