' Edits a brief's title, description and author, and shows its location and creation and publish
' dates without saving them. The caller assigns oBrf before AfterLoad; if it is Nothing, every
' field stays blank. The OK and Cancel buttons and the Escape key route through HandleAccepted and
' HandleCancel, so the IDialog entry points and the UI share one path. Accepting writes through
' UpdateBriefSettings and copies the text back into oBrf only when at least one row is reported
' affected.
Imports System.ComponentModel
Imports System.Windows
Imports KHSkins

Public Class BriefPropertiesDialog
    Implements IDialog
    Implements IDisposable
    Public Property oBrf As BriefInfo = Nothing
    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled

    Private disposedValue As Boolean

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' The brief ID, name, description and author are passed positionally; a result below one
        ' keeps the dialog open, shows no message and leaves oBrf unchanged.
        If DBCode.ExecuteNonQueryStayConnected("UpdateBriefSettings", oBrf.ID.ToString, txtBABriefName.Text, _
                                                txtBABriefDescription.Text, txtBABriefAuthor.Text) >= 1 Then
            oBrf.TITLE = txtBABriefName.Text
            oBrf.DESCRIPTION = txtBABriefDescription.Text
            oBrf.Author = txtBABriefAuthor.Text
            Me.Cancelled = False
            Me.Close()
        End If
    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        If oBrf IsNot Nothing Then
            txtBABriefName.Text = oBrf.TITLE
            txtBABriefDescription.Text = oBrf.DESCRIPTION
            txtBABriefLocation.Text = oBrf.Location
            txtBABriefAuthor.Text = oBrf.Author
            ' Both dates display as two-digit day, abbreviated month name and four-digit year.
            txtBriefCreated.Text = Format$(oBrf.CreationDate, "dd MMM yyyy")
            txtBriefPublished.Text = Format$(oBrf.PublishDate, "dd MMM yyyy")
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' With blob storage the location label and box are collapsed, so they take no layout
        ' space.
        If DorreRa.Globals.UseAzureBlobStorage Then
            Me.tbBABriefLocation.Visibility = Visibility.Collapsed
            Me.txtBABriefLocation.Visibility = Visibility.Collapsed
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Handles the click event for the btnCancel control.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' Handles the click event for the btnOk control.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()

    End Sub

    ''' <summary>
    ''' Escape runs the same cancel path as the Cancel button.
    ''' </summary>
    Private Sub DocManagerBriefProperties_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Input.Key.Escape Then
            HandleCancel()
        End If
    End Sub
End Class
