' Shows a read-only dialog with the details of one ledger payment, filling labels straight from
' the strings passed to the constructor. The constructor also scales the window width by the
' application skin, looks up the matter's billing, outlay, client and deposit balances, and shows
' the balance that would result from adding the gross value. The dialog closes through the Close
' button or the Escape key, and the IDialog members other than Cancelled hold no logic.
Imports System.Windows
Imports System.Windows.Input

#If KHMain = True

Partial Public Class MaintainACLedgerPaymentDetailDialog
    Inherits Window
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Private _Cancelled As Boolean

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String,
            ByVal strType As String, ByVal StrOutlayCode As String, ByVal strMatter As String,
            ByVal strMatterDetails As String, ByVal strVatCode As String, ByVal strGrossValue As String, ByVal strVatValue As String,
            ByVal strNarrative As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim mySkinObj As KHSkins.AppSkin = Nothing
        ' The skin lookup is guarded so that a missing application, resource dictionary or key
        ' leaves the width as designed.
        If Application.Current IsNot Nothing AndAlso Application.Current.Resources IsNot Nothing AndAlso Application.Current.Resources.Contains("MyAppSkin") Then
            Try
                mySkinObj = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
            Catch ex As Exception
            End Try
        End If
        ' SizeFactor works as a percentage: a designed width of 800 with a factor of 90 becomes
        ' 720.
        If mySkinObj IsNot Nothing Then Me.Width = System.Math.Round(Width * mySkinObj.SizeFactor / 100, 0)

        Try
            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef
            ' Any type other than O or C checks the Office button, including D, B and N.
            If strType = "O" Then
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                rbtnClient.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If
            lblMatter.Text = strMatter
            lblVatCode.Text = strVatCode
            lblVatValue.Text = strVatValue
            lblNarrative.Text = strNarrative
            lblGrossValue.Text = strGrossValue

            Dim dtTable As New DataTable
            ' The matter code is passed as a parameter rather than joined into the SQL text.
            Dim aParms() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@MatterCode", strMatter)}
            dtTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetBillingDetails"),
                                                                   aParms)
            ' Negative amounts show in brackets with no minus sign, so -12.5 shows as (12.50) and
            ' 1234.5 as 1234.50.
            Dim strFormat As String = "########0.00;(########0.00)"
            ' With no row for the matter, the balance labels keep their designed text.
            If dtTable.Rows.Count > 0 Then
                lblbill1.Text = Convert.ToDouble(dtTable.Rows(0)("BillingAc")).ToString(strFormat)
                lbloutlay1.Text = Convert.ToDouble(dtTable.Rows(0)("OutlayAc")).ToString(strFormat)
                lblcurrent1.Text = Convert.ToDouble(dtTable.Rows(0)("ClientAc")).ToString(strFormat)
                lblDeposit1.Text = Convert.ToDouble(dtTable.Rows(0)("ClientDepBal")).ToString(strFormat)

                ' Type N leaves the second column of balances unset; otherwise one second-column
                ' label gets a balance plus the gross value, so a client balance of 100 and a
                ' gross of 25.50 shows 125.50.
                If strType <> "N" Then
                    If strType = "C" Then
                        lblcurrent2.Text = (Convert.ToDouble(dtTable.Rows(0)("ClientAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                    ElseIf strType = "O" Then
                        lbloutlay2.Text = (Convert.ToDouble(dtTable.Rows(0)("OutlayAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                    ElseIf strType = "D" Or strType = "B" Then
                        lblbill2.Text = (Convert.ToDouble(dtTable.Rows(0)("ClientDepBal").ToString) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                    Else
                        lblDeposit2.Text = (Convert.ToDouble(dtTable.Rows(0)("BillingAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strFormat)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A value that will not convert to a number, such as a blank gross value, throws; the
            ' error is logged, labels already set stay as they are, and the dialog still opens.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes the dialog the same way as the Close button.
    ''' </summary>
    Private Sub MaintainACLedgerPaymentDetail_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
#End If
