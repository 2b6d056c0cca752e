' Dialog window for deleting alarm records, either for one handler or for all of them. AfterLoad
' fills the handler combo box, with a blank-coded "ALL" entry first, and preselects the current
' user's handler. The Delete button reads that selection, the delete-mode radio button, the
' older-than spinner and three check boxes, passes them to RMAlarmItem.DeleteAlarms and then
' closes the window. Cancelled records how the dialog ended: accepting or deleting sets it False,
' and cancelling sets it True.
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.ComponentModel
Imports KHSkins

Public Class RMAlarmMaintenanceDialog
    Inherits Window
    Implements IDialog, IDisposable
    ''' <summary>
    ''' Stays True until AfterLoad has finished filling and selecting the handler list.
    ''' </summary>
    Private mbLoading As Boolean = True
    
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Dim handlerList As List(Of HandlerListItem) = HandlerListItem.GetActiveHandlers(False)
        ' The "ALL" entry goes in at index 0 so it is listed first, and its empty Code matches
        ' what the delete click uses when nothing is selected.
        Dim blankHandler As New HandlerListItem
        blankHandler.Code = ""
        blankHandler.Name = "ALL"
        handlerList.Insert(0, blankHandler)
        cmHandler.ItemsSource = handlerList
        For Each handler As HandlerListItem In handlerList
            ' Only an entry whose Code equals the current handler gets selected, so if no code
            ' matches, the combo is left with no selection.
            If handler.Code = CurrentUser.msCurrentHandler Then
                cmHandler.SelectedItem = handler
            End If
            If KHSkin.IsSupervisor Then
                cmHandler.IsHitTestVisible = False
                cmHandler.IsEditable = False
                cmHandler.Focusable = False
                cmHandler.IsReadOnly = True
            End If
        Next
        mbLoading = False
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Public Sub New()
        
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Dim handlerCode As String = ""
        Dim days As Integer
        If cmHandler.SelectedItem Is Nothing Then
            handlerCode = ""
        Else
            Dim handler As HandlerListItem = TryCast(cmHandler.SelectedItem, HandlerListItem)
            If handler Is Nothing Then
                handlerCode = ""
            Else
                handlerCode = handler.Code.Trim
            End If
        End If
        ' Unless IsSupervisor equals Visibility.Visible, an empty code (no selection, a selection
        ' that is not a HandlerListItem, or the ALL entry) ends the click without deleting or
        ' closing.
        If KHSkin.IsSupervisor <> Visibility.Visible AndAlso String.IsNullOrEmpty(handlerCode) Then
            Return
        End If
        ' Delete-all passes 0 days. Otherwise CInt rounds the spinner value, so 30.6 becomes 31.
        If radDeleteAll.IsChecked Then
            days = 0
        Else
            days = CInt(Me.spDeleteOlderThan.Value)
        End If
        RMAlarmItem.DeleteAlarms(False, cbDeleteActioned.IsChecked.Value, cbDeleteDisabled.IsChecked.Value, cbDeleteOnHold.IsChecked.Value, False, handlerCode, days)
        Cancelled = False
        Close()
    End Sub

    Private Sub btnShowCompleteList_Click(sender As Object, e As RoutedEventArgs) Handles btnShowCompleteList.Click
        RMAlarmHandler.ShowCompleteAlarmList()
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
