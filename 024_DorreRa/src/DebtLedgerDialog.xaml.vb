Imports System.Windows
Imports System.Windows.Interop

Public Class DebtLedgerWindow
	Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    
    Public Sub HandleCancel() Implements IDialog.HandleCancel
		' if you need to do something like display a "reminder" dialog and stop them from immediately closing
		' handle it here
	End Sub
	
	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		' if you need to do something like display a "reminder" dialog and stop them from immediately closing
		' handle it here
	End Sub
	
	''' <summary>
	''' The page is reloaded here as well as in the constructor, so it loads twice per opening.
	''' </summary>
	Private Sub AfterLoad() Implements IDialog.AfterLoad
		' add the page-specific call to actually reload the page 
		oDebtLedgerPage.ReloadPage()
	End Sub

    Private mbFirstActivationDone As Boolean
    Private mnAction As DebtLedgerAction

    Enum DebtLedgerAction
        DebtLedger
        PostInterest
        PostCost
        PostPayment
    End Enum

    ''' <summary>
    ''' The action is only stored here because the posting waits for the first activation.
    ''' </summary>
    Public Sub New(nDebtLedgerAction As DebtLedgerAction)
		mbFirstActivationDone = False
		mnAction = nDebtLedgerAction
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        oDebtLedgerPage.ReloadPage()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Activated fires every time the window regains focus. The flag limits the requested posting
    ''' to the first activation, after the window is shown. DebtLedger starts no posting.
    ''' </summary>
    Private Sub DebtLedgerDialog_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Not mbFirstActivationDone Then
            mbFirstActivationDone = True
            Select Case mnAction
                Case DebtLedgerAction.PostCost
                    oDebtLedgerPage.DoPostCost()
                Case DebtLedgerAction.PostInterest
                    oDebtLedgerPage.DoPostInterest()
                Case DebtLedgerAction.PostPayment
                    oDebtLedgerPage.DoPostPayment()
            End Select

        End If
    End Sub
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Runs on every close path, so the page is disposed whether or not anything was posted.
        oDebtLedgerPage.Dispose()
		KillMyTimers(True)
    End Sub
    ' implement boilerplate dialog methods
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
End Class
