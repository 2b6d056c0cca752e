' Shows a read-only WPF dialog with the details of one ledger payment, alongside the matter's
' current account balances from a billing-details query. The constructor does all the work: it
' scales the window width by the active skin, fills the labels from its string arguments, and then
' computes one projected balance by adding the gross value to the matching current balance. The
' IDialog members are empty, and the window closes through the Close button, the Escape key or the
' normal close.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class LedgerPaymentDetailDialog
    Inherits Window
    Implements IDialog

#Region " Implementation of IDialog "

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Left empty because the dialog only displays data, so there is nothing to undo or commit.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

#End Region

    Public Sub New(ByVal strPostingReference As String, _
                   ByVal strDate As String, _
                   ByVal strRef As String, _
                   ByVal strType As String, _
                    ByVal StrOutlayCode As String, _
                   ByVal strMatter As String, _
                   ByVal strMatterDetails As String, _
                   ByVal strVatCode As String, _
                   ByVal strGrossValue As String, _
                    ByVal strVatValue As String, _
                   ByVal strNarrative As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        ' * Modify dialog proportions according to selected skin
        Dim objAppSkin As AppSkin = Nothing
        ' Each step is checked so that no null reference occurs when no application or skin
        ' resource is present; without a skin the designer width stays as it is.
        If (Not Application.Current Is Nothing AndAlso
           Not Application.Current.Resources Is Nothing AndAlso
           Application.Current.Resources.Contains("MyAppSkin")) Then
            ' A resource that fails to load or cast leaves objAppSkin as Nothing, which skips the
            ' resize.
            Try
                objAppSkin = TryCast(Application.Current.Resources("MyAppSkin"), AppSkin)
            Catch
            End Try
        End If
        If (Not objAppSkin Is Nothing) Then
            ' SizeFactor is a percentage; for example, a width of 600 with a factor of 120 becomes
            ' 720.
            Me.Width = Math.Round(Me.Width * objAppSkin.SizeFactor / 100, 0)
        End If
        Try

            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef
            ' The type code chooses the radio button: "O" for outlay, "C" for client, and any
            ' other value, including "D", "B" or an empty string, for office.
            If strType = "O" Then
                Me.rbtnOutlay.IsChecked = True
            Else
                If strType = "C" Then
                    Me.rbtnClient.IsChecked = True
                Else
                    Me.rbtnOffice.IsChecked = True
                End If
            End If
            lblMatter.Text = strMatter
            lblVatCode.Text = strVatCode
            lblVatValue.Text = strVatValue
            lblNarrative.Text = strNarrative
            lblGrossValue.Text = strGrossValue

            Dim dt As New DataTable
            Dim objParams() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@MatterCode", strMatter)}
            dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetBillingDetails"), objParams)
            ' Negative amounts are shown in brackets with two decimals, so -12.5 displays as
            ' "(12.50)".
            Dim strFormat As String = "########0.00;(########0.00)"

            ' Only the first row is used; with no rows, every balance label keeps its designer
            ' text.
            If dt.Rows.Count > 0 Then

                Me.lblbill1.Text = Convert.ToDouble(dt.Rows(0).Item("BillingAc")).ToString(strFormat)
                Me.lbloutlay1.Text = Convert.ToDouble(dt.Rows(0).Item("OutlayAc")).ToString(strFormat)
                Me.lblcurrent1.Text = Convert.ToDouble(dt.Rows(0).Item("ClientAc")).ToString(strFormat)
                Me.lblDeposit1.Text = Convert.ToDouble(dt.Rows(0).Item("ClientDepBal")).ToString(strFormat)
                ' "N" shows the current balances only, with no projected column.
                If strType <> "N" Then
                    If strType = "C" Then
                        ' A client balance of 100 and a gross value of "25.5" give 125.50. A
                        ' non-numeric gross value throws here, and the labels set earlier remain
                        ' filled.
                        lblcurrent2.Text = (Convert.ToDouble(dt.Rows(0).Item("ClientAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                    Else
                        If strType = "O" Then
                            Me.lbloutlay2.Text = (Convert.ToDouble(dt.Rows(0).Item("OutlayAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                        Else
                            If strType = "D" Or strType = "B" Then
                                Me.lblbill2.Text = (Convert.ToDouble(dt.Rows(0).Item("ClientDepBal").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                            Else
                                Me.lblDeposit2.Text = (Convert.ToDouble(dt.Rows(0).Item("BillingAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strFormat)

                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' The error is logged and the dialog still opens with whatever was filled in before
            ' the failure.
            Application.LogHandledError(ex)
        End Try

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Calls the IDialog timer cleanup on close. It is empty here, but any cleanup added to it will
    ''' run whenever the window closes.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub MaintainACLedgerPaymentDetailSAM4_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog in the same way as the Close button.
        If e.Key = Key.Escape Then Me.Close()
    End Sub
End Class
