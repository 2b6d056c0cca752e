' Displays one invoice ledger line in a read-only window. The constructor copies the passed
' strings into labels, adds net and VAT to get a gross figure, and ticks the radio button that
' matches the type code. The window closes through its button, the Escape key, or the IDialog
' accept and cancel methods. Only the accept and cancel methods set Cancelled before closing.
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class InvoiceDetailDialog
    Inherits System.Windows.Window
    Implements IDialog

    Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strFE As String,
            ByVal strVatCode As String, ByVal strVATRate As String, ByVal strNetvalue As String, ByVal strNominalAc As String,
            ByVal strType As String, ByVal strVat As String, ByVal strNarrative As String, ByVal strMatter As String,
            ByVal strPreBilledOutlays As String)

        MyBase.New()
        InitializeComponent()

        Me.lblPostingRef.Text = strPostingReference
        Me.lblDate.Text = strDate
        Me.lblRef.Text = strRef
        Me.lblFE.Text = strFE
        Me.lblVatCode.Text = strVatCode
        Me.lblNetvalue.Text = strNetvalue
        Me.lblNominalAc.Text = strNominalAc
        Me.lblVat.Text = strVat
        Me.lblNarrative.Text = strNarrative
        Me.lblVATRate.Content = strVATRate

        ' If either string will not convert to a Decimal, for example when it is empty, the error
        ' is swallowed and lblGross keeps its designer text.
        Try
            Dim decNetValue As Decimal = Convert.ToDecimal(strNetvalue)
            Dim decVAT As Decimal = Convert.ToDecimal(strVat)
            ' For example, "100.00" plus "20.00" gives "120.00".
            Me.lblGross.Text = (decNetValue + decVAT).ToString
        Catch ex As Exception
        End Try

        ' The match is case-sensitive, so any code other than F, O or M leaves the radio buttons
        ' as designed.
        Select Case strType
            Case "F"
                Me.rbtnFee.IsChecked = True

            Case "O"
                Me.rbtnOutlay.IsChecked = True
                Me.chkPreBilledOutlay.Visibility = Windows.Visibility.Visible
                ' Both "y" and "Y" tick the box.
                If strPreBilledOutlays.ToLower = "y" Then
                    Me.chkPreBilledOutlay.IsChecked = True
                End If

            Case "M"
                Me.rbtnMiscOutlay.IsChecked = True
        End Select
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        ' Cancelled is left unchanged here, so it stays False unless HandleCancel ran.
        Me.Close()
    End Sub

    Private Sub MaintainACLedgerInvoiceDetailSAM4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

#Region "IDialog Members"

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Cancelled is set before Close so a caller that reads it after the window closes sees the
    ''' outcome.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' This method and SaveWindowState are empty, so calls to them through IDialog have no effect.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

#End Region

End Class
