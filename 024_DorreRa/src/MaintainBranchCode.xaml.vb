' A window lists branch code records in a DevExpress grid and lets the user add, change or delete
' them. LoadGrid fills the grid from the shared database object using the stored
' "MaintainLoadMaster" statement. It first runs when the dialog host calls AfterLoad, and again
' after each accepted edit. Add, change and left double-click open BranchCodeDialog, then reload
' and refocus the edited code through SelectBranch. Delete asks for confirmation, runs the delete
' statement and removes the focused row locally instead of reloading.
Imports KHSkins
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input

Public Class BranchCodeWindow
	Implements IDialog

	Private _Cancelled As Boolean
	Public Property Cancelled As Boolean Implements IDialog.Cancelled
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

	''' <summary>
	''' The constructor loads nothing, so the grid stays empty until the host calls this.
	''' </summary>
	Private Sub AfterLoad() Implements IDialog.AfterLoad
		LoadGrid()
	End Sub

	Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
		' No timers to kill.
	End Sub

	Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		KillMyTimers(True)
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

	Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
		Try
			' An empty code opens the dialog for a new entry. The new code is then read through
			' the BranchCodeDialog class name, not through dlg.
			Dim dlg As New BranchCodeDialog("") With {.Owner = Window.GetWindow(Me)}
			' ShowDialog returns a nullable Boolean, so both Nothing and False skip the reload.
			If dlg.ShowDialog() Then
				LoadGrid()
				SelectBranch(BranchCodeDialog.Category_Code)
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
		Try
			' This guard keeps an empty grid from reaching GetFocusedRowCellValue, which would
			' have no row to read.
			If branchGrid.VisibleRowCount = 0 Then Exit Sub
			Dim strCode As String = branchGrid.GetFocusedRowCellValue("Branch Code").ToString.Trim
			Dim dlg As New BranchCodeDialog(strCode) With {.Owner = Window.GetWindow(Me)}
			If dlg.ShowDialog() Then
				LoadGrid()
				SelectBranch(strCode)
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub


	Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
		Try
			If branchGrid.VisibleRowCount = 0 Then Exit Sub
			Dim cButtons As New List(Of String)()
			cButtons.Add(KHSkin.GetResourceString("YesButton"))
			cButtons.Add(KHSkin.GetResourceString("NoButton"))
			' The handler treats a result of 1 as Yes, the first button added to cButtons; any
			' other result leaves the data untouched.
			Dim buttonPressed As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"),
													   ResCode.GetResourceString("AboutToDeleteHeader"),
													   MessageDialog.IconType.Question, cButtons, Nothing, 2)

			If buttonPressed = 1 Then
				Dim params() As OleDbParameter = New OleDbParameter() _
									  {New OleDbParameter("@mastername", "Branch Code"),
									   New OleDbParameter("@code", branchGrid.GetFocusedRowCellValue("Branch Code").ToString.Trim)}
				' The code is trimmed here for the same reason as in SelectBranch: padded stored
				' values must match.
				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), params, True)
				' If the delete statement throws, the catch skips this step, so the row stays
				' visible. On success, the row is dropped without another query.
				BranchTableView.DeleteRow(BranchTableView.FocusedRowHandle)
				branchGrid.RefreshData()
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
		btn_insert_Click(sender, e)
	End Sub

	Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
		btn_change_Click(sender, e)
	End Sub

	Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
		btn_delete_Click(sender, e)
	End Sub


	Private Sub BranchTableView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles BranchTableView.RowDoubleClick
		Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

		If e.ChangedButton = MouseButton.Left Then
			Try
				' TryCast yields Nothing for a non-table hit, and then no dialog opens.
				hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
			Catch
			End Try

			If hi IsNot Nothing Then
				Try
					If branchGrid.VisibleRowCount = 0 Then Exit Sub
					' The dialog edits the focused row, which matches the change button's
					' behaviour.
					Dim strCode As String = branchGrid.GetFocusedRowCellValue("Branch Code").ToString.Trim
					Dim dlg As New BranchCodeDialog(strCode) With {.Owner = Window.GetWindow(Me)}
					If dlg.ShowDialog() Then
						LoadGrid()
						SelectBranch(strCode)
					End If
				Catch ex As Exception
					Application.LogHandledError(ex)
				End Try
			End If
		End If
	End Sub

	Private Sub MaintainBranchCode_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
		If e.Key = Key.Escape Then
			Me.Close()
		End If
	End Sub

	Private Sub LoadGrid()
		Try
			Dim params() As OleDbParameter = New OleDbParameter() _
									{New OleDbParameter("@mastername", "Branch Code"),
									 New OleDbParameter("@retired", "")
									}
			' The returned table becomes the grid source directly. On failure, the error is logged
			' and the previous source stays.
			branchGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), params)
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	''' <summary>
	''' SelectBranch walks visible indexes, maps each one to a row handle, skips group rows and
	''' compares trimmed codes. For example, with rows "A" and "B " and nBranchID "B", the match is
	''' at visible index 1. If nothing matches, the selection is left unchanged, and any errors are
	''' swallowed.
	''' </summary>
	Public Sub SelectBranch(nBranchID As String)
		Try
			If branchGrid.ItemsSource Is Nothing Then Exit Sub
			If branchGrid.VisibleRowCount = 0 Then Exit Sub

			Dim x As Integer = 0
			Dim found As Boolean = False
			Dim nHandle As Integer = 0
			For x = 0 To branchGrid.VisibleRowCount - 1
				nHandle = branchGrid.GetRowHandleByVisibleIndex(x)
				If Not branchGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(branchGrid.GetCellValue(nHandle, "Branch Code")).Trim = nBranchID.Trim Then
					found = True
					Exit For
				End If
			Next
			If found Then
				' Removing index 0 repeatedly empties the selection before the single matched row
				' is selected.
				While branchGrid.SelectedItems.Count > 0
					branchGrid.SelectedItems.Remove(branchGrid.SelectedItems(0))
				End While
				branchGrid.SelectItem(nHandle)
				branchGrid.View.Focus()
				' Setting the focused row handle after focusing the view makes the match the
				' target of later change and delete actions.
				branchGrid.View.FocusedRowHandle = nHandle
			End If
		Catch ex As Exception
		End Try
	End Sub

End Class
