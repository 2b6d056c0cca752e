' Shows the briefs stored for the current matter in a grid and lets the user open, regenerate,
' create, delete, finalise, reopen or edit the properties of one. The constructor reads the brief
' DataSet into oBriefs, and AfterLoad turns it into BriefInfo rows for the grid. Handlers that
' change the database re-read the list and rebind the grid, and some also restore the previous row
' selection. Handlers that end the dialog set SelectedBrief and the NewBrief, BriefOpen,
' Regenerate and Cancelled flags, then call Close, so the caller reads the outcome from those
' properties after the window closes.
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports System.Windows
Imports KHNetworkSecurity
Imports System.IO

Public Class BriefSelectionDialog
    Inherits Window
    Implements System.IDisposable, IDialog

    ''' <summary>
    ''' Current brief DataSet, replaced by each refresh after a delete, finalise, reopen or
    ''' properties edit, and released in Dispose(disposing).
    ''' </summary>
    Private Property oBriefs As DataSet
    ''' <summary>
    ''' Outcome flags for the caller. Each closing handler sets its own combination; for example,
    ''' double-clicking a row sets BriefOpen and clears NewBrief and Cancelled.
    ''' </summary>
    Public Property NewBrief As Boolean
    Public Property Regenerate As Boolean
    Public Property BriefOpen As Boolean
    ''' <summary>
    ''' Several handlers declare a local variable with this same name, which hides the property, so
    ''' assignments in those handlers do not change the returned brief.
    ''' </summary>
    Public Property SelectedBrief As BriefInfo
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Makes the cleanup in Dispose(disposing) run at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
#Region "Dialog Framework"

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Runs after the window has loaded and binds the grid from the DataSet read in the
    ''' constructor, so the database is not queried again here.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad

        gDialog.FormSubHeaderCaption.Text = ResCode.GetResourceString("RightClickForOptions")
        gBriefs.ItemsSource = LoadBriefList(oBriefs)
        gBriefsView.AutoWidth = True

    End Sub

    ''' <summary>
    ''' Returns Nothing if the query throws, returns no tables, or returns an empty first table, so
    ''' Nothing always means "no briefs to show". Empty sets are disposed before Nothing is
    ''' returned.
    ''' </summary>
    Public Overloads Shared Function ReadBriefList() As DataSet

        Dim oMainTables As DataSet

        Try
            ' The matter comes from the main window's current matter, so this dialog only ever
            ' lists that matter's briefs.
            oMainTables = BriefInfo.ListBriefs(Globals.oMainWindow.moCurrentMatter.MatterCode)
        Catch
            Return Nothing
        End Try

        If oMainTables Is Nothing Then Return Nothing
        If oMainTables.Tables.Count = 0 Then
            oMainTables.Dispose()
            oMainTables = Nothing
            Return Nothing
        End If
        If oMainTables.Tables(0).Rows.Count = 0 Then
            oMainTables.Dispose()
            oMainTables = Nothing
            Return Nothing
        End If

        Return oMainTables

    End Function

    ''' <summary>
    ''' Converts a brief DataSet into the grid's BriefInfo rows. Any exception is swallowed and
    ''' gives Nothing, which leaves the grid empty instead of failing.
    ''' </summary>
    Public Overloads Shared Function LoadBriefList(ByVal oMBriefs As DataSet) As List(Of BriefInfo)

        Dim oBriefList As List(Of BriefInfo)

        Try
            oBriefList = BriefInfo.GetBriefs(oMBriefs)
        Catch
            Return Nothing
        End Try

        Return oBriefList

    End Function

