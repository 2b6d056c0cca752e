' A partial WPF window for requesting a cheque. It holds per-instance balance figures, payee and
' narrative text boxes and approver state, plus two cheque-amount limits shared by all instances.
' Each limit is loaded lazily from the database on first read and then cached. The IDialog members
' expose a settable Cancelled flag, while the accept and cancel handlers are empty.
Imports DevExpress.Xpf.Core
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window
    Implements IDialog

    Private mdClientCurBal As Double
    Private mdClientDepBal As Double
    Private mdOutlayBal As Double
    Private mdUnpostedClientCurBal As Double
    Private mdUnpostedClientDepBal As Double
    Private mdUnpostedOutlayBal As Double
    Private mdOutstandingOfficeCheques As Double
    Private mdOutstandingClientCheques As Double
    Private WithEvents mtxtPayee As System.Windows.Controls.TextBox
    Private WithEvents mtxtNarr As System.Windows.Controls.TextBox
    Private WithEvents mtxtLedgerNarr As System.Windows.Controls.TextBox
    Private Clientcode As String
    Private msChequeApprover As String
    Private chkbankflag As Boolean

    ''' <summary>
    ''' The value -1 means the limit has not been fetched yet. Any value of zero or more is returned
    ''' without querying again.
    ''' </summary>
    Private Shared mdMaximumClientChequeAmount As Double = -1
    Private Shared mdMaximumOfficeChequeAmount As Double = -1
    Private Shared ReadOnly Property MaximumClientChequeAmount() As Double
        Get
            If mdMaximumClientChequeAmount < 0 Then
                ' This is set before the query runs. A query error, an empty result or an
                ' unconvertible value therefore leaves the limit at 0, and the lookup is not
                ' retried.
                mdMaximumClientChequeAmount = 0
                Dim lds As DataSet = Nothing
                Try
                    ' Passes "C" to the stored query. The office property is identical except that
                    ' it passes "O" and caches into its own field.
                    lds = DBCode.FillDataSetWithoutTransactionStayConnected("GetMaximumChequeAmount", New String() {"C"})
                Catch

                End Try
                If Not (lds Is Nothing) Then
                    If Not (lds.Tables Is Nothing) Then
                        If (lds.Tables.Count > 0) Then
                            If Not (lds.Tables(0).Rows Is Nothing) Then
                                If (lds.Tables(0).Rows.Count > 0) Then
                                    Try
                                        ' Only the MaximumChequeAmount column of the first row is
                                        ' read. A value that CDbl cannot convert is swallowed and
                                        ' the limit stays at 0.
                                        mdMaximumClientChequeAmount = CDbl(lds.Tables(0).Rows(0).Item("MaximumChequeAmount"))
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If
                    ' The data set is disposed whether or not a usable row was found.
                    Try
                        lds.Dispose()
                    Catch
                    End Try
                    lds = Nothing
                End If
            End If
            Return mdMaximumClientChequeAmount
        End Get
    End Property

    Private Shared ReadOnly Property MaximumOfficeChequeAmount() As Double
        Get
            ' This uses the same sentinel logic as the client limit: -1 triggers one fetch, and
            ' failures leave 0.
            If mdMaximumOfficeChequeAmount < 0 Then
                mdMaximumOfficeChequeAmount = 0
                Dim lds As DataSet = Nothing
                Try
                    lds = DBCode.FillDataSetWithoutTransactionStayConnected("GetMaximumChequeAmount", New String() {"O"})
                Catch

                End Try
                If Not (lds Is Nothing) Then
                    If Not (lds.Tables Is Nothing) Then
                        If (lds.Tables.Count > 0) Then
                            If Not (lds.Tables(0).Rows Is Nothing) Then
                                If (lds.Tables(0).Rows.Count > 0) Then
                                    Try
                                        mdMaximumOfficeChequeAmount = CDbl(lds.Tables(0).Rows(0).Item("MaximumChequeAmount"))
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If
                    Try
                        lds.Dispose()
                    Catch
                    End Try
                    lds = Nothing
                End If
            End If
            Return mdMaximumOfficeChequeAmount
        End Get
    End Property

#Region "IDialog implementation for WPF"
    ''' <summary>
    ''' Backing field for Cancelled. Nothing in this class sets it, so only callers through IDialog
    ''' change it.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
#End Region

End Class
