' Lets the user rename the brief section held in oSec. AfterLoad copies the current name into the
' text box, and activating the window selects that text so typing replaces it. OK sends the
' section ID and the new text to the RenameBriefSection command. Only when that command reports at
' least one affected row does the item's Section change, Cancelled become False and the window
' close. Callers read Cancelled after the dialog closes.
Imports System.ComponentModel
Imports System.Windows

Partial Public Class BriefSectionNameDialog
    Implements IDialog
    Implements IDisposable


    Private _oSec As BriefSectionItem
    Public Property oSec As BriefSectionItem
        Get
            Return _oSec
        End Get
        Set(ByVal value As BriefSectionItem)
            _oSec = value
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so closing the window any way other than a successful OK counts as a cancel.
    ''' </summary>
    Private _Cancelled As Boolean = True
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set
            _Cancelled = Value
        End Set
    End Property

    Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        ' oSec must be assigned before AfterLoad runs, because its Section is read here without a
        ' null check.
        txtSectionName.Text = oSec.Section

    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub DocManagerSetBriefSectionName_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        txtSectionName.SelectionStart = 0
        txtSectionName.SelectionLength = txtSectionName.Text.Length
        txtSectionName.Focus()
    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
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
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls


    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        Dim strBriefName As String = txtSectionName.Text

        ' If no rows are affected, the dialog stays open and oSec is unchanged, so the user can
        ' retry or cancel.
        If (DBCode.ExecuteNonQueryStayConnected("RenameBriefSection", {oSec.SectionID.ToString, strBriefName}) > 0) Then

            ' Updated only after the database accepts the rename, which keeps the in-memory item
            ' in step with the stored one.
            oSec.Section = strBriefName

            Cancelled = False

            Me.Close()

        End If

    End Sub

End Class
