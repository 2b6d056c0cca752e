Imports System.Windows

''' <summary>
''' The handler codes (master Handlers), opened from the Maintenance ribbon's Handler Codes. A new
''' handler code is made by the new user dialog, which also sets its logon and privileges.
''' </summary>
Public Class HandlerCodesDialog
    Implements IDialog

    Private moTable As MasterCodeTable

#Region "Dialog Support"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The grid is first filled here, after the dialog has loaded.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        moTable.LoadGrid()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
        moTable = New MasterCodeTable(Me, "Handlers", gvHandlers, AddressOf AddCode, Nothing)
    End Sub

    ''' <summary>The new user dialog names the code it added; the grid is then reloaded on it.</summary>
    Private Sub AddCode()
        Dim oNewUser As New NewUserDialog With {.Owner = Me}
        oNewUser.ShowDialog()
        If Not oNewUser.Cancelled AndAlso Not String.IsNullOrEmpty(oNewUser.NewlyAddedUser) Then
            moTable.LoadGrid()
            moTable.SelectCode(oNewUser.NewlyAddedUser)
        End If
    End Sub

End Class
