' Shows the phone log in a DevExpress grid filled by the FetchPhoneLog stored procedure, and lets
' the user add, edit and delete entries through AddPhoneLogWindow and DiaryItem. The focused row's
' ActionID is kept in Globals.oMainWindow.moCurrentAction.PhoneActionID, so LoadGrid and
' ReloadPage can select the same entry again after a refetch. The search control is tied to the
' grid in the constructor and supplies the search text to both fetches. Two shared fields carry
' the grid view name from one instance to the next: Dispose saves it and the next LoadGrid applies
' it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TableView
Imports System.Threading
Imports KHSkins
Imports KHDocFolderTree
Imports KHPreviewControl
Imports TelleVia
Imports DevExpress.XtraScheduler
Imports System.Windows.Threading
Imports LanneVan

Public Class CentrePhoneLog
    Implements ICenterForm
    Implements IDisposable
#Region "Declarations"
    Private disposedValue As Boolean
    ''' <summary>
    ''' Shared across instances, so only the very first LoadGrid in the session applies the default
    ''' view; every later load applies msCurrentViewName.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Filled by Dispose from the search control and read back by LoadGrid once bLoadedBefore is
    ''' set.
    ''' </summary>
    Private Shared msCurrentViewName As String = String.Empty


#End Region
#Region "Public Methods"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DxgPhoneLog_Search.oGrid = DxgPhoneLog
        DxgPhoneLog_Search.oOwner = Me


    End Sub
#End Region
#Region "Boilerplate"

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Applies the current user's access rights to the controls on this page.
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub
#End Region
    Private Sub GridControl_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)
        Try
            ' Supplies icons for the two unbound columns; the row is looked up by
            ' ListSourceRowIndex, which indexes the DataTable itself rather than the displayed
            ' order.
            BusyOrNot.SetBusy()
            'note that not all columns are always populated. 
            'Some grid settings are stored and they may or may not exist in the dataset. Check for Nothing or empty
            If e.Column.FieldName = "StatusIcon" Or e.Column.FieldName = "PriorityIcon" Then
                If e.IsGetData Then
                    Dim row As System.Data.DataRow = Nothing
                    If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                        ' An empty table has no row to index, so the cell is left without a value.
                        If CType(DxgPhoneLog.ItemsSource, DataTable).Rows.Count = 0 Then Exit Sub
                        row = IIf(IsNothing(CType(DxgPhoneLog.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), Nothing, CType(DxgPhoneLog.ItemsSource, DataTable).Rows(e.ListSourceRowIndex))
                        Select Case e.Column.FieldName
                            Case "StatusIcon"
                                ' A status icon is set only when the first column equals 1;
                                ' GetResourceName maps "1" to the completed flag.
                                If row(0) = 1 Then
                                    If Not String.IsNullOrEmpty(row(0)) Then
                                        Dim resourceName = GetResourceName(CStr(row(0)))
                                        If Not String.IsNullOrEmpty(resourceName) Then
                                            e.Value = Getimage(resourceName)
                                        End If
                                        resourceName = Nothing
                                    End If
                                End If
                            Case "PriorityIcon"
                                Dim sPriority As String = ""
                                If Not row("PRIORITY") Is Nothing Then
                                    sPriority = CStr(row("priority"))
                                    ' "N" (normal) is blanked so GetResourceName returns no name
                                    ' and the cell stays empty; only "H" and "L" produce an icon.
                                    If sPriority = "N" Then sPriority = ""
                                End If
                                Dim resourceName = GetResourceName(sPriority)
                                If Not String.IsNullOrEmpty(resourceName) Then
                                    e.Value = Getimage(resourceName)
                                End If
                                resourceName = Nothing
                                sPriority = Nothing
                        End Select
                    End If
                    row = Nothing
                End If 'get data
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed so a bad row cannot stop the grid from drawing the
            ' others.
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub binsert_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles binsert.ItemClick
        ' Opened without a modal wait, so the grid is not reloaded here when the window closes.
        Dim edit As New AddPhoneLogWindow("ADD")
        edit.Owner = Window.GetWindow(Me)
        edit.Show()
    End Sub

    Private Sub bchange_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bchange.ItemClick
        If Not DxgPhoneLog.SelectedItem Is Nothing Then
            EditPhonelog()
        End If
    End Sub
    Private Sub bdelete_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bdelete.ItemClick
        Try
            Dim aMessageArr As New List(Of String)
            aMessageArr.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            aMessageArr.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' Yes is listed first; the delete proceeds only when the dialog returns 1.
            Dim nResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeletePhoneLog"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, aMessageArr, Nothing, 1)
            If nResult = 1 Then
                ' Shares are removed before the action itself; if that fails, the method stops and
                ' the action is not deleted.
                If FileSharingGlobals.DeleteActionShares(DxgPhoneLog.GetFocusedRowCellValue("ActionID")) = False Then
                    Dim slist As New List(Of String)
                    slist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, slist, Nothing, 1)
                    Exit Sub
                End If

                ' DeleteAction reports success as the string "True"; any other text is shown to
                ' the user as the error message.
                Dim sRes = DiaryItem.DeleteAction(DxgPhoneLog.GetFocusedRowCellValue("ActionID"))
                If sRes <> ("True") Then
                    Dim slist As New List(Of String)
                    slist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), sRes, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Critical, slist, Nothing, 1)
                Else
                    LoadGrid()
                End If
                sRes = Nothing
            End If
            aMessageArr = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub DxgPhoneLog_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles DxgPhoneLog.SelectedItemChanged

        ' Keeps the shared current action in step with the grid, so ReloadPage, LoadGrid and
        ' EditPhonelog can read the selected ActionID later.
        Globals.oMainWindow.moCurrentAction.PhoneActionID = DxgPhoneLog.GetFocusedRowCellValue("ActionID")
    End Sub

    Private Sub DxgPhoneLog_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DxgPhoneLog.MouseDoubleClick
        If Not DxgPhoneLog.SelectedItem Is Nothing Then
            EditPhonelog()
        End If


    End Sub

    Private Sub dxgTaskView_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            If Not DxgPhoneLog.SelectedItem Is Nothing Then

                EditPhonelog()
            End If
        End If

    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' A hidden page is not refetched; the data is loaded again when it is reloaded while
        ' visible.
        If Me.Visibility <> System.Windows.Visibility.Visible Then Exit Sub
        LoadGrid()
        Dim activeWindow As DatabaseWindow = Window.GetWindow(Me)
        Dim nActiveRowID = Globals.oMainWindow.moCurrentAction.PhoneActionID
        ' When no current id is held, the first row is selected and focused instead.
        If nActiveRowID <> Nothing Then
            SelectPhoneItem(nActiveRowID)
        Else

            DxgPhoneLog.SelectItem(0)

            DxgPhoneLog.View.Focus()
            DxgPhoneLog.View.FocusedRowHandle = 0
        End If
        nActiveRowID = Nothing

    End Sub

    Private Sub LoadGrid()
        BusyOrNot.SetBusy()
        Dim nActiveRowID = Globals.oMainWindow.moCurrentAction.PhoneActionID

        ' Columns cannot take focus, and each gets a control name derived from its field name; a
        ' duplicate name throws and is skipped.
        For Each col In DxgPhoneLog.Columns()
            Try
                col.AllowFocus = False
                col.Name = Globals.MakeFieldNameValid(col.FieldName)

            Catch
                'No need to handle errors. The names are 'nice to have' only and they may duplicate subsequently 
                'which will throw an error.
            End Try
        Next
        ' The current item, column and selection are cleared before the view and new data are
        ' applied, so no stale row stays focused.
        DxgPhoneLog.CurrentItem = Nothing
        DxgPhoneLog.CurrentColumn = DxgPhoneLog.Columns(0)
        DxgPhoneLog.CurrentColumn = Nothing
        DxgPhoneLog.SelectedItem = Nothing
        If bLoadedBefore = True Then
            ' Applies the view name saved by the previous instance's Dispose.
            DxgPhoneLog_Search.SetView(msCurrentViewName)
        Else
            DxgPhoneLog_Search.SetDefaultView()
        End If
        bLoadedBefore = True
        DxgPhoneLog.ItemsSource = DBCode.FillDataSetWithoutTransactionStayConnected("FetchPhoneLog", {DxgPhoneLog_Search.txtSearch.Text}).Tables(0)

        'Note that the ORDER BY clause in the stored procedure for cases returns most recent activity first. Care must be taken if ORDER BY is used in other areas to ensure backwards compatibility.
        nActiveRowID = Globals.oMainWindow.moCurrentAction.PhoneActionID
        If Not String.IsNullOrEmpty(nActiveRowID) Then
            SelectPhoneItem(nActiveRowID)
        End If
        nActiveRowID = Nothing

    End Sub


    Public Sub EditPhonelog()
        Dim sID = Globals.oMainWindow.moCurrentAction.PhoneActionID
        Dim nId = CInt(sID)
        ' The window is opened for the focused row's ActionID, not for the stored PhoneActionID.
        Dim edit As New AddPhoneLogWindow(DxgPhoneLog.GetFocusedRowCellValue("ActionID")) ' opens existing  id
        edit.Owner = Window.GetWindow(Me)
        edit.Show()
    End Sub


    Private Function GetResourceName(action As String) As String
        Dim resourceName As String = ""

        ' One mapping serves both status and priority codes; any other code gives an empty name,
        ' and callers then leave the cell empty.
        Select Case action
            Case "1" 'completed
                resourceName = "Completed_Flag.png"
            Case "H" ' high priority
                resourceName = "HighPriority.png"
            Case "L" ' low priority
                resourceName = "Priority_Low.png"
            Case Else
                resourceName = ""
        End Select
        Return resourceName

    End Function
    Private Function Getimage(resourceName As String) As BitmapImage
        ' Absolute pack URI into the application's Images/Tasks resources; a new BitmapImage is
        ' built on every call.
        Dim imageResourceUri As New Uri("pack://application:,,,/Images/Tasks/" & resourceName, System.UriKind.Absolute)
        Dim image As New BitmapImage(imageResourceUri)
        Return image

    End Function
    Public Sub SelectPhoneItem(nActionID As Integer)
        Dim dt = TryCast(DxgPhoneLog.ItemsSource, DataTable)
        If dt Is Nothing Then Exit Sub
        If dt.Rows Is Nothing Then Exit Sub
        If dt.Rows.Count = 0 Then Exit Sub
        Dim nRow As Integer = 0
        Dim bFound As Boolean = False
        ' Linear scan of the table in its own order, skipping null ActionIDs; for example, a match
        ' at table index 3 leaves nRow = 3.
        For nRow = 0 To dt.Rows.Count - 1
            Dim row = dt.Rows(nRow)
            If Not IsDBNull(row("ActionID")) Then
                If row("ActionID") = nActionID Then
                    bFound = True
                    Exit For

                End If
            End If
        Next
        ' If no row matches, the current selection is left as it was.
        If bFound = True Then
            ' Removes selected items one at a time until none remain, so only the matched row ends
            ' up selected.
            While DxgPhoneLog.SelectedItems.Count > 0
                DxgPhoneLog.SelectedItems.Remove(DxgPhoneLog.SelectedItems(0))

            End While
            ' The table index is converted to a grid row handle, because sorting or grouping in
            ' the grid can show rows in a different order from the table.
            DxgPhoneLog.SelectItem(DxgPhoneLog.GetRowHandleByListIndex(nRow))
            DxgPhoneLog.View.Focus()
            DxgPhoneLog.View.FocusedRowHandle = DxgPhoneLog.GetRowHandleByListIndex(nRow)
        End If

        dt = Nothing
        nRow = Nothing
        bFound = Nothing
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                ' The view name is captured before StoreCurrentView so the next instance's
                ' LoadGrid can apply it through the shared field.
                msCurrentViewName = DxgPhoneLog_Search.GetViewName()
                DxgPhoneLog_Search.StoreCurrentView()
            End If
        End If
        ' Set even when disposing is False, so the view is saved at most once per instance.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Cleanup has already run, so the finalizer is not needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    Private Sub dxgTaskView_ShowGridMenu(sender As Object, e As DevExpress.Xpf.Grid.GridMenuEventArgs) Handles dxgTaskView.ShowGridMenu
        For Each item In e.Items
            Dim barButtonItem As DevExpress.Xpf.Bars.BarButtonItem = Nothing
            barButtonItem = TryCast(item, DevExpress.Xpf.Bars.BarButtonItem)
            ' Only BarButtonItems named ItemGroupBox are disabled; every other context-menu item
            ' keeps its state.
            If barButtonItem IsNot Nothing AndAlso barButtonItem.Name = "ItemGroupBox" Then
                barButtonItem.IsEnabled = False
            End If
        Next
    End Sub

    Private Sub DxgPhoneLog_Search_PreSearch() Handles DxgPhoneLog_Search.PreSearch
        BusyOrNot.SetBusy()
        ' Unlike LoadGrid, this refetch does not reset the view or select the current action
        ' again.
        DxgPhoneLog.ItemsSource = DBCode.FillDataSetWithoutTransactionStayConnected("FetchPhoneLog", {DxgPhoneLog_Search.txtSearch.Text}).Tables(0)
    End Sub
End Class
