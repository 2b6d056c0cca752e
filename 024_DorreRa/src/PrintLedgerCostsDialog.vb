' Lists the print-ledger cost records for the "system" location in a grid and lets the user add,
' change or delete them from buttons, context-menu items or a left double-click on a row. Adding
' and editing open a modal MaintenanceEntryWindow; when it returns True, the grid is reloaded and
' the affected record is reselected by RecordID. Deleting asks for confirmation first, then
' removes the record and reloads the grid. The constructor does not fill the grid; it is first
' filled when AfterLoad is called through IDialog.
Option Explicit On

Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Windows.Markup
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.LayoutControl

Public Class PrintLedgerCostsDialog
	Inherits Window
	Implements IDialog

	Private _Cancelled As Boolean
	Public Property Cancelled As Boolean Implements IDialog.Cancelled
		Set(value As Boolean)
			Me._Cancelled = value
		End Set
		Get
			Return Me._Cancelled
		End Get
	End Property

	Public Sub HandleCancel() Implements IDialog.HandleCancel

	End Sub

	Public Sub HandleAccepted() Implements IDialog.HandleAccepted

	End Sub

	''' <summary>
	''' This is the only place the grid is first filled, so the window shows no rows until a caller
	''' invokes AfterLoad.
	''' </summary>
	Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
		Call LoadGrid()
	End Sub

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

	End Sub

	Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

		Call KillMyTimers(True)
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState

	End Sub

	Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
		Try
			' An empty first argument marks a new entry, where EditPrintLedgerCosts passes the
			' existing record ID.
			Dim oDlg = New MaintenanceEntryWindow("", "PrintLedgerCosts", "", "system", "", "", -1, 0, 0, 0)
			oDlg.Owner = Window.GetWindow(Me)
			If oDlg.ShowDialog() = True Then
				Call LoadGrid()
				' The shared Category_Code is taken as the new record's ID; if no visible row
				' matches it, SelectItem leaves the selection as it was.
				Call SelectItem(CType(MaintenanceEntryWindow.Category_Code, Integer))
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
		Try
			If gvPrintLedgerCosts.SelectedItems IsNot Nothing Then
				'Check for single select
				If gvPrintLedgerCosts.SelectedItems.Count = 1 Then
					' Only a single selection goes on to editing; with two or more rows selected,
					' the click does nothing.
					Dim nRecordID = CInt(gvPrintLedgerCosts.GetCellValue(gvPrintLedgerCosts.GetSelectedRowHandles(0), "RecordID"))
					Call EditPrintLedgerCosts(nRecordID)
				End If

			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try

	End Sub

	Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
		Try

			If gvPrintLedgerCosts.SelectedItems.Count > 0 Then

				Dim lst = New List(Of String)
				lst.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
				lst.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

				Dim nResult = ShowMessage(Window.GetWindow(Me), GetResourceString("DeletePrintLedgerCost"),
				 GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, lst, Nothing, 1)

				' Only a result of 1 deletes; any other result leaves the records untouched.
				If nResult = 1 Then
					' Even with several rows selected, only the first selected item is deleted.
					Call DeletePrintLedgerCosts()
					Call LoadGrid()
				End If
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick

		' The menu items reuse the button handlers, so both paths follow the same selection and
		' confirmation rules.
		Call btn_insert_Click(sender, e)

	End Sub

	Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick

		Call btn_change_Click(sender, e)

	End Sub

	Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick

		Call btn_delete_Click(sender, e)

	End Sub

	Private Sub contacttableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles tvPrintLedgerCosts.RowDoubleClick

		' Only left-button double-clicks whose hit info is a TableViewHitInfo open the editor.
		If e.ChangedButton = System.Windows.Input.MouseButton.Left Then

			Dim hit As TableViewHitInfo = Nothing
			Try
				hit = TryCast(e.HitInfo, TableViewHitInfo)
			Catch ex As Exception
			End Try

			'Get single selected row
			If hit IsNot Nothing Then

				Try

					' With an empty grid there is no row to edit, so the handler leaves early.
					If gvPrintLedgerCosts.VisibleRowCount = 0 Then
						Exit Sub
					End If

					If gvPrintLedgerCosts.SelectedItems IsNot Nothing Then
						'Check for single select
						If gvPrintLedgerCosts.SelectedItems.Count = 1 Then
							Dim nRecordID = CInt(gvPrintLedgerCosts.GetCellValue(gvPrintLedgerCosts.GetSelectedRowHandles(0), "RecordID"))
							Call EditPrintLedgerCosts(nRecordID)
						End If

					End If
				Catch ex As Exception
					Application.LogHandledError(ex)
				End Try

			End If

		End If

	End Sub

	''' <summary>
	''' Escape closes the window, which also runs Window_Closing.
	''' </summary>
	Private Sub MaintainContactType_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown

		If e.Key = System.Windows.Input.Key.Escape Then

			Me.Close()

		End If

	End Sub

	Private Sub LoadGrid()
		'code to load grid using DBCode module

		Try
			Dim dt As New DataTable()
			' The array bound 2 gives three parameters, at indexes 0 to 2.
			Dim params(2) As OleDb.OleDbParameter
			params(0) = New OleDb.OleDbParameter("@RecordID", "")
			params(1) = New OleDb.OleDbParameter("@Location", "system")
			params(2) = New OleDb.OleDbParameter("@Code", "")
			' On success the returned table replaces ItemsSource; if an exception is thrown, it is
			' logged and the grid keeps its previous rows.
			dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchPrintLedgerCost"), params)

			'bind to grid
			gvPrintLedgerCosts.ItemsSource = dt

		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try

	End Sub

	'Select an item with record ID
	Public Sub SelectItem(RecordID As Integer)
		If gvPrintLedgerCosts.ItemsSource Is Nothing Then
			Exit Sub
		End If

		If gvPrintLedgerCosts.VisibleRowCount = 0 Then
			Exit Sub
		End If

		Dim i As Integer = 0
		Dim bFound As Boolean = False
		Dim nHandle As Integer = 0
		' This is a linear scan over visible rows. For example, when grouped, visible index 0 may
		' be a group row; it is skipped, and the match is found at a later index.
		For i = 0 To gvPrintLedgerCosts.VisibleRowCount - 1
			' On a match the loop exits with nHandle at that row; with no match, nothing is changed
			' and the current selection stays.
			nHandle = gvPrintLedgerCosts.GetRowHandleByVisibleIndex(i)
			' GetCellValue returns Object, and this file does not turn on Option Strict, so the
			' comparison with RecordID is late-bound.
			If Not gvPrintLedgerCosts.IsGroupRowHandle(nHandle) AndAlso gvPrintLedgerCosts.GetCellValue(nHandle, "RecordID") = RecordID Then
				bFound = True
				Exit For
			End If
		Next i

		If bFound Then
			' Clearing the selection first leaves the matched row as the only selected row, and it
			' is also given keyboard focus.
			gvPrintLedgerCosts.UnselectAll()
			gvPrintLedgerCosts.View.Focus()
			gvPrintLedgerCosts.View.FocusedRowHandle = nHandle
			gvPrintLedgerCosts.SelectItem(nHandle)
		End If

	End Sub

	Private Sub DeletePrintLedgerCosts()
		'already confirmed and ensured a row is selected
		Dim nRecordID = CType(gvPrintLedgerCosts.SelectedItems(0), DataRowView)("RecordID").ToString()
		Call DBCode.FillDataSetWithoutTransactionStayConnected("DeletePrintLedgerCost", {nRecordID, "system"})
	End Sub

	Private Sub EditPrintLedgerCosts(ByVal RecordID As Integer)
		Try
			' When the dialog is accepted, the same RecordID is reselected after the reload.
			If gvPrintLedgerCosts.SelectedItems.Count = 1 Then
				Dim oDlg = New MaintenanceEntryWindow(Convert.ToString(RecordID), "PrintLedgerCosts", "", "system", "", "", -1, 0, 0, 0)
				oDlg.Owner = Window.GetWindow(Me)
				If oDlg.ShowDialog() = True Then
					'reload grid
					Call LoadGrid()
					Call SelectItem(RecordID)
				End If
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

End Class