#End Region

    Public Sub New()
        InitializeComponent()
        ' All outcome flags start False, so a close by the window's own X button reports no action
        ' and no cancel.
        NewBrief = False
        Regenerate = False
        BriefOpen = False
        Cancelled = False
        'if no briefs for this matter then jump straight to creation of new one
        oBriefs = ReadBriefList()
        ' The caller can check NewBrief before showing the dialog; a True value here means the
        ' matter has no briefs to choose from.
        If oBriefs Is Nothing Then NewBrief = True
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

        '      Application code executing on a timer continues after an 'X' close, so if a dialog
        '      that doesn't require that application code to continue uses timers, use this sub
        '      to stop them from operating. Call it from Window_Closing.

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Runs on every close path, including the Close calls made by the action handlers.
        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    'IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls do nothing. The flag is set even when disposing is False, so a later
        ' Dispose(True) would not release oBriefs.
        If Not Me.disposedValue Then
            If disposing Then

                If Not oBriefs Is Nothing Then
                    Try
                        ' Any error while releasing the DataSet is ignored so that disposal always
                        ' completes.
                        oBriefs.Dispose()
                    Catch

                    End Try
                    oBriefs = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that no finalization is needed for this object once it has been
        ' disposed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the menu on every opening. All items are hidden first, then shown according to the
    ''' selected row's Finalised state: a finalised brief offers Reopen, and an open brief offers
    ''' Finalise and Regenerate.
    ''' </summary>
    Private Sub gBriefs_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gBriefs.ContextMenuOpening

        Dim SelectedBrief As BriefInfo = Nothing

        cmDelete.Visibility = Windows.Visibility.Collapsed
        cmOpen.Visibility = Windows.Visibility.Collapsed
        cmProperties.Visibility = Windows.Visibility.Collapsed
        cmFinalise.Visibility = Windows.Visibility.Collapsed
        cmReopen.Visibility = Windows.Visibility.Collapsed
        cmRegenerate.Visibility = Windows.Visibility.Collapsed

        Try
            ' A failed cast is swallowed and leaves the local variable as Nothing, so only the
            ' always-available items stay hidden.
            SelectedBrief = CType(gBriefs.SelectedItem, BriefInfo)
        Catch

        End Try

        If SelectedBrief Is Nothing Then
        Else
            cmDelete.Visibility = Windows.Visibility.Visible
            cmOpen.Visibility = Windows.Visibility.Visible
            cmProperties.Visibility = Windows.Visibility.Visible
            If SelectedBrief.Finalised Then
                cmReopen.Visibility = Windows.Visibility.Visible
            Else
                cmFinalise.Visibility = Windows.Visibility.Visible
                cmRegenerate.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the row that was double-clicked and closes the dialog with BriefOpen set.
    ''' </summary>
    Private Sub gBriefs_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gBriefs.MouseDoubleClick

        Dim cDataControl As DataControlBase
        Dim oBrief As BriefInfo

        If Not e.ChangedButton = MouseButton.Left Then Exit Sub
        ' Double-clicks on borders, scroll repeat buttons, rectangles and grid panels are ignored,
        ' so clicks on the scrollbar or on empty areas do not open a brief.
        If TypeOf e.OriginalSource Is Border Then Exit Sub
        If TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.RepeatButton Then Exit Sub
        If TypeOf e.OriginalSource Is System.Windows.Shapes.Rectangle Then Exit Sub
        If TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then Exit Sub

        cDataControl = TryCast(e.Source, GridControl)
        If cDataControl Is Nothing Then Exit Sub
        ' Uses the grid's current (focused) item, not SelectedItems.
        oBrief = TryCast(cDataControl.CurrentItem, BriefInfo)
        If oBrief Is Nothing Then Exit Sub

        SelectedBrief = oBrief
        BriefOpen = True
        Cancelled = False
        NewBrief = False
        Close()

    End Sub

    Private Sub gBriefs_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles gBriefs.PreviewMouseDown

    End Sub

    ''' <summary>
    ''' Closes the dialog with NewBrief set and no selected brief.
    ''' </summary>
    Private Sub cmNew_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmNew.Click

        NewBrief = True
        Cancelled = False
        SelectedBrief = Nothing
        Close()

    End Sub

    Private Sub cmOpen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmOpen.Click

        ' Needs exactly one selected row. Cancelled is not changed here, so it keeps its earlier
        ' value, which starts as False.
        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub
        SelectedBrief = gBriefs.SelectedItems(0)
        BriefOpen = True
        Close()

    End Sub

    ''' <summary>
    ''' Requests regeneration of the one selected brief. Cancelled and the other flags are not reset
    ''' here.
    ''' </summary>
    Private Sub cmRegenerate_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmRegenerate.Click

        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub
        SelectedBrief = gBriefs.SelectedItems(0)
        Regenerate = True
        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        Cancelled = True
        SelectedBrief = Nothing
        Close()

    End Sub

    ''' <summary>
    ''' After a Yes/No confirmation, deletes the selected brief and its linked diary action, if it
    ''' has one, then refreshes the list.
    ''' </summary>
    Private Sub cmDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmDelete.Click

        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub
        SelectedBrief = gBriefs.SelectedItems(0)

        Dim lButtons As New List(Of String)
        lButtons.Add(KHSkin.GetResourceString("YesButton"))
        lButtons.Add(KHSkin.GetResourceString("NoButton"))
        Dim nButton As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                       ResCode.GetResourceString("DeleteBrief"),
                       ResCode.GetResourceString("DeleteBriefHeader"),
                       MessageDialog.IconType.Exclamation,
                       lButtons,
                       Nothing,
                       2)
        ' The return value is the 1-based index of the clicked button, so 2 is No. A value of 0 is
        ' also treated as not confirmed.
        If nButton = 0 Or nButton = 2 Then
            Exit Sub
        End If

        ' A non-zero ActionID means a diary action is linked to the brief. That action is deleted
        ' first, and the brief is kept if the action cannot be deleted.
        If SelectedBrief.ActionID <> 0 Then

            Dim sResult As String = String.Empty
            sResult = DiaryItem.DeleteAction(SelectedBrief.ActionID)
            ' DeleteAction returns the string "True" on success and an error message otherwise.
            ' This specific message gets an explanation prefixed to it.
            If sResult = "You cannot delete ANY Complete Action" Then
                sResult = "This Brief was saved to the Diary as a Completed Action" & vbNewLine _
                    & vbNewLine & sResult
            End If
            If Not sResult = "True" Then
                Dim lButtonCtCDeleteErrorBriefAction As New List(Of String)
                lButtonCtCDeleteErrorBriefAction.Add(KHSkin.GetResourceString("OkButton"))
                lButtonCtCDeleteErrorBriefAction.Add(ResCode.GetResourceString("GoToCaseDiary", Globals.CaseLabel))
                Dim DeleteErrorBriefAction As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                                                                            sResult,
                                                                            ResCode.GetResourceString("DeleteErrorBriefAction", Globals.CaseLabel),
                                                                            MessageDialog.IconType.Critical,
                                                                            lButtonCtCDeleteErrorBriefAction,
                                                                            Nothing,
                                                                            1)
                ' Button 2 is the "go to case diary" choice. Any existing main-window timer is
                ' stopped and dropped, so only the new 500 ms WinForms timer runs, and it carries
                ' the diary ID to go to with a zero track reference.
                If DeleteErrorBriefAction = 2 Then
                    With Globals.oMainWindow
                        If .dtGoToCase IsNot Nothing Then
                            .dtGoToCase.Stop()
                            .dtGoToCase.Enabled = False
                            .dtGoToCase = Nothing
                        End If
                        .mnGoToDiaryID = SelectedBrief.ActionID
                        .mnGoToTrackReference = 0
                        .dtGoToCase = New Forms.Timer
                        .dtGoToCase.Interval = 500
                        .dtGoToCase.Enabled = True
                    End With
                End If
                ' Window.GetWindow(Me) is this dialog itself, so it closes without changing any
                ' outcome flag, and the brief row is not deleted.
                Window.GetWindow(Me).Close()
                Exit Sub
            End If

        End If

        ' If the stored procedure reports fewer than one affected row, nothing changes and the
        ' dialog stays open.
        If DBCode.ExecuteNonQueryStayConnected("DeleteBrief", SelectedBrief.ID.ToString) < 1 Then

        Else
            oBriefs = ReadBriefList()
            ' Deleting the last brief leaves nothing to choose, so the dialog closes as cancelled.
            If oBriefs Is Nothing Then
                Cancelled = True
                SelectedBrief = Nothing
                Close()
                Exit Sub
            End If
            gBriefs.ItemsSource = LoadBriefList(oBriefs)
            gBriefsView.AutoWidth = True
        End If
    End Sub

    ''' <summary>
    ''' Accepts the one selected brief as "open", clearing Cancelled and Regenerate.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub
        SelectedBrief = gBriefs.SelectedItems(0)
        Cancelled = False
        BriefOpen = True
        Regenerate = False
        Close()

    End Sub

    ''' <summary>
    ''' Locks an unfinalised brief, but only if its document file exists. The file check ignores the
    ''' extension.
    ''' </summary>
    Private Sub cmFinalise_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmFinalise.Click

        Dim SelectedBrief As BriefInfo
        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub

        Dim sPath As String
        Dim sSearch As String

        Dim iRowHandle As Integer

        Try
            SelectedBrief = CType(gBriefs.SelectedItem, BriefInfo)
        Catch oex As Exception
            Exit Sub
        End Try
        iRowHandle = gBriefs.GetSelectedRowHandles()(0)

        If SelectedBrief.Finalised = False Then
            sPath = (SelectedBrief.Location)
            ' For example, a Location of C:\Briefs\B12.docx gives the pattern "B12.*" and the
            ' folder C:\Briefs, so a file B12 with any extension passes the check.
            sSearch = sPath.Substring(sPath.LastIndexOf("\") + 1)
            sSearch = sSearch.Substring(0, sSearch.LastIndexOf(".")) + ".*"
            sPath = sPath.Substring(0, sPath.LastIndexOf("\"))

            ' Only the top folder is searched. If no matching file exists, the user is told the
            ' brief cannot be finalised and nothing is changed.
            If NetworkSecurity.DirectoryGetFiles(sPath, sSearch, SearchOption.TopDirectoryOnly).Count = 0 Then
                'prevent finalisation of brief if there is incomplete selection or document is missing
                Dim lButtonsAbort As New List(Of String)
                lButtonsAbort.Add(KHSkin.GetResourceString("OkButton"))
                Dim nButtonAbort As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                               ResCode.GetResourceString("CannotFinaliseIncompleteBrief"),
                               ResCode.GetResourceString("CannotFinaliseIncompleteBriefHeader"),
                               MessageDialog.IconType.Exclamation,
                               lButtonsAbort,
                               Nothing,
                               1)
                If nButtonAbort Then
                    Exit Sub
                End If
            Else
                Dim lButtons As New List(Of String)
                lButtons.Add(KHSkin.GetResourceString("YesButton"))
                lButtons.Add(KHSkin.GetResourceString("NoButton"))
                Dim nButton As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                               ResCode.GetResourceString("AboutToFinaliseBrief"),
                               ResCode.GetResourceString("AboutToFinaliseBriefHeader"),
                               MessageDialog.IconType.Question,
                               lButtons,
                               Nothing,
                               2)

                ' Same button numbering as the delete confirmation: 2 is No, and 0 is treated as
                ' not confirmed.
                If nButton = 0 Or nButton = 2 Then
                    Exit Sub
                End If

                ' The same ToggleBriefLock procedure is used by Reopen, so one call switches the
                ' lock state in either direction.
                If DBCode.ExecuteNonQueryStayConnected("ToggleBriefLock", SelectedBrief.ID.ToString) < 1 Then
                Else
                    oBriefs = ReadBriefList()
                    If Not oBriefs Is Nothing Then
                        gBriefs.ItemsSource = LoadBriefList(oBriefs)
                        gBriefsView.AutoWidth = True
                    End If

                    ' The row handle was captured before the grid was rebound. Selecting and
                    ' focusing it again keeps the highlight on the same grid position after the
                    ' refresh.
                    gBriefs.SelectItem(iRowHandle)
                    CType(gBriefs.View, DevExpress.Xpf.Grid.TableView).Focus()
                    gBriefs.View.FocusedRowHandle = iRowHandle
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits the selected brief in a modal properties dialog owned by this window. The list is
    ''' refreshed only if that dialog was not cancelled, and it is disposed on both paths.
    ''' </summary>
    Private Sub cmProperties_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmProperties.Click

        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub

        Dim iRowHandle As Integer

        ' The handle is captured before the dialog is shown, so the same grid position can be
        ' selected again after the rebind.
        iRowHandle = gBriefs.GetSelectedRowHandles()(0)
        Dim SelectedBrief As BriefInfo = gBriefs.SelectedItems(0)

        Dim dg As New BriefPropertiesDialog
        dg.oBrf = SelectedBrief
        dg.Owner = Window.GetWindow(Me)
        dg.ShowDialog()
        If Not dg.Cancelled Then
            dg.Dispose()
            dg = Nothing

            oBriefs = ReadBriefList()
            If Not oBriefs Is Nothing Then
                gBriefs.ItemsSource = LoadBriefList(oBriefs)
                gBriefsView.AutoWidth = True
            End If

            gBriefs.SelectItem(iRowHandle)
            CType(gBriefs.View, DevExpress.Xpf.Grid.TableView).Focus()
            gBriefs.View.FocusedRowHandle = iRowHandle
        Else
            dg.Dispose()
            dg = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Unlocks a finalised brief after a Yes/No confirmation, then refreshes the list and restores
    ''' the selection, as Finalise does.
    ''' </summary>
    Private Sub cmReopen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmReopen.Click

        Dim SelectedBrief As BriefInfo
        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub

        Dim iRowHandle As Integer

        Try
            SelectedBrief = CType(gBriefs.SelectedItem, BriefInfo)
        Catch oex As Exception
            Exit Sub
        End Try
        iRowHandle = gBriefs.GetSelectedRowHandles()(0)

        If SelectedBrief.Finalised Then
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("YesButton"))
            lButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim nButton As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                           ResCode.GetResourceString("ReopenFinalisedBrief"),
                           ResCode.GetResourceString("ReopenFinalisedBriefHeader"),
                           MessageDialog.IconType.Question,
                           lButtons,
                           Nothing,
                           2)
            If nButton = 0 Or nButton = 2 Then
                Exit Sub
            End If

            ' Toggles the same lock that Finalise sets. If fewer than one row is affected, the
            ' grid is left as it was.
            If DBCode.ExecuteNonQueryStayConnected("ToggleBriefLock", SelectedBrief.ID.ToString) < 1 Then
            Else
                oBriefs = ReadBriefList()
                If Not oBriefs Is Nothing Then
                    gBriefs.ItemsSource = LoadBriefList(oBriefs)
                    gBriefsView.AutoWidth = True
                End If

                gBriefs.SelectItem(iRowHandle)
                CType(gBriefs.View, DevExpress.Xpf.Grid.TableView).Focus()
                gBriefs.View.FocusedRowHandle = iRowHandle
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same as the context menu's New item: closes with NewBrief set and no brief
    ''' selected.
    ''' </summary>
    Private Sub dpNewBrief_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles dpNewBrief.Click

        NewBrief = True
        Cancelled = False
        SelectedBrief = Nothing
        Close()

    End Sub

    ''' <summary>
    ''' Applies the same visibility rules as the context-menu handler, and also shows the open
    ''' button whenever a row is selected.
    ''' </summary>
    Private Sub gBriefs_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gBriefs.SelectionChanged

        Dim SelectedBrief As BriefInfo = Nothing

        cmDelete.Visibility = Windows.Visibility.Collapsed
        cmOpen.Visibility = Windows.Visibility.Collapsed
        cmProperties.Visibility = Windows.Visibility.Collapsed
        cmFinalise.Visibility = Windows.Visibility.Collapsed
        cmReopen.Visibility = Windows.Visibility.Collapsed
        cmRegenerate.Visibility = Windows.Visibility.Collapsed
        dpOpenBrief.Visibility = Windows.Visibility.Collapsed

        Try
            SelectedBrief = CType(gBriefs.SelectedItem, BriefInfo)
        Catch

        End Try

        If SelectedBrief Is Nothing Then
        Else
            cmDelete.Visibility = Windows.Visibility.Visible
            cmOpen.Visibility = Windows.Visibility.Visible
            cmProperties.Visibility = Windows.Visibility.Visible
            If SelectedBrief.Finalised Then
                cmReopen.Visibility = Windows.Visibility.Visible
            Else
                cmFinalise.Visibility = Windows.Visibility.Visible
                cmRegenerate.Visibility = Windows.Visibility.Visible
            End If
            dpOpenBrief.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Opens the one selected brief and, like the menu's Open, leaves Cancelled unchanged.
    ''' </summary>
    Private Sub dpOpenBrief_Click(sender As Object, e As RoutedEventArgs) Handles dpOpenBrief.Click

        If gBriefs.SelectedItems.Count <> 1 Then Exit Sub
        SelectedBrief = gBriefs.SelectedItems(0)
        BriefOpen = True
        Close()

    End Sub

    Private Sub DocManagerSelectBrief_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        ' Escape closes the dialog as cancelled with no selected brief, just like the Cancel
        ' button.
        If e.Key = Key.Escape Then
            Cancelled = True
            SelectedBrief = Nothing
            Me.Close()
        End If

    End Sub

End Class
