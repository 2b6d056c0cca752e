' Handles the events of the task diary grid. On a selection change the handler tags the selected
' rows and rebuilds a shared string of their action IDs. It then enables or disables ribbon
' buttons from database settings, the focused row's fee earner and its highlight flag, and
' relabels the push buttons with values the database returns. Filter popups on the icon columns
' get fixed lists of criteria, and a double-click opens the task's matter and selects it in the
' case diary page. The two public methods move an action's date forward through the TaskPushDate
' statement.
Imports System.Data.OleDb
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports EvlavelData

Partial Public Class TasksMain
	Inherits System.Windows.Controls.UserControl

	''' <summary>
	''' Shared, so one value serves every instance. It holds the selected ACTIONIDs, each prefixed
	''' by "**": IDs 5 and 9 give "**5**9". The selection handler rebuilds it from empty on every
	''' selection change.
	''' </summary>
	Public Shared resvalue As String

#Region "Event Handlers"

	Private Sub dxgDiary_SelectionChanged(sender As System.Object, e As GridSelectionChangedEventArgs) Handles dxgDiary.SelectionChanged
		Try
			Globals.StopGrabbing()
			' The string is cleared first so it holds only the current selection, not the IDs
			' appended on earlier changes.
			If Not String.IsNullOrEmpty(resvalue) Then
				resvalue = ""
			End If
			' Each selected row is also tagged through its SelectRow cell. Rows that leave the
			' selection keep their tag; only bUntagAll clears tags.
			For Each i In dxgDiary.GetSelectedRowHandles()

				dxgDiary.SetCellValue(i, "SelectRow", True)
				resvalue = resvalue + "**" + dxgDiary.GetCellValue(i, "ACTIONID").ToString()
			Next

			' With nothing selected, the buttons keep whatever state the previous selection left
			' them in.
			If dxgDiary.GetSelectedRowHandles.Count = 0 Then
				Return
			End If

			' With several rows selected, the per-task buttons are disabled. bAlarmCase and
			' bAssignAction are not touched on this path and keep their earlier state.
			If dxgDiary.SelectedItems.Count > 1 Then
				bAddTask.IsEnabled = False
				bModifyTask.IsEnabled = False
				bDeleteTask.IsEnabled = False
				bPlayDictation.IsEnabled = False
				bShowAssignments.IsEnabled = False
				bMileStoneAction.IsEnabled = False
				bAlarmAction.IsEnabled = False
			Else
				bAddTask.IsEnabled = True
				bModifyTask.IsEnabled = True

				Dim AllowToDelete As String = "False"
				Dim mparaString2(0) As OleDbParameter
				mparaString2(0) = New OleDbParameter("@keyname", "AllowToDeleteAction")
				' The setting value is normalised to "True" or "False". "1" or "true" in any
				' letter case gives "True"; null, empty or anything else gives "False".
				AllowToDelete = CType(DBCode.moKHD.ExecuteScalar("Ky_NETGetSettings", mparaString2, True), String)
				If String.IsNullOrEmpty(AllowToDelete) Then
					AllowToDelete = "False"
				Else
					If AllowToDelete = "1" Or AllowToDelete.ToLower = "true" Then
						AllowToDelete = "True"
					Else
						AllowToDelete = "False"
					End If
				End If
				If AllowToDelete = "True" Then
					'Check only current userid action
					Dim FeeEarner As String = Convert.ToString(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "FNCODE")).Trim
					If FeeEarner = CurrentUser.msCurrentHandler Then
						bDeleteTask.IsEnabled = True
					Else
						' Deleting another handler's action needs a second setting,
						' AllowToDeleteOtherAction, read through the GetSettings statement and
						' normalised the same way.
						Dim mparaString As OleDbParameter() = {New OleDbParameter("@keyname", "AllowToDeleteOtherAction")}
						Dim AllowToDeleteOtherAction As String = "False"

						AllowToDeleteOtherAction = CStr(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetSettings"), mparaString, True))

						If String.IsNullOrEmpty(AllowToDeleteOtherAction) Then
							AllowToDeleteOtherAction = "False"
						Else
							If AllowToDeleteOtherAction = "1" Or AllowToDeleteOtherAction.ToLower = "true" Then
								AllowToDeleteOtherAction = "True"
							Else
								AllowToDeleteOtherAction = "False"
							End If

						End If
						If AllowToDeleteOtherAction = "True" Then
							bDeleteTask.IsEnabled = True
						Else
							bDeleteTask.IsEnabled = False
						End If
					End If
				Else
					bDeleteTask.IsEnabled = False
				End If
				' A row whose HIGHLIGHTED value is "Y" cannot take the milestone action. The
				' Object-to-String comparison here is late-bound.
				If dxgDiary.GetFocusedRowCellValue("HIGHLIGHTED") = "Y" Then
					bMileStoneAction.IsEnabled = False
				Else
					bMileStoneAction.IsEnabled = True
				End If
				bPlayDictation.IsEnabled = True
				bShowAssignments.IsEnabled = True
				bAlarmAction.IsEnabled = True
				bAlarmCase.IsEnabled = True
				bAssignAction.IsEnabled = True
				' Without an ACTIONID on the focused row, the three push-button labels keep their
				' previous text.
				If dxgDiary.GetFocusedRowCellValue("ACTIONID") Is Nothing Then
					Return
				End If
				' @Result is a 50-character output parameter. The statement is called with a null
				' date and status 0, and its output is read after the call.
				Dim mpOutput As New OleDbParameter("@Result", "")
				Dim mParameters(3) As OleDbParameter
				mParameters(0) = New OleDbParameter("@ActionID", dxgDiary.GetFocusedRowCellValue("ACTIONID"))
				mParameters(1) = New OleDbParameter("@Date", DBNull.Value)
				mParameters(2) = New OleDbParameter("@Status", 0)
				mParameters(3) = mpOutput
				mpOutput.Size = 50
				mpOutput.Direction = ParameterDirection.Output

				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("GetTaskPushDate"), mParameters, True)

				' The output is expected as three comma-separated parts: "a, b, c" becomes "Plus 7
				' days (a)", "Plus 14 days (b)" and "Plus 30 days (c)". Any other part count
				' leaves the labels unchanged.
				Dim nc As String() = mpOutput.Value.ToString.Split(","c)
				If nc.Count = 3 Then
					bPlus7Days.Content = "Plus 7 days (" + nc(0).ToString.Trim + ")"
					bPlus14Days.Content = "Plus 14 days (" + nc(1).ToString.Trim + ")"
					bPlus31Days.Content = "Plus 30 days (" + nc(2).ToString.Trim + ")"
				End If

			End If


		Catch ex As Exception
			' Any exception is logged and swallowed, so buttons set before the failure keep their
			' new state.
			Application.LogHandledError(ex)
		End Try

	End Sub

	''' <summary>
	''' Replaces the filter dropdown items for four icon columns with entries whose EditValue is a
	''' parsed criteria operator. Other columns keep the default popup. Field names inside the
	''' criteria, such as COMPELETEORGENERATE, must match the data source's spelling exactly.
	''' </summary>
	Private Sub dxgTaskView_ShowFilterPopup(sender As Object, e As FilterPopupEventArgs) Handles dxgTaskView.ShowFilterPopup
		Try
			Dim fieldname As String = e.Column.FieldName
			Select Case fieldname
				Case "DiaryStatusIcon"
					Dim diaryStatusList As New List(Of Object)
					' The "(All)" entries are not empty filters but not-equal tests. Here rows
					' whose status is 'N' stay hidden under "(All)".
					diaryStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "(All)", .EditValue = CriteriaOperator.Parse(String.Format("[COMPELETEORGENERATE]<>'N'"))})
					diaryStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "Completed", .EditValue = CriteriaOperator.Parse(String.Format("[COMPELETEORGENERATE]='C'"))})
					diaryStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "Generated", .EditValue = CriteriaOperator.Parse(String.Format("[COMPELETEORGENERATE]='G'"))})

					CType(e.ComboBoxEdit, DevExpress.Xpf.Editors.LookUpEditBase).ItemsSource = diaryStatusList
				Case "ActionTypeIcon"
					Dim actionTypeList As New List(Of Object)
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "(All)", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]<>'ZZZ'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Fixed Action", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='F'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Appointment", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='P'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Note", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='N'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Email", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='E'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Phone Message", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='T'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Undertakings", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='U'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Statute Date", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='S'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Scanned Post/Mail", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='M'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Critical Date", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='C'"))})
					actionTypeList.Add(New CustomComboBoxItem() With {.DisplayValue = "Court Date", .EditValue = CriteriaOperator.Parse(String.Format("[ACTIONTYPE]='O'"))})

					CType(e.ComboBoxEdit, DevExpress.Xpf.Editors.LookUpEditBase).ItemsSource = actionTypeList
				Case "PriorityIcon"
					Dim priorityList As New List(Of Object)
					priorityList.Add(New CustomComboBoxItem() With {.DisplayValue = "(All)", .EditValue = CriteriaOperator.Parse(String.Format("[PRIORITY]<>'ZZZ'"))})
					priorityList.Add(New CustomComboBoxItem() With {.DisplayValue = "High", .EditValue = CriteriaOperator.Parse(String.Format("[PRIORITY]='H'"))})
					priorityList.Add(New CustomComboBoxItem() With {.DisplayValue = "Low", .EditValue = CriteriaOperator.Parse(String.Format("[PRIORITY]='L'"))})

					CType(e.ComboBoxEdit, DevExpress.Xpf.Editors.LookUpEditBase).ItemsSource = priorityList
				Case "DelegationStatusIcon"
					Dim delegationStatusList As New List(Of Object)
					' Delegation status is compared as a number, unlike the quoted character codes
					' in the other lists.
					delegationStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "(All)", .EditValue = CriteriaOperator.Parse(String.Format("[DELEGATIONSTATUS]<>111"))})
					delegationStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "Delegated", .EditValue = CriteriaOperator.Parse(String.Format("[DELEGATIONSTATUS]=1"))})
					delegationStatusList.Add(New CustomComboBoxItem() With {.DisplayValue = "Completed Delegated", .EditValue = CriteriaOperator.Parse(String.Format("[DELEGATIONSTATUS]=2"))})

					CType(e.ComboBoxEdit, DevExpress.Xpf.Editors.LookUpEditBase).ItemsSource = delegationStatusList
			End Select
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	''' <summary>
	''' Double-clicks are ignored unless they use the left button and land on a cell. Border,
	''' RepeatButton, Rectangle and Grid sources are screened out as header or chrome hits.
	''' </summary>
	Private Sub dxgDiary_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dxgDiary.MouseDoubleClick
		Try
			'Make sure it's a left mouse click
			If Not e.ChangedButton = System.Windows.Input.MouseButton.Left Then
				Return
			End If

			'Ignore double clicks in the Column Headers
			If TypeOf e.OriginalSource Is System.Windows.Controls.Border Then
				Return
			End If

			If TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.RepeatButton Then
				Return
			End If

			If TypeOf e.OriginalSource Is System.Windows.Shapes.Rectangle Then
				Return
			End If

			If TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then
				Return
			End If

			' Clicks during loading are ignored so that no navigation starts on a grid that is
			' still filling.
			If mbLoading = True Then
				Return
			End If

			If dxgDiary.SelectedItem Is Nothing Then Return

			If dxgDiary.SelectedItems.Count = 0 Then Return

			Dim lId As Integer = 0
			' ACTIONID is read twice, as a String for the current action and as an Integer for the
			' diary selection. A non-numeric value makes the Integer conversion throw, which the
			' Catch logs.
			Globals.oMainWindow.moCurrentAction.ActionID = CType(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "ACTIONID"), String)
			lId = CType(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "ACTIONID"), Integer)
			'Need to set the active form to the Case management screen - forcing the matter if necessary

			Globals.SetCurrentMatterAndFormFields(CType(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "CASECODE"), String))
			Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")

			'Need to get the page into focus (so data loaded!)
			Dim oCaseDiary As CaseDiaryPage = Nothing
			' The first CaseDiaryPage found among the centre page's children is kept, and later
			' matches are ignored.
			For Each oControl As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
				If oCaseDiary Is Nothing Then
					oCaseDiary = TryCast(oControl, CaseDiaryPage)
				End If
			Next

			' The diary item is selected only when the page is visible.
			If oCaseDiary.Visibility = System.Windows.Visibility.Visible Then
				oCaseDiary.SelectDiaryItem(CInt(lId))
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	''' <summary>
	''' Debounces selection changes. Each change stops and drops any pending timer and starts a
	''' fresh 100 ms one, so a quick run of changes leaves one timer pending.
	''' </summary>
	Private Sub dxgDiary_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles dxgDiary.SelectedItemChanged
		If Not dtDiarySelectedItemChanged Is Nothing Then
			dtDiarySelectedItemChanged.Stop()
			dtDiarySelectedItemChanged.Enabled = False
			dtDiarySelectedItemChanged = Nothing
		End If
		dtDiarySelectedItemChanged = New System.Windows.Forms.Timer()
		dtDiarySelectedItemChanged.Interval = 100
		dtDiarySelectedItemChanged.Start()
	End Sub

	Private Sub bAddTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAddTask.ItemClick
		Try
			' Existing timers are killed before a new 50 ms timer is started, so the add-task work
			' is deferred rather than run inside the click.
			KillMyTimers(True)
			dtNewAction = New System.Windows.Forms.Timer()
			dtNewAction.Interval = 50
			dtNewAction.Start()
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub bMarkAsComplete_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bMarkAsComplete.ItemClick
		' False and True select between completing normally and completing while holding the
		' action date.
		CompleteAction(False)
	End Sub

	Private Sub bHoldCompleteActionDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bHoldCompleteActionDate.ItemClick
		CompleteAction(True)
	End Sub

	Private Sub bTagAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bTagAll.ItemClick
		' The loop passes the numbers 0 to VisibleRowCount - 1 to SetCellValue as row handles.
		For i = 0 To dxgDiary.VisibleRowCount - 1
			dxgDiary.SetCellValue(i, "SelectRow", True)
		Next
	End Sub

	Private Sub bUntagAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bUntagAll.ItemClick
		For i = 0 To dxgDiary.VisibleRowCount - 1
			dxgDiary.SetCellValue(i, "SelectRow", False)
		Next
	End Sub

