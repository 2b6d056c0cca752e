' Lists the estimated fee records of the matter open in the main window in a grid and lets the
' user add, change or delete them. LoadGrid runs the FetchMattersEstimatedFee statement with the
' current matter code and binds the resulting DataTable to the grid. Every path that changes data
' reloads the grid afterwards. Add and change both open AddMatterEstimatedFeesDialog, and a change
' then reselects the edited row by its ID through SelectItem. Deletes ask for confirmation and run
' DeleteMattersEstimatedFee with the focused row's ID.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MatterEstimatedFeesDialog
    Inherits Window
    Implements IDialog



#Region "Form overrides and declarations"

    ''' <summary>
    ''' Backing field for Cancelled; nothing in this class sets it.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub


#End Region

    ''' <summary>
    ''' The grid is filled here, through the dialog interface's load hook, rather than in the
    ''' constructor.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        Call LoadGrid()

    End Sub

    Public Sub New()

        InitializeComponent()


        ' When fee types are in use the window title is replaced; otherwise the title set in
        ' markup stays.
        If Globals.UseFeeTypes = True Then
            Me.Title = "Fee Amounts"
        End If


    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' The DataTable replaces the whole ItemsSource, so callers that edit a row call SelectItem
    ''' afterwards to put focus back on it. On an error the exception is logged and the grid keeps
    ''' whatever source it already had.
    ''' </summary>
    Private Sub LoadGrid()

        Try

            Dim moParam(0) As OleDbParameter

            ' Only one matter is shown: the one current in the main window when the grid loads.
            moParam(0) = New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)
            Dim moAdapter As DataTable = Nothing
            moAdapter = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchMattersEstimatedFee"), moParam)
            Me.gvEstimatedFees.ItemsSource = moAdapter

        Catch ex As System.Exception

            Application.LogHandledError(ex)

        End Try

    End Sub

    Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click

        ' No row is passed here, unlike the change handlers, which pass the focused DataRowView.
        Dim oEdit As New AddMatterEstimatedFeesDialog(Nothing)

        oEdit.Owner = Window.GetWindow(Me)

        ' The grid is reloaded only when ShowDialog returns True.
        If oEdit.ShowDialog() Then

            Call LoadGrid()

        End If

    End Sub

    ''' <summary>
    ''' Context menu counterpart of btn_insert_Click, with the same steps.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick

        Dim oEdit As New AddMatterEstimatedFeesDialog(Nothing)

        oEdit.Owner = Window.GetWindow(Me)

        If oEdit.ShowDialog() Then

            Call LoadGrid()

        End If

    End Sub

    Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click

        Try

            ' With no rows there is no focused row to edit.
            If Me.gvEstimatedFees.VisibleRowCount = 0 Then
                Return
            End If

            ' The ID is kept before the dialog opens so that, after LoadGrid rebinds the data,
            ' SelectItem can find the same record again.
            Dim wCreatedDate = Me.gvEstimatedFees.GetFocusedRowCellValue("ID")

            Dim oEdit As New AddMatterEstimatedFeesDialog(CType(Me.gvEstimatedFees.GetFocusedRow(), DataRowView))

            oEdit.Owner = Window.GetWindow(Me)

            If oEdit.ShowDialog() Then

                Call LoadGrid()
                Call SelectItem(wCreatedDate)

            End If

        Catch ex As Exception

        End Try


    End Sub

    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click

        Try

            If Me.gvEstimatedFees.VisibleRowCount = 0 Then
                Return
            End If

            ' Zero stands for an ID that is missing or cannot be converted, and it stops the
            ' delete.
            Dim nRecordID As Integer = 0

            Try

                ' Conversion errors are ignored so that nRecordID stays 0.
                nRecordID = CInt(Me.gvEstimatedFees.GetFocusedRowCellValue("ID"))

            Catch
            End Try


            If nRecordID = 0 Then
                Return
            End If

            Dim wButtons As New List(Of String)
            wButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            wButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' Yes is first and No second in the button list; a result of 2 ends the handler
            ' without deleting.
            Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, wButtons, Nothing, 2)

            If nResult = 2 Then Return

            Dim parmDoc(0) As OleDb.OleDbParameter

            parmDoc(0) = New System.Data.OleDb.OleDbParameter("@RecordID", OleDbType.Integer)
            parmDoc(0).Value = nRecordID

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMattersEstimatedFee"), parmDoc, True)

        Catch ex As Exception

            ' A failed delete is logged and its message is shown, and execution still falls
            ' through to the reload.
            Application.LogHandledError(ex)
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, Me.Title, MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)

        End Try

        ' This is reached after a delete attempt whether it succeeded or failed; the early Returns
        ' above leave the grid untouched.
        Call LoadGrid()

    End Sub

    ''' <summary>
    ''' Same steps as btn_change_Click but without the empty-grid check; any exception is discarded
    ''' without logging.
    ''' </summary>
    Private Sub gvChangeMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Try


            Dim wCreatedDate = Me.gvEstimatedFees.GetFocusedRowCellValue("ID")

            Dim oEdit As New AddMatterEstimatedFeesDialog(CType(Me.gvEstimatedFees.GetFocusedRow(), DataRowView))

            oEdit.Owner = Window.GetWindow(Me)

            If oEdit.ShowDialog() Then

                Call LoadGrid()
                Call SelectItem(wCreatedDate)

            End If

        Catch ex As Exception

        End Try


    End Sub

    Private Sub MaintainMatterEstimatedFees_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub gvEstimatedFees_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gvEstimatedFees.MouseDoubleClick
        Try

            ' Here the guard is on selected rows rather than visible rows, but the dialog still
            ' opens on the focused row.
            If Me.gvEstimatedFees.SelectedItems.Count = 0 Then
                Return
            End If

            Dim wRecordID = Me.gvEstimatedFees.GetFocusedRowCellValue("ID")

            Dim oEdit As New AddMatterEstimatedFeesDialog(CType(Me.gvEstimatedFees.GetFocusedRow(), DataRowView))

            oEdit.Owner = Window.GetWindow(Me)

            If oEdit.ShowDialog() Then

                Call LoadGrid()
                Call SelectItem(wRecordID)

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects and focuses the first non-group row whose ID cell equals nRecordID, scanning visible
    ''' rows in display order. For example, with visible rows of IDs 5, 9 and 12 and nRecordID "9",
    ''' the loop stops at visible index 1, and that row's handle is selected and focused. If nothing
    ''' matches, or the grid is empty or unbound, the current selection is left as it is, and
    ''' exceptions are discarded.
    ''' </summary>
    Public Sub SelectItem(nRecordID As String)
        Try


            If Me.gvEstimatedFees.ItemsSource Is Nothing Then
                Return
            End If

            If Me.gvEstimatedFees.VisibleRowCount = 0 Then
                Return
            End If

            Dim nRowIndex As Integer
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0

            nRowIndex = 0
            For nRowIndex = 0 To Me.gvEstimatedFees.VisibleRowCount - 1
                ' The cell value is compared with a String ID. The visible index is turned into a
                ' row handle, which is then used both to select the row and as the focused row.
                nHandle = Me.gvEstimatedFees.GetRowHandleByVisibleIndex(nRowIndex)
                If Not Me.gvEstimatedFees.IsGroupRowHandle(nHandle) AndAlso Me.gvEstimatedFees.GetCellValue(nHandle, "ID") = nRecordID Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound = True Then
                ' The existing selection is cleared one item at a time, always removing the first,
                ' so that only the found row is selected afterwards.
                While Me.gvEstimatedFees.SelectedItems.Count > 0
                    Me.gvEstimatedFees.SelectedItems.Remove(Me.gvEstimatedFees.SelectedItems(0))
                End While
                Me.gvEstimatedFees.ForceCursor = True
                Me.gvEstimatedFees.SelectItem(nHandle)
                ' The view gets keyboard focus before the focused row handle is set.
                Me.gvEstimatedFees.View.Focus()
                Me.gvEstimatedFees.View.FocusedRowHandle = nHandle
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Context menu counterpart of btn_delete_Click, with the same confirmation, delete and reload
    ''' steps.
    ''' </summary>
    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Try

            If Me.gvEstimatedFees.VisibleRowCount = 0 Then
                Return
            End If

            Dim nRecordID As Integer = 0

            Try

                nRecordID = CInt(Me.gvEstimatedFees.GetFocusedRowCellValue("ID"))

            Catch
            End Try


            If nRecordID = 0 Then
                Return
            End If

            Dim wButtons As New List(Of String)
            wButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            wButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, wButtons, Nothing, 2)

            If nResult = 2 Then Return

            Dim parmDoc(0) As OleDb.OleDbParameter

            parmDoc(0) = New System.Data.OleDb.OleDbParameter("@RecordID", OleDbType.Integer)
            parmDoc(0).Value = nRecordID

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMattersEstimatedFee"), parmDoc, True)

        Catch ex As Exception

            Application.LogHandledError(ex)
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, Me.Title, MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)

        End Try

        Call LoadGrid()

    End Sub
End Class
