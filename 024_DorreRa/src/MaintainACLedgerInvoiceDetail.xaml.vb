' Shows one ledger invoice line in a dialog, with each value passed in as text and shown unchanged
' in a label. The type code picks one of two radio buttons. Callers learn how the dialog ended
' through Cancelled, which is set only by HandleAccepted and HandleCancel.
Imports System.Windows
Imports System.Windows.Input

Public Class InvoiceDetailDialog2
    Implements IDialog
    ''' <summary>
    ''' Each argument is assigned straight to a label's Content, with no formatting or validation.
    ''' </summary>
    Public Sub New(ByVal strPostingReference As String _
                   , ByVal strDate As String _
                   , ByVal strRef As String _
                   , ByVal strFE As String _
                   , ByVal strVatCode As String _
                   , ByVal strNetvalue As String _
                   , ByVal strNominalAc As String _
                   , ByVal strType As String _
                   , ByVal strVat As String _
                   , ByVal strNarrative As String _
                   , ByVal strMatter As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lblPostingRef.Content = strPostingReference
        lblDate.Content = strDate
        lblRef.Content = strRef
        lblFE.Content = strFE
        lblVatCode.Content = strVatCode
        lblNetvalue.Content = strNetvalue
        lblNominalAc.Content = strNominalAc
        lblVat.Content = strVat
        lblNarrative.Content = strNarrative
        lblMatter.Content = strMatter

        ' The match is exact and case-sensitive, so "o", an empty string or Nothing all select
        ' Fee.
        If strType = "O" Then
            rbtnOutlay.IsChecked = True
        Else
            rbtnFee.IsChecked = True
        End If

    End Sub

#Region " IDialog Implementation "

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' An auto-property, so it reads False until one of the handlers below sets it.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        Cancelled = False
        ' Cancelled is set before closing so a caller reading it afterwards sees the outcome.
        Close()

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

        Cancelled = True
        Close()

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

#Region " Form Controls "

    ''' <summary>
    ''' Closes without touching Cancelled, so it keeps its current value, False unless HandleCancel
    ''' ran.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub MaintainACLedgerInvoiceDetail_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes the dialog the same way as the close button.
        If e.Key = Key.Escape Then Close()
    End Sub

#End Region

End Class
