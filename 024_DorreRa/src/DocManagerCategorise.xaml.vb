' Lets the user pick one active document class from a grid and returns its code and description to
' the caller. AfterLoad runs "ListDocumentClasses", reports a failed call, removes rows whose
' Retired value is "Y", and binds the remaining table to the grid with no row preselected. OK and
' a left double-click on the grid both lead to AcceptSelectedItem. That method fills
' SelectedClassCode and SelectedClassDescription, sets Cancelled to False and closes the dialog.
' Cancel sets Cancelled to True, so a caller should read the two fields only when Cancelled is
' False.
Partial Public Class CategoriseDialog
    Implements IDialog
    Implements IDisposable

    ''' <summary>
    ''' These two fields stay unset unless AcceptSelectedItem succeeds, so they are empty after
    ''' Cancel or a plain window close.
    ''' </summary>
    Public SelectedClassCode As String
    Public SelectedClassDescription As String
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Friend Sub AfterLoad() Implements IDialog.AfterLoad
        ' Starting as Nothing means a caught exception takes the same reporting branch as a
        ' Nothing result.
        Dim dsStateList As DataSet = Nothing

        ' A failed query is reported, and leaves the grid empty and the dialog open.
        Try
            dsStateList = DBCode.FillDataSetWithoutTransactionStayConnected("ListDocumentClasses")
        Catch
        End Try

        ' FillDataSetWithoutTransactionStayConnected returns Nothing on a failed call.
        If dsStateList Is Nothing Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(GetWindow(Me), DBCode.msLastError, String.Empty, MessageDialog.IconType.Exclamation, buttons, Nothing, 1)
            Return
        End If
        If dsStateList.Tables.Count = 0 Then
            dsStateList.Dispose()
            dsStateList = Nothing
            Return
        End If

        ' i advances only when no row is removed, because RemoveAt shifts later rows down. For
        ' example, if rows 0 and 1 are both retired, removing row 0 moves the old row 1 to index
        ' 0, and it is checked again at i = 0.
        Dim i As Integer = 0
        While i < dsStateList.Tables(0).Rows.Count
            If dsStateList.Tables(0).Rows(i).Item("Retired") = "Y" Then
                dsStateList.Tables(0).Rows.RemoveAt(i)
            Else
                i += 1
            End If
        End While

        ' The table stays bound to the grid after the data set is disposed. It is released later
        ' by Dispose(Boolean).
        gList.ItemsSource = dsStateList.Tables(0)

        dsStateList.Dispose()
        dsStateList = Nothing

        ' Clearing the selection forces an explicit choice, because AcceptSelectedItem requires
        ' exactly one selected row.
        While gList.SelectedItems.Count > 0
            gList.SelectedItems.RemoveAt(0)
        End While

        ' The Retired column is hidden rather than removed, so AcceptSelectedItem can still read
        ' it.
        gList.Columns.Item("Retired").Visible = False
        gList.Columns.Item("ClassCode").Width = 80.0
        gList.Columns.Item("ClassDescription").Width = 300.0
        gListView.AutoWidth = True
        For Each column As DevExpress.Xpf.Grid.GridColumn In gList.Columns
            column.AllowBestFit = DevExpress.Utils.DefaultBoolean.True
            column.AllowFocus = False
            column.Name = MakeFieldNameValid(column.FieldName)
        Next column
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then

                Try
                    ' The Try also covers an unbound grid after an early return from AfterLoad. In
                    ' that case the cast yields Nothing and the failing Dispose call is swallowed.
                    Dim dsStateList As DataTable = CType(gList.ItemsSource, DataTable)
                    gList.ItemsSource = Nothing
                    dsStateList.Dispose()
                Catch
                End Try

            End If
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        AcceptSelectedItem()
    End Sub

    Private Sub AcceptSelectedItem()
        ' With zero or several rows selected, nothing happens and the dialog stays open.
        If gList.SelectedItems.Count <> 1 Then Return
        Dim column As DevExpress.Xpf.Grid.GridColumn = Nothing
        ' If the lookup fails, column remains Nothing and the retired check below is skipped.
        Try
            column = gList.Columns.Item("Retired")
        Catch

        End Try
        If column IsNot Nothing Then
            ' A retired row is refused with a message. The dialog stays open and Cancelled is left
            ' as it was.
            If gList.GetCellDisplayText(gList.GetSelectedRowHandles(0), column) = "Y" Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim b As Integer = ShowMessage(GetWindow(Me), ResCode.GetResourceString("RetiredClass"), ResCode.GetResourceString("RetiredClassHeader"), MessageDialog.IconType.Exclamation, buttons, Nothing, 1)
                Return
            End If
        End If
        column = gList.Columns.Item("ClassCode")
        If column IsNot Nothing Then
            SelectedClassCode = gList.GetCellDisplayText(gList.GetSelectedRowHandles(0), column)
        End If
        column = gList.Columns.Item("ClassDescription")
        If column IsNot Nothing Then
            SelectedClassDescription = gList.GetCellDisplayText(gList.GetSelectedRowHandles(0), column)
        End If
        ' This is the only place Cancelled becomes False.
        Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    Private Sub gList_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gList.MouseDoubleClick
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            ' Double-clicks whose original source is one of these element types are ignored, so
            ' they do not accept the current selection.
            If TypeOf e.OriginalSource Is System.Windows.Controls.Border OrElse _
                TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.RepeatButton OrElse _
                TypeOf e.OriginalSource Is System.Windows.Shapes.Rectangle OrElse _
                TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then
                Return
            End If

            ' The selection is accepted only when the routed source is the grid control itself.
            If TypeOf e.Source Is DevExpress.Xpf.Grid.GridControl Then
                AcceptSelectedItem()
            End If
        End If
    End Sub
End Class
