' Shows the brief templates returned by the "ListAllBriefTemplates" query in a list view, and lets
' the user delete the selected one. AfterLoad fills the list once, copying each row of the first
' result table into a BriefTemplateItem. The list's context menu enables its Delete entry only
' while a row is selected. Delete asks for a Yes/No confirmation, runs "DeleteBriefTemplate" with
' the item's ID, and closes the dialog when a row was affected. The remaining IDialog members are
' empty.
Partial Public Class BriefTemplatesDialog
    Implements IDialog
    Implements IDisposable

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Friend Sub AfterLoad() Implements IDialog.AfterLoad
        Dim briefTemplates As New List(Of BriefTemplateItem)
        ' The list is cleared before the query runs, so on each early return below it ends up
        ' empty rather than showing earlier items.
        lvBriefTemplates.ItemsSource = Nothing

        Dim dsBriefs As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListAllBriefTemplates")
        Dim briefTemplate As BriefTemplateItem

        ' A Nothing result returns at once. An empty table set or an empty first table is disposed
        ' before returning.
        If dsBriefs Is Nothing Then Return
        If dsBriefs.Tables.Count = 0 Then
            dsBriefs.Dispose()
            dsBriefs = Nothing
            Return
        End If
        If dsBriefs.Tables(0).Rows.Count = 0 Then
            dsBriefs.Dispose()
            dsBriefs = Nothing
            Return
        End If

        ' Columns are read by name, so the query's first table must supply ID, Title, Author and
        ' Description.
        For Each row As DataRow In dsBriefs.Tables(0).Rows
            briefTemplate = New BriefTemplateItem
            briefTemplate.ID = CInt(row("ID"))
            briefTemplate.Title = CStr(row("Title"))
            briefTemplate.Author = CStr(row("Author"))
            briefTemplate.Description = CStr(row("Description"))
            briefTemplates.Add(briefTemplate)
        Next row

        ' The list view gets the list only after every row has been converted.
        lvBriefTemplates.ItemsSource = briefTemplates
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' disposedValue makes repeat calls harmless. The only managed cleanup is detaching the list's
    ''' items.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                lvBriefTemplates.ItemsSource = Nothing
            End If
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub lvBriefTemplates_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles lvBriefTemplates.ContextMenuOpening
        ' With nothing selected, the Delete entry is disabled, because the click handler would
        ' have no item to remove.
        If lvBriefTemplates.SelectedIndex < 0 Then
            lvBriefTemplates_Delete.IsEnabled = False
            Return
        End If
        lvBriefTemplates_Delete.IsEnabled = True
    End Sub

    Private Sub lvBriefTemplates_Delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles lvBriefTemplates_Delete.Click
        If lvBriefTemplates.SelectedIndex < 0 Then
            Return
        End If

        Dim R As Integer
        Dim buttons As New List(Of String)

        buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
        buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

        ' The confirmation has two buttons. A result of 0 or 2 aborts, and any other result goes
        ' on to the delete.
        R = ShowMessage(GetWindow(Me), ResCode.GetResourceString("DeleteBriefTemplate"), ResCode.GetResourceString("DeleteBriefTemplateHeader"), MessageDialog.IconType.Exclamation, buttons, Nothing, 2)
        Select Case R
            Case 0, 2
                Return
        End Select

        Dim itm As BriefTemplateItem = CType(lvBriefTemplates.SelectedItem, BriefTemplateItem)
        ' The dialog closes only when the delete reports at least one affected row. Otherwise it
        ' stays open with the list unchanged.
        If DBCode.ExecuteNonQueryStayConnected("DeleteBriefTemplate", itm.ID.ToString) > 0 Then
            Me.Close()
        End If
    End Sub
End Class