#End Region

	''' <summary>
	''' Pushes the action on the given row handle forward by days without any prompt. It sends a
	''' null date, AssignNo 0 and Delegated 1 to TaskPushDate.
	''' </summary>
	Public Sub DelegatedFE7or14or30(days As Integer, rowindex As Integer)
		Dim mParameters(4) As OleDbParameter
		mParameters(0) = New OleDbParameter("@days", OleDbType.Integer)
		mParameters(1) = New OleDbParameter("@date", OleDbType.Date)
		mParameters(2) = New OleDbParameter("@AssignNo", OleDbType.Integer)
		mParameters(3) = New OleDbParameter("@ActionID", OleDbType.Integer)
		mParameters(4) = New OleDbParameter("@Delegated", OleDbType.Integer)

		mParameters(0).Value = days
		mParameters(1).Value = DBNull.Value
		mParameters(2).Value = 0
		mParameters(3).Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
		mParameters(4).Value = 1

		DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), mParameters, True)
	End Sub
	''' <summary>
	''' Pushes the action forward by days, asking first only when the push would reach or pass a due
	''' date that differs from DATE1. For example, with DATE1 on day 10, DueDate on day 15 and days
	''' 7, day 17 &gt;= day 15 prompts. With days 3, day 13 &lt; day 15 runs at once. When DATE1 and
	''' DueDate share a date, it pushes without asking.
	''' </summary>
	Public Sub PushTo7or14or30days(days As Integer, rowindex As Integer)

		Dim mParameters(4) As OleDbParameter
		mParameters(0) = New OleDbParameter("@days", OleDbType.Integer)
		mParameters(1) = New OleDbParameter("@date", OleDbType.Date)
		mParameters(2) = New OleDbParameter("@AssignNo", OleDbType.Integer)
		mParameters(3) = New OleDbParameter("@ActionID", OleDbType.Integer)
		mParameters(4) = New OleDbParameter("@Delegated", OleDbType.Integer)
		If Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DATE1")).Date <> Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DueDate")).Date Then

			' The left side keeps DATE1's time of day while DueDate is cut to its date. Landing on
			' the due date itself still prompts.
			If Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DATE1")).AddDays(days) >= Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DueDate")).Date Then
				Dim ButtonList As New List(Of String)
				ButtonList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
				ButtonList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
				Dim btnResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("SetNewDueDate"), ResCode.GetResourceString("SetNewDueDateTitle"), MessageDialog.IconType.Question, ButtonList, Nothing, 1)
				' The push runs only when ShowMessage returns 1; any other result leaves the
				' action unchanged.
				If btnResult = 1 Then
					mParameters(0).Value = days
					mParameters(1).Value = DBNull.Value
					mParameters(2).Value = 0
					mParameters(3).Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
					mParameters(4).Value = 1
					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), mParameters, True)
				End If
			Else
				' Every branch sends the same parameters as DelegatedFE7or14or30, including
				' Delegated 1.
				mParameters(0).Value = days
				mParameters(1).Value = DBNull.Value
				mParameters(2).Value = 0
				mParameters(3).Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
				mParameters(4).Value = 1
				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), mParameters, True)
			End If
		Else

			mParameters(0).Value = days
			mParameters(1).Value = DBNull.Value
			mParameters(2).Value = 0
			mParameters(3).Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
			mParameters(4).Value = 1
			DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), mParameters, True)
		End If
	End Sub

End Class
