Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Shows a notification message for one matter and can write it to that matter's ledger as a
''' comment. Most IDialog hooks here are empty.
''' </summary>
Class MaintenanceNotificationDialog
    Implements IDialog

    ''' <summary>
    ''' None of the close paths in this file set this, so Insert, Close and Escape all leave it
    ''' unchanged.
    ''' </summary>
    Private _Cancelled As Boolean

    ''' <summary>
    ''' Matter Number of Matter this dialog is being used on.
    ''' </summary>
    Private _sMatter As String

    ''' <summary>
    ''' Logged result of dialog.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Matter Number of Matter this dialog is being used on.
    ''' </summary>
    Public Property sMatter As String
        Get
            Return Me._sMatter
        End Get
        Set(value As String)
            Me._sMatter = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing to do on cancel.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    ''' <summary>
    ''' Nothing to do on accept.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' No code in current version.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' Set up expected screen items.
    ''' </summary>
    Public Sub New(ByVal iType As Integer, ByVal strTitle As String, ByVal strMatter As String, ByVal strMessage As String)

        ' Load the form
        Me.InitializeComponent()

        'set the message
        txtMessage.Text = strMessage

        ' Set title, matter and date
        Me.MaintainNotification.Title = strTitle

        ' Save off correct matter
        sMatter = strMatter

        'date picker date = today
        Me.oCommentDate.EditValue = Date.Today
    End Sub

    ''' <summary>
    ''' We don't have anything in this window to run a preview. If we wanted to add that this would be the place we would kill the timers.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' Clean up and close window properly.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Every close path (Insert, Close, Escape) runs through here.
        Me.KillMyTimers(True)
    End Sub

    ''' <summary>
    ''' Nothing is persisted, so the window opens with its default layout each time.
    ''' </summary>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

        'we don't save state for things like this
    End Sub

    ''' <summary>
    ''' Add text entered in dialog as a matter ledger comment.
    ''' </summary>
    Private Sub btn_Insert_Click(sender As Object, e As RoutedEventArgs)
        ' Any failure, including the cast of the returned reference, is logged and the dialog
        ' stays open, so the typed message is kept.
        Try
            Dim aoParam() As System.Data.OleDb.OleDbParameter

            'write matter comment
            aoParam = New System.Data.OleDb.OleDbParameter() {
                                                            New System.Data.OleDb.OleDbParameter("@MATTER", Me.sMatter),
                                                            New System.Data.OleDb.OleDbParameter("@DATE", If(Me.oCommentDate.DateTime.HasValue, Me.oCommentDate.DateTime, "")),
                                                            New System.Data.OleDb.OleDbParameter("@REF", CurrentUser.msCurrentHandlerName),
                                                            New System.Data.OleDb.OleDbParameter("@COMMENT", Me.txtMessage.Text.Trim)
                                                              }
            ' The reference number of the new ledger row is handed to the ledger page.
            ACLedgerPageSAM4.oRefNumber = CInt(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("AddMatterLedgerComment"), aoParam, True))
            ' Reached only after the insert returns, so the window closes only on a successful
            ' save.
            Me.Close()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' close dialog
    ''' </summary>
    Private Sub btn_Close_Click(sender As Object, e As RoutedEventArgs) Handles btn_Close.Click
        ' Closes without writing a ledger comment.
        Me.Close()
    End Sub


    ''' <summary>
    ''' Close the dialog when Escape is pressed.
    ''' </summary>
    Private Sub MaintainNotification_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape discards the message just like the Close button.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
