' Event handlers for the task manager control, mostly acting on the focused row of the dxgDiary
' grid. Closing the priority dropdown either completes the action or starts a short timer for
' generation, after checking the row's stored state. Changing the push-to-date runs a
' parameterised query and shows its count. Document previews are fetched on request, and the
' search hooks clear the grid before a search and refresh it afterwards. The dropdown, date and
' preview handlers log exceptions rather than letting them escape.
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Bars
Imports EvlavelData
Imports DevExpress.Xpf.Grid
Imports System.Runtime.CompilerServices
Imports System.IO.Path
Imports System.Windows.Threading
Imports Microsoft.VisualBasic
Imports KHSkins
Imports KHButtons
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

    ''' <summary>
    ''' Treats COMPELETEORGENERATEDD as the row's committed state and COMPELETEORGENERATE as the
    ''' newly chosen value. A committed state that blocks the change causes the chosen value to be
    ''' written back, which undoes the user's pick.
    ''' </summary>
    Private Sub dxeComboPriority_DropDownClosed_2(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Me.dxgDiary.VisibleRowCount > 0 Then
                ' A committed "C" wins over any new choice, so completed actions cannot be
                ' switched to generate.
                If Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATEDD") = "C" Then
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Windows.Window.GetWindow(Me), "Action is already completed", "Task Manager", MessageDialog.IconType.Information, oButtons, Nothing, 1)
                    Me.dxgDiary.SetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATE", "C")
                    Exit Sub
                End If

                ' Blocks only a repeat of "G". A row committed as "G" can still go on to "C" in
                ' the branches below.
                If Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATE") = "G" _
                    And Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATEDD") = "G" Then
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Windows.Window.GetWindow(Me), "Action is already processed", "Task Manager", MessageDialog.IconType.Information, oButtons, Nothing, 1)
                    Me.dxgDiary.SetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATE", "G")
                    Exit Sub
                End If
                ' Generation is not run inline. Existing timers are stopped first so that only one
                ' generate timer is pending.
                If Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATE") = "G" Then
                    KillMyTimers(True)
                    dtGenerateDoc = New Windows.Forms.Timer
                    dtGenerateDoc.Interval = 50 'so for any reason this is triggered it runs once
                    dtGenerateDoc.Start()
                ElseIf Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "COMPELETEORGENERATE") = "C" Then
                    CompleteAction(False)
                End If

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_ShowStats_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim stats As New TaskStatsWindow
        ' Setting the owner ties the stats window to the host window. Show is modeless, so the
        ' task view stays usable.
        stats.Owner = Window.GetWindow(Me)
        stats.Show()


    End Sub

    Private Sub PushToDate_EditValueChanged(sender As Object, e As System.EventArgs) Handles PushToDate.EditValueChanged
        Try
            ' With no focused action there is nothing to query, so the label keeps its current
            ' text.
            If Me.dxgDiary.GetFocusedRowCellValue("ACTIONID") Is Nothing Then Exit Sub
            ' A cleared date empties the count label instead of querying with a null date.
            If PushToDate.EditValue.HasValue = False Then lblActionCount.Content = "" : Exit Sub
            Dim result As New Data.OleDb.OleDbParameter("@Result", "")
            ' OleDb binds parameters by position, not by name, so this order must match the
            ' placeholders in the GetTaskPushDate statement.
            Dim params() As Data.OleDb.OleDbParameter = {New Data.OleDb.OleDbParameter("@ActionID", Me.dxgDiary.GetFocusedRowCellValue("ACTIONID")),
                                                         New Data.OleDb.OleDbParameter("@Date", PushToDate.EditValue),
                                                         New Data.OleDb.OleDbParameter("@Status", 1), result}

            ' A string output parameter needs a size, here 50 characters, for the provider to
            ' return its value.
            CType(result, Data.OleDb.OleDbParameter).Size = 50 : result.Direction = ParameterDirection.Output

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("GetTaskPushDate"), params, True)
            ' The output value is shown in brackets. For example, a result of 3 displays as "(3)".
            lblActionCount.Content = "(" & result.Value.ToString & ")"
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try

            ' The fetched file's path is returned to the preview through the ByRef argument.
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch ex As Exception
            ' A failed fetch hands the preview an empty path instead of throwing, and the error is
            ' logged.
            Application.LogHandledError(ex)
            msPreviewDoc = String.Empty
        End Try

    End Sub

    Private Sub dxgDiary_Search_PreSearch() Handles dxgDiary_Search.PreSearch
        ' Binding an empty collection clears the grid while the search runs.
        Me.dxgDiary.ItemsSource = New Collections.ObjectModel.ObservableCollection(Of TaskItem)
    End Sub

    Private Sub dxgDiary_Search_PostSearch() Handles dxgDiary_Search.PostSearch
        Me.ComboboxLimit.Items.Clear()
        ' The limit choices are cleared before the refresh reloads the grid.
        m_oRefresh_RefreshClick()
    End Sub

End Class
