' Opens drill-down alert lists from the client tab's financial figures. Each mouse-up handler
' builds a CaseAlertDialog from three values: an alert kind string, a scope string and a code. It
' then attaches the dialog to the hosting window and shows it without blocking. Every handler
' except the draft-invoices one uses the group scope with _ClientGroup, while the draft-invoices
' one uses the single-client scope with _ClientCode. The fields are read at click time, so
' whatever they hold then is what the dialog receives. Option Strict Off allows late binding and
' implicit narrowing conversions throughout this file.
Option Strict Off

Imports EvlavelData

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl

#Region "Code"
    ''' <summary>
    ''' Client code passed only to the draft-invoices dialog along with the KnowYourClient scope;
    ''' the handlers here read it but never change it.
    ''' </summary>
    Private _ClientCode As String
#End Region

#Region "Client Group Code"
    ''' <summary>
    ''' Client group code handed to every group-scoped dialog below; if it is Nothing or stale when
    ''' a figure is clicked, the dialog is built with that value as it stands.
    ''' </summary>
    Private _ClientGroup As String
#End Region

#Region "Financial Unit"
    ''' <summary>
    ''' Handlers in this region share one shape and differ only in the alert kind string passed as
    ''' the first argument, so adding a figure means copying the pattern with a new kind and a new
    ''' Handles target.
    ''' </summary>
    Private Sub tbFinancialUnitDormantMattersClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitDormantMattersClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("DormantMatter", "KnowYourClientGroup", _ClientGroup)
            ' Owner ties the dialog to the window hosting this control, so in WPF it stays above
            ' that window and closes along with it; GetWindow returns Nothing when the control is
            ' not in a window, which leaves the dialog unowned.
            search.Owner = Window.GetWindow(Me)
            ' Show rather than ShowDialog keeps the dialog modeless, so the handler returns at
            ' once and the user can keep several alert lists open side by side.
            search.Show()
        Catch ex As System.Exception
            ' Catching here stops an exception from the constructor or Show escaping the mouse
            ' event; the error is logged and nothing is shown to the user, so the click simply
            ' appears to do nothing.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitInvoiceDatePassedClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitInvoiceDatePassedClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("InvoiceDatePassed", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitNoEstimateFeeClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitNoEstimateFeeClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("NoEstimateFee", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitApproachingEstimateFeeClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitApproachingEstimateFeeClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("ApproachingEstimateFee", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitNoEstimateGivenClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitNoEstimateGivenClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("NoEstimateGiven", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitApproachingLockedUpClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitApproachingLockedUpClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("ApproachingLockedUp", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialUnitOutstandingInvoicesClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitOutstandingInvoicesClientGroup.MouseUp
        Try
            ' Kind OSInvoices is also used by the average debtor days and value outstanding
            ' figures, so all three open the dialog with identical arguments.
            Dim search As New CaseAlertDialog("OSInvoices", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub tbFinancialUnitAverageDebtorDaysClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitAverageDebtorDaysClientGroup.MouseUp
        Try
            ' Reuses the OSInvoices kind, so clicking this figure shows the same list as clicking
            ' the outstanding invoices figure.
            Dim search As New CaseAlertDialog("OSInvoices", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

#Region "Financial Money"
    ''' <summary>
    ''' Money figures follow the same group-scoped pattern; several of them map onto a shared kind,
    ''' so different figures can open identical dialogs.
    ''' </summary>
    Private Sub tbFinancialMoneyFeesYTDClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyFeesYTDClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("FeesYTD", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyFeesLastQuarterClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyFeesLastQuarterClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("FeesLastQuarter", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyDebtBalClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyDebtBalClientGroup.MouseUp
        Try
            ' Kind CurrentBalance is shared by the debt, outlay, client current and client deposit
            ' balance figures, so all four construct the dialog with exactly the same arguments.
            Dim search As New CaseAlertDialog("CurrentBalance", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyOutlayBalClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyOutlayBalClientGroup.MouseUp
        Try
            ' Same CurrentBalance kind as the debt balance figure above; nothing passed to the
            ' dialog tells it which balance was clicked.
            Dim search As New CaseAlertDialog("CurrentBalance", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyClientCurBalClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyClientCurBalClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("CurrentBalance", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyClientDepBalClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyClientDepBalClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("CurrentBalance", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyWIPClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyWIPClientGroup.MouseUp
        Try
            Dim search As New CaseAlertDialog("WIP", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyChargeLastMonthClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyChargeLastMonthClientGroup.MouseUp
        Try
            ' The charged-last-month figure opens the TimeRecLastMonth kind, whose name differs
            ' from the figure's own name.
            Dim search As New CaseAlertDialog("TimeRecLastMonth", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyValueOSClientGroup_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyValueOSClientGroup.MouseUp
        Try
            ' Value outstanding opens OSInvoices as well, matching the outstanding invoices and
            ' average debtor days figures.
            Dim search As New CaseAlertDialog("OSInvoices", "KnowYourClientGroup", _ClientGroup)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub tbFinancialMoneyDraftInvoices_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyDraftInvoices.MouseUp
        Try
            ' This is the only handler scoped to a single client: it passes the KnowYourClient
            ' scope with _ClientCode rather than the group scope with _ClientGroup, so the dialog
            ' receives the client code instead of the group code.
            Dim search As New CaseAlertDialog("DraftInvoices", "KnowYourClient", _ClientCode)
            search.Owner = Window.GetWindow(Me)
            search.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
#End Region
End Class
