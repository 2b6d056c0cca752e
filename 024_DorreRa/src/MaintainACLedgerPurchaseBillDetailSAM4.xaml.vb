' A read-only WPF dialog that shows one purchase bill posting. The constructor copies the posting
' fields into labels and picks a radio button from the type code. It then looks up the matter's
' balances and shows them in a first column. For most type codes it also shows, in a second
' column, one balance with the gross value added. The IDialog members do nothing here, and the
' dialog closes from its Close button or the Escape key.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PurchaseBillDetailDialog
    Implements IDialog
#Region "Fields"
    ''' <summary>
    ''' Only stored and returned by the property; nothing in this class sets it.
    ''' </summary>
    Private _Cancelled As Boolean
#End Region

#Region "Properties"
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
#End Region

#Region "Methods"

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String _
                   , ByVal strType As String, ByVal StrOutlayCode As String, ByVal strMatter As String, ByVal strMatterDetails As String _
                   , ByVal strVatCode As String, ByVal strGrossValue As String, ByVal strVatValue As String, ByVal strNarrative As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Any exception from filling the labels, the lookup or the number conversions is logged
        ' and swallowed, so the dialog still opens with whatever was filled before the failure.
        Try
            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef
            ' Type O checks Outlay and C checks Client; every other code, including N, D and B,
            ' checks Office.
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

            ' this is temp code and may not be requried
            Dim dt As New DataTable()
            Dim paramList(0) As OleDbParameter
            ' The matter code is the only parameter passed to the named statement that ResCode
            ' returns.
            paramList(0) = New OleDbParameter("@MatterCode", strMatter)
            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetBillingDetails"), paramList)

            ' Only the first row is read; with no rows, both balance columns keep their designer
            ' content.
            If dt.Rows.Count > 0 Then
                ' A two-section format string: positives show two decimals, and negatives show in
                ' parentheses without a minus sign, so -5 becomes "(5.00)".
                Dim strnum As String = "########0.00;(########0.00)"
                lblbill1.Content = Convert.ToDouble(dt.Rows(0)("BillingAc")).ToString(strnum)
                lbloutlay1.Content = Convert.ToDouble(dt.Rows(0)("OutlayAc")).ToString(strnum)
                lblcurrent1.Content = Convert.ToDouble(dt.Rows(0)("ClientAc")).ToString(strnum)
                lblDeposit1.Content = Convert.ToDouble(dt.Rows(0)("ClientDepBal")).ToString(strnum)

                ' Type N leaves the second column empty; any other type fills exactly one
                ' second-column label.
                If strType = "N" Then
                Else
                    If strType = "C" Then
                        ' For example, ClientAc 100.5 with gross "20" shows "120.50". A gross
                        ' string that is not numeric throws here and is caught below.
                        lblcurrent2.Content = (Convert.ToDouble(dt.Rows(0)("ClientAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strnum)
                    ElseIf strType = "O" Then
                        lbloutlay2.Content = (Convert.ToDouble(dt.Rows(0)("OutlayAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strnum)
                    ElseIf strType = "D" Or strType = "B" Then
                        lblbill2.Content = (Convert.ToDouble(dt.Rows(0)("ClientDepBal").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strnum)
                    Else
                        lblDeposit2.Content = (Convert.ToDouble(dt.Rows(0)("BillingAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(strnum)
                    End If
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' Closing calls KillMyTimers, which has no body in this class.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub MaintainACLedgerPurchaseBillDetailSAM4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes the dialog the same way the Close button does.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub


#End Region

End Class
