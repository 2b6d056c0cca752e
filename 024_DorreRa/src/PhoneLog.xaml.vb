' Shows the phone log as a DevExpress grid window and lets the user add, edit and delete entries.
' Rows come from the "FetchPhoneLog" statement through moKHD. Status and priority icons are
' computed per row by the unbound-column handler. After any successful add, edit or delete, the
' grid is reloaded and the affected row is reselected. Reload then refreshes whichever task or
' case diary page is visible in the main window. The focused row's actionid is kept in
' oMainWindow.moCurrentAction.PhoneActionID, so a new dialog reopens on the last selected entry.
Imports DorreRa.KHSkins
Imports DorreRa.DataObjects
Imports DorreRa.KHSkins.KHSkin
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Web

Partial Public Class PhoneLogDialog
	Implements IDisposable
	Implements IDialog

#Region "Declarations"
    ''' <summary>
    ''' Shared across every instance of the dialog. The first grid load in the application applies
    ''' the search control's default view, and every later load, in any instance, restores the
    ''' current view.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False

    Private WithEvents m_oME As Window
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
#End Region

    Public Sub New()

        ' Captured before the grid is built because DxgPhoneLog_SelectedItemChanged writes the
        ' focused row's actionid into this same property while the grid loads.
        Dim PhoneActionID As String = oMainWindow.moCurrentAction.PhoneActionID

        ' This call is required by the designer.
        InitializeComponent()

        ' The search control needs the grid and this window before LoadGrid calls SetCurrentView
        ' or SetDefaultView on it.
        DxgPhoneLog_Search.oGrid = DxgPhoneLog
        DxgPhoneLog_Search.oOwner = Me

        ' Add any initialization after the InitializeComponent() call.
        LoadGrid()

        ' In VB an empty string also equals Nothing, so both skip the selection. Otherwise the
        ' string is converted to the Integer that SelectPhoneItem takes.
        If Not PhoneActionID = Nothing Then
            SelectPhoneItem(PhoneActionID)
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub
    ''' <summary>
    ''' Unregisters the window from the main window's non-modal list by its Name before it closes.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'kill the timers so they do not tick after we are closed. 
        oMainWindow.RemoveNonModalWindow(Me.Name)
        KillMyTimers(True)

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#Region "IDisposable Support"
    Dim disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are released here; the flag only marks the instance as disposed.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Rebuilds the grid from the database on every call. It also leaves no row selected, so
    ''' callers that need a row highlighted call SelectPhoneItem afterwards.
    ''' </summary>
    Public Sub LoadGrid()

        DxgPhoneLog.ItemsSource = Nothing

        SetBusy()

        Dim otbl As DataTable
        Dim oParams() As OleDbParameter = {}

        ' The statement takes no parameters, so the empty array is passed.
        otbl = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchPhoneLog"), oParams)
        DxgPhoneLog.ItemsSource = otbl

        For Each col As DevExpress.Xpf.Grid.GridColumn In DxgPhoneLog.Columns
            ' A failure on one column is swallowed so the remaining columns are still made
            ' unfocusable and renamed.
            Try
                col.AllowFocus = False
                col.Name = MakeFieldNameValid(col.FieldName)
            Catch
            End Try
        Next

        DxgPhoneLog.CurrentItem = Nothing
        DxgPhoneLog.CurrentColumn = DxgPhoneLog.Columns(0)
        DxgPhoneLog.CurrentColumn = Nothing

        DxgPhoneLog.SelectedItem = Nothing

        ' The flag is set only after the first view choice, so the default view is applied just
        ' once per application run.
        If bLoadedBefore Then
            DxgPhoneLog_Search.SetCurrentView()
        Else
            DxgPhoneLog_Search.SetDefaultView()
        End If
        bLoadedBefore = True
    End Sub

    ''' <summary>
    ''' Fills the StatusIcon and PriorityIcon unbound columns on read requests only, looking the row
    ''' up in the source DataTable by ListSourceRowIndex. Any exception is logged rather than
    ''' raised, so one bad row does not break grid rendering.
    ''' </summary>
    Private Sub GridControl_CustomUnboundColumnData(ByVal sender As Object, ByVal e As GridColumnDataEventArgs)


        '(1 - completed ,0 - in progress) icon
        Try
            SetBusy()
            If e.Column.FieldName = "StatusIcon" Or e.Column.FieldName = "PriorityIcon" Then
                If e.IsGetData Then
                    Dim dr As DataRow = Nothing
                    If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                        ' An empty table leaves the cell blank.
                        If CType(DxgPhoneLog.ItemsSource, DataTable).Rows.Count = 0 Then Exit Sub
                        dr = CType(IIf(IsNothing(CType(DxgPhoneLog.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), Nothing, CType(DxgPhoneLog.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), DataRow)
                        Dim field As String = e.Column.FieldName
                        Select Case field
                            Case "StatusIcon"
                                ' The first column of the source row is the status. Only a value
                                ' of 1 maps to an image, via "1" to Completed_Flag.png; any other
                                ' status leaves the cell empty.
                                If dr(0) = 1 Then
                                    If Not String.IsNullOrEmpty(dr(0)) Then
                                        Dim assetName = GetResourceName(dr(0))
                                        If Not String.IsNullOrEmpty(assetName) Then e.Value = Getimage(assetName)
                                    End If
                                End If

                            Case "PriorityIcon"
                                Dim s As String = ""
                                If Not String.IsNullOrEmpty(dr("priority")) Then
                                    s = dr("priority")
                                    ' "N" is treated like an empty priority. Only "H" and "L"
                                    ' produce an icon; every other value yields an empty resource
                                    ' name and no image.
                                    If s = "N" Then
                                        s = ""
                                    End If
                                End If
                                Dim assetName = GetResourceName(s)
                                If Not String.IsNullOrEmpty(assetName) Then e.Value = Getimage(assetName)

                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string for any code it does not know, which callers use to mean no icon.
    ''' </summary>
    Private Function GetResourceName(ByVal action As String) As String
        Dim ResourceName As String
        Select Case action
            Case "1"
                ResourceName = "Completed_Flag.png"
            Case "H"
                ResourceName = "HighPriority.png"
            Case "L"
                ResourceName = "Priority_Low.png"
            Case Else
                ResourceName = ""
        End Select
        Return ResourceName
    End Function
    Private Function Getimage(ByVal resourceName As String) As BitmapImage

        ' Pack URI to an image resource under Images/Tasks in the application, e.g.
        ' HighPriority.png.
        Dim imageUri = New Uri("pack://application:,,,/Images/Tasks/" & resourceName, UriKind.Absolute)
        Return New BitmapImage(imageUri)

    End Function

    Private Sub binsert_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles binsert.ItemClick

        ' "0" is passed as the action id when creating a new entry, as opposed to the focused
        ' row's actionid in the edit paths.
        Dim PL As New AddPhoneLogWindow("0") With {
                .Owner = Window.GetWindow(Me)
            }
        Dim PhoneLogDialogResult As Boolean? = PL.ShowDialog
        If PhoneLogDialogResult = True Then
            LoadGrid()
            Dim dsPhoneLogID As New DataTable
            Dim oParams() As OleDbParameter = {}
            ' Only the first cell of the first row is read. For example, a fetched value of 42
            ' selects the row whose actionid is 41.
            dsPhoneLogID = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("DFetchActioinID"), oParams)

            Dim ActionId As Integer = dsPhoneLogID.Rows(0)(0)
            SelectPhoneItem(ActionId - 1)
            Reload()
        End If

    End Sub

    ''' <summary>
    ''' Finds the first TasksMain and the first CaseDiaryPage among the main window's center
    ''' children. Visibility 0 is Visibility.Visible. A visible task page is reloaded in preference
    ''' to the case diary page, and at most one page is reloaded.
    ''' </summary>
    Public Sub Reload()
        Dim oTaskPage As TasksMain = Nothing
        Dim oCaseDiaryPage As CaseDiaryPage = Nothing
        For Each o As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oTaskPage Is Nothing Then oTaskPage = TryCast(o, TasksMain)
        Next
        For Each o As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oCaseDiaryPage Is Nothing Then oCaseDiaryPage = TryCast(o, CaseDiaryPage)
        Next
        Dim bTaskPageLoaded As Boolean = False
        Dim bCaseDiaryPageLoaded As Boolean = False
        If Not oTaskPage Is Nothing Then
            If oTaskPage.Visibility = 0 Then
                bTaskPageLoaded = True
            End If
        End If
        If Not oCaseDiaryPage Is Nothing Then
            If oCaseDiaryPage.Visibility = 0 Then bCaseDiaryPageLoaded = True
        End If
        If bTaskPageLoaded Then
            ' With a current matter, the task page's handler lookup or, in team view, its team
            ' lookup is copied into TasksMainLoadTasksSettings before reloading.
            If oMainWindow.moCurrentMatter IsNot Nothing Then
                If Not oTaskPage.IsTeamView Then
                    TasksMainLoadTasksSettings.TaskCurrentHandler = oTaskPage.dxlookupHandler.EditValue
                Else
                    TasksMainLoadTasksSettings.TaskCurrentTeam = oTaskPage.dxlookupTeam.EditValue
                End If
            End If
            oTaskPage.ReloadPage()
        ElseIf bCaseDiaryPageLoaded Then
            oCaseDiaryPage.ReloadPage()
        End If
    End Sub

    Private Sub bchange_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles bchange.ItemClick
        ' Read before the dialog opens because LoadGrid clears the selection, and the id is needed
        ' afterwards to reselect the edited row.
        Dim ActionId As Integer = DxgPhoneLog.GetFocusedRowCellValue("actionid")
        Dim PL As New AddPhoneLogWindow(DxgPhoneLog.GetFocusedRowCellValue("actionid")) With {
                .Owner = Window.GetWindow(Me)
            }
        Dim PhoneLogDialogResult As Boolean? = PL.ShowDialog
        If PhoneLogDialogResult = True Then
            LoadGrid()
            SelectPhoneItem(ActionId)
            Reload()
        End If
    End Sub

    Private Sub bdelete_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles bdelete.ItemClick

        Try
            Dim vButtons As New List(Of String)
            vButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            vButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' Continues only when ShowMessage returns 1, with Yes listed as the first button.
            Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("ConfirmDeletePhoneLog"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, vButtons, Nothing, 1)
            If nResult = 1 Then
                ' Shares are removed first. If that fails, the action itself is left undeleted and
                ' the user is told the operation cannot proceed.
                If Not FileSharingGlobals.DeleteActionShares(DxgPhoneLog.GetFocusedRowCellValue("actionid")) Then
                    Dim bvButtons As New List(Of String)
                    bvButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"),
                             ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, bvButtons, Nothing, 1)
                    Exit Sub
                End If
                ' DeleteAction reports success with the string "True". Any other returned string
                ' is shown to the user as the error text.
                Dim sRes As String = DiaryItem.DeleteAction(DxgPhoneLog.GetFocusedRowCellValue("actionid"))
                If Not sRes = "True" Then
                    Dim vvButtons As New List(Of String)
                    vvButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(m_oME, sRes, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Critical, vvButtons, Nothing, 1)
                Else
                    LoadGrid()
                    Reload()
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub DxgPhoneLog_SelectedItemChanged(ByVal sender As Object, ByVal e As SelectedItemChangedEventArgs) Handles DxgPhoneLog.SelectedItemChanged
        ' Keeps the shared current action in step with the grid, which is what the constructor
        ' reads to restore the selection next time.
        oMainWindow.moCurrentAction.PhoneActionID = DxgPhoneLog.GetFocusedRowCellValue("actionid")
    End Sub

    Private Sub bMinButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Me.WindowStyle = Windows.WindowStyle.None
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub DxgPhoneLog_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DxgPhoneLog.MouseDoubleClick
        ' Same flow as the change button, with the id captured before the dialog for reselection
        ' after LoadGrid.
        Dim ActionId As Integer = DxgPhoneLog.GetFocusedRowCellValue("actionid")
        Dim PL As New AddPhoneLogWindow(DxgPhoneLog.GetFocusedRowCellValue("actionid")) With {
                .Owner = Window.GetWindow(Me)
            }
        Dim PhoneLogDialogResult As Boolean? = PL.ShowDialog
        If PhoneLogDialogResult = True Then
            LoadGrid()
            SelectPhoneItem(ActionId)
            Reload()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the table is missing or empty, or when no row has the id. Rows with a null
    ''' actionid are skipped during the linear scan.
    ''' </summary>
    Public Sub SelectPhoneItem(ByVal nActionID As Integer)

        Dim otbl As DataTable = TryCast(DxgPhoneLog.ItemsSource, DataTable)
        If otbl IsNot Nothing AndAlso otbl.Rows IsNot Nothing AndAlso otbl.Rows.Count() <> 0 Then

            Dim i As Integer = 0
            Dim bFound As Boolean = False

            For i = 0 To ((otbl.Rows.Count()) - 1)
                Dim dr As DataRow = otbl.Rows(i)
                If Not IsDBNull(dr("actionid")) Then
                    If dr("actionid") = nActionID Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next i
            If bFound Then
                ' The list index is converted to a row handle because sorting or grouping in the
                ' grid can make the two differ.
                Dim nRowHandle As Integer = DxgPhoneLog.GetRowHandleByListIndex(i)

                ' Existing selections are removed one at a time so that only the matched row ends
                ' up selected.
                While DxgPhoneLog.SelectedItems.Count > 0
                    DxgPhoneLog.SelectedItems.Remove(DxgPhoneLog.SelectedItems(0))
                End While

                DxgPhoneLog.SelectItem(nRowHandle)
                DxgPhoneLog.View.Focus()
                ' The view is focused before the handle is set so that keyboard focus lands on the
                ' selected row.
                DxgPhoneLog.View.FocusedRowHandle = nRowHandle
            End If
        End If
    End Sub
End Class
