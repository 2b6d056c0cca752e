' Shows the "Admin Codes" master records in a grid and lets the user add, change and delete them.
' Records are loaded through a parameterized SQL statement, filtered by the retired checkbox.
' Insert and change open a MaintenanceEntryWindow modally; when it is accepted, the grid is
' reloaded and the affected code is selected again. Delete asks for confirmation, runs a delete
' statement and then removes the focused row from the view. Exceptions in these handlers go to
' Application.LogHandledError instead of propagating.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid


Public Class MaintainAdminCodesWindow
	Inherits System.Windows.Window
	Implements IDialog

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

	''' <summary>
	''' The grid is filled here through the IDialog contract, as well as on every retired-checkbox
	''' toggle and after an accepted entry dialog.
	''' </summary>
	Private Sub AfterLoad() Implements IDialog.AfterLoad
		loadgrid()
	End Sub

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()

	End Sub

	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
	End Sub
	''' <summary>
	''' Closing routes through KillMyTimers with bClearPreview True, so window shutdown uses the
	''' same IDialog cleanup entry point.
	''' </summary>
	Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		Call KillMyTimers(True)
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

	Private Sub btn_insert_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
		Try
			' Empty code, description and retired values open the entry window for a new record.
			' The new code is known only to the entry window, so after acceptance it is read back
			' from the shared MaintenanceEntryWindow.Category_Code to reselect the row.
			If New MaintenanceEntryWindow("", "Admin Codes", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = System.Windows.Window.GetWindow(Me)}.ShowDialog = True Then
				Call loadgrid()
				Call SelectAdminItem(MaintenanceEntryWindow.Category_Code)
			End If
		Catch ex As Exception
			Call Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub btn_change_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_change.Click
		Dim CurCode As String
		Try

			' With no visible rows there is no focused row to read, so the handler returns without
			' opening anything.
			If adminGrid.VisibleRowCount = 0 Then
				Exit Sub
			End If

			' The trimmed code is captured before the dialog because loadgrid replaces
			' ItemsSource, and the row must be found again by value afterwards. The entry window
			' receives the untrimmed cell value.
			CurCode = adminGrid.GetFocusedRowCellValue("Code").ToString.Trim
			If New MaintenanceEntryWindow(CStr(adminGrid.GetFocusedRowCellValue("Code")), "Admin Codes", CStr(adminGrid.GetFocusedRowCellValue("Description")), "", CStr(adminGrid.GetFocusedRowCellValue("Retired")), "", -1, 0, 0D, 0D) With {.Owner = System.Windows.Window.GetWindow(Me)}.ShowDialog = True Then
				Call loadgrid()
				Call SelectAdminItem(CurCode)
			End If

		Catch ex As Exception
			Call Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub btn_delete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
		Dim sMsg As String
		Dim oButtons As List(Of String)
		Dim StoredValues() As System.Data.OleDb.OleDbParameter
		Try
			If adminGrid.VisibleRowCount = 0 Then
				Exit Sub
			End If
			oButtons = New List(Of String)
			oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
			oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

			sMsg = ResCode.GetResourceString("AboutToDelete")
			' The delete runs only when ShowMessage returns 1. Yes is added first to the button
			' list.
			If Globals.ShowMessage(System.Windows.Window.GetWindow(Me), sMsg, ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 2) = 1 Then

				ReDim StoredValues(1)
				StoredValues(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Admin Codes")
				' The delete is keyed by master name plus trimmed code, the same master name that
				' loadgrid queries by.
				StoredValues(1) = New System.Data.OleDb.OleDbParameter("@code", adminGrid.GetFocusedRowCellValue("Code").ToString.Trim)
				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), StoredValues, True)
				' The row is removed from the view locally instead of calling loadgrid, so the
				' grid reflects the delete without another query.
				admintableview.DeleteRow(admintableview.FocusedRowHandle)
				adminGrid.RefreshData()
			End If
		Catch ex As Exception
			Call Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub gvAddMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
		btn_insert_Click(sender, e)
	End Sub

	Private Sub gvChangeMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
		btn_change_Click(sender, e)
	End Sub

	Private Sub gvDeleteMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
		btn_delete_Click(sender, e)
	End Sub

	''' <summary>
	''' A left-button double-click repeats the change flow. It proceeds only when the hit info is a
	''' TableViewHitInfo.
	''' </summary>
	Private Sub admintableview_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles admintableview.RowDoubleClick
		Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
		Dim CurCode As String
		If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
			Try
				' TryCast yields Nothing instead of throwing on a different hit-info type, and
				' Nothing skips editing.
				hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
			Catch
				' this is a column selector in a data area
			End Try

			If hi Is Nothing Then
			Else
				Try
					If adminGrid.VisibleRowCount = 0 Then
						Exit Sub
					End If

					CurCode = adminGrid.GetFocusedRowCellValue("Code").ToString.Trim
					If New MaintenanceEntryWindow(CStr(adminGrid.GetFocusedRowCellValue("Code")), "Admin Codes", CStr(adminGrid.GetFocusedRowCellValue("Description")), "", CStr(adminGrid.GetFocusedRowCellValue("Retired")), "", -1, 0, 0D, 0D) With {.Owner = System.Windows.Window.GetWindow(Me)}.ShowDialog = True Then
						Call loadgrid()
						Call SelectAdminItem(CurCode)
					End If
				Catch ex As Exception
					Call Application.LogHandledError(ex)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Escape closes the window, which also raises Closing and its cleanup call.
	''' </summary>
	Private Sub MaintainAdminCodes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
		If e.Key = System.Windows.Input.Key.Escape Then
			Me.Close()
		End If
	End Sub

	Private Sub Chk_Retired_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Chk_Retired.Checked
		Call loadgrid()
	End Sub

	Private Sub Chk_Retired_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Chk_Retired.Unchecked
		Call loadgrid()
	End Sub

	Private Sub loadgrid()
		Dim StoredValues() As System.Data.OleDb.OleDbParameter
		Try

			ReDim StoredValues(1)
			StoredValues(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Admin Codes")
			' IsChecked is a nullable Boolean. The If operator treats Nothing as False, so an
			' indeterminate checkbox loads with "N".
			StoredValues(1) = New System.Data.OleDb.OleDbParameter("@retired", If(Chk_Retired.IsChecked, "Y", "N"))

			adminGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), StoredValues)

			' The Retired column is shown only when retired rows are requested; an unchecked or
			' indeterminate box hides it.
			If Chk_Retired.IsChecked Then
				adminGrid.Columns("Retired").Visible = True
			Else
				adminGrid.Columns("Retired").Visible = False
			End If
		Catch ex As Exception
			Call Application.LogHandledError(ex)
		End Try
	End Sub

	''' <summary>
	''' Walks rows by visible index, skips group rows, and compares each trimmed Code cell with the
	''' argument exactly and case-sensitively. For example, a cell "AB  " matches "AB", but an
	''' argument " AB" matches nothing because the argument is not trimmed. No match or an empty
	''' grid leaves the selection untouched.
	''' </summary>
	Public Sub SelectAdminItem(ByVal Code As String)
		Dim i As Integer
		Dim GotIt As Boolean
		Dim nHandle As Integer
		If Not adminGrid.ItemsSource Is Nothing Then

			If Not adminGrid.VisibleRowCount = 0 Then
				i = 0
				GotIt = False
				For i = 0 To adminGrid.VisibleRowCount - 1
					nHandle = adminGrid.GetRowHandleByVisibleIndex(i)
					If Not adminGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(adminGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
						GotIt = True
						Exit For
					End If
				Next
				If GotIt = True Then
					' Existing selections are removed one at a time so that only the matched row
					' stays selected.
					Do Until adminGrid.SelectedItems.Count = 0
						adminGrid.SelectedItems.Remove(adminGrid.SelectedItems(0))
					Loop
					adminGrid.SelectItem(nHandle)
					adminGrid.View.Focus()
					' Focus is set as well as selection because change and delete act on the
					' focused row, not on the selected items.
					adminGrid.View.FocusedRowHandle = nHandle
				End If
			End If
		End If
	End Sub

End Class
