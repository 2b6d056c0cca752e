' Shows one bank transfer ledger entry in a read-only WPF dialog. The constructor does all the
' work: it copies the passed strings into labels, picks a radio button from a one-letter type
' code, and loads the matter's account balances from the database. Most IDialog members are empty.
' Only Cancelled keeps a value. The close button and the Escape key both just close the window.
Imports System.Windows

Public Class BankTransferDetailDialog2
    Implements IDialog
#Region "Private variables"
    Private _Cancelled As Boolean
#End Region

#Region "IDialog methods & properties"


    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#End Region


    ''' <summary>
    ''' Any exception is logged and swallowed, so the dialog still opens. Labels set before the
    ''' failing step keep their values, and later ones stay at their defaults. A failing step could
    ''' be a gross value that is not numeric or a database error.
    ''' </summary>
    Public Sub New(ByVal strPostingReference As String,
                   ByVal strDate As String,
                   ByVal strRef As String,
                   ByVal strType As String,
                   ByVal StrOutlayCode As String,
                   ByVal strMatter As String,
                   ByVal strMatterDetails As String,
                   ByVal strGrossValue As String,
                   ByVal strNarrative As String,
                   ByVal strVatValue As String,
                   ByVal strFEE As String)

        InitializeComponent()
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 550, 370)


        Try

            lblPostingRef.Content = strPostingReference
            lblDate.Content = strDate
            lblRef.Content = strRef
            lblFE.Content = strFEE

            ' Only "O", "C" and "D" map to specific buttons. Any other code, including an empty
            ' string, selects the office button.
            If strType = "O" Then
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                rbtnClient.IsChecked = True
            ElseIf strType = "D" Then
                rbtnDebetor.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If

            lblMatter.Content = strMatter
            lNarrative.Text = strNarrative
            ' Negatives appear in brackets: -12.3 shows as "(12.30)", 1234.5 as "1234.50", and
            ' zero as "0.00".
            Dim strfmtNumeric As String = "########0.00;(########0.00)"
            lblValue.Content = Convert.ToDouble(strGrossValue).ToString(strfmtNumeric)



            Dim dt As New System.Data.DataTable

            Dim params(0) As System.Data.OleDb.OleDbParameter
            params(0) = New System.Data.OleDb.OleDbParameter("@MatterCode", strMatter)
            ' Only the first returned row is used.
            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetBillingDetails"), params)

            If (dt.Rows.Count > 0) Then
                lblbill1.Content = Convert.ToDouble(dt.Rows(0)("BillingAc")).ToString(strfmtNumeric)
                lbloutlay1.Content = Convert.ToDouble(dt.Rows(0)("OutlayAc")).ToString(strfmtNumeric)
                lblcurrent1.Content = Convert.ToDouble(dt.Rows(0)("ClientAc")).ToString(strfmtNumeric)
                lblDeposit1.Content = Convert.ToDouble(dt.Rows(0)("ClientDepBal")).ToString(strfmtNumeric)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnClose.Click

        Me.Close()

    End Sub

    Private Sub MaintainACLedgerBankTransferDetail_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        ' Escape gives the same result as the close button.
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If

    End Sub
End Class
