' A dialog that wraps a page control and returns the associate code and name the page reports. The
' Select button forwards to the page's DoSelect. When the page raises SelectedCaseAssociate, both
' values are stored and the dialog accepts and closes. Cancelled stays False unless HandleCancel
' runs, so only the Cancel button marks the result as cancelled.
Imports System.Windows
Public Class SelectProfessional : Implements IDialog
    Public Property sSelectedAssociate As String
    Public Property sSelectedNameComp As String
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Refreshes the page's contents each time the dialog finishes loading.
        oPage.ReloadPage()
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

    ''' <summary>
    ''' Both results start as empty strings, so a caller reading them after a cancel gets empty
    ''' text, not Nothing.
    ''' </summary>
    Public Sub New()
        sSelectedAssociate = String.Empty
        sSelectedNameComp = String.Empty
        InitializeComponent()
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Stores the code and name, then closes the dialog as accepted.
    ''' </summary>
    Private Sub oPage_SelectedCaseAssociate(sCode As String, sNameComp As String) Handles oPage.SelectedCaseAssociate
        sSelectedAssociate = sCode
        sSelectedNameComp = sNameComp
        HandleAccepted()
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnSelect.Click
        oPage.DoSelect()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub
End Class
