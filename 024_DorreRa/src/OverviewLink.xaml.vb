' A dashboard user control that shows the current handler's name and today's date, relabels its
' tiles with the configured case, client and matter terms, and turns mouse clicks on those tiles
' into detail views. Clicks on task tiles call loadTaskPage with a task category name. Clicks on
' case and finance tiles call showCaseAlertDialog with a field key, which opens a non-modal
' CaseAlertDialog owned by the hosting window. The host drives the control through ICenterForm:
' RefreshDataContext applies the current user's control access, and ReloadPage refreshes the
' header and task chart while the control is visible. KPIParametersSet checks the global KPI
' settings in a fixed order and reports the first problem it finds.
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.NavBar
Imports EvlavelData
Imports DevExpress.Xpf.Docking
Imports System.Windows

Partial Public Class MyOverviewLink
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm


    ''' <summary>
    ''' Declared WithEvents so that any method with a Handles clause for this timer is attached to
    ''' its events whenever the field is assigned.
    ''' </summary>
    Private WithEvents timerSave As Windows.Forms.Timer
    ''' <summary>
    ''' Also declared WithEvents, so Handles clauses for the parent window's events follow whatever
    ''' window is stored here.
    ''' </summary>
    Private WithEvents _parentWindow As Window

    ''' <summary>
    ''' Sets up the labels and finance visibility once, at construction, from the global label
    ''' settings and the user's accounts flag.
    ''' </summary>
    Public Sub New()
        ' This is a shared DevExpress setting, so it affects every grid in the process. It is set
        ' before InitializeComponent so the grids created from the XAML already see it.
        DevExpress.Xpf.Grid.DataControlBase.AllowInfiniteGridSize = True
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Both plural labels come from the "NoOf" resource key, with the case or client label
        ' passed as the second argument. They are reused by several tiles below.
        Dim MatterLabelPlural = ResCode.GetResourceString("NoOf", Globals.CaseLabel)
        Dim clientLabelPlural = ResCode.GetResourceString("NoOf", Globals.ClientLabel)
        ' Replace only changes the text if the XAML caption contains the exact phrase "No. of
        ' cases". If the caption was worded differently, it is left as it is.
        tbexpeddate.Text = tbexpeddate.Text.Replace("No. of cases", MatterLabelPlural)
        ' Unlike the Replace calls, this builds the whole caption and discards the XAML text. For
        ' example, a plural label "No. of Matters" and a fee label "Estimate" give "No. of Matters
        ' with no Estimate".
        tbnoestgiven.Text = MatterLabelPlural & " with no " & Globals.EstimatedFeeLabel
        tbnoestimategiven.Text = tbnoestimategiven.Text.Replace("No. of cases", MatterLabelPlural)
        tbappestfee.Text = MatterLabelPlural & " approaching " & Globals.EstimatedFeeLabel
        tbcaselockup.Text = tbcaselockup.Text.Replace("No. of cases", MatterLabelPlural)
        ' Same substitution as the case tiles, but it uses the client plural and looks for the
        ' phrase "No. of clients".
        tbMoneyLaunderingchecks.Text = tbMoneyLaunderingchecks.Text.Replace("No. of clients", clientLabelPlural)
        ' "%01" is a placeholder in the XAML caption that is filled with the singular matter
        ' label.
        tbEffectivelyCompleted.Text = tbEffectivelyCompleted.Text.Replace("%01", Globals.MatterLabel)
        ' bdrHideFinance is made visible only for users who are not accounts users. For accounts
        ' users it keeps whatever visibility the XAML gives it.
        If Not Globals.AccountsUser Then
            bdrHideFinance.Visibility = Windows.Visibility.Visible
        End If
        ' The dock manager is put into its initialization state before GetView runs.
        dockManager1.BeginInit()

        GetView()

    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Reapplies the current user's access rules to this control's children. The host can call
        ' it whenever the user or permissions change.
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' All refresh work is skipped while the control is hidden, so a hidden dashboard does not
        ' reload its task chart.
        If Me.Visibility = Windows.Visibility.Visible Then
            Dim ofrmMain As DatabaseWindow = Window.GetWindow(Me)
            Me.UserName.Text = CurrentUser.msCurrentHandlerName
            ' DayOfWeek.ToString gives the enum name, such as "Monday", regardless of culture,
            ' while ToShortDateString follows the current culture's short date format.
            Me.Todaydate.Text = Now.Date.DayOfWeek.ToString & ", " & Now.Date.ToShortDateString
            Me.LoadTaskChart()
        End If

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    ''' <summary>
    ''' Each task tile passes a fixed category name to loadTaskPage. These strings must match the
    ''' names loadTaskPage recognises.
    ''' </summary>
    Private Sub tbOverdue_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbOverdue.MouseUp
        loadTaskPage("Overdue Task")
    End Sub

    Private Sub tbOutstanding_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbOutstanding.MouseUp
        loadTaskPage("Outstanding Task")
    End Sub

    Private Sub tbCritical_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbCritical.MouseUp
        loadTaskPage("Critical Tasks")
    End Sub


    Private Sub tbCourt_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbCourt.MouseUp
        loadTaskPage("Court Dates")
    End Sub

    Private Sub tbHighPriority_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbHighPriority.MouseUp
        loadTaskPage("High Priority")
    End Sub

    Private Sub tbPhonemessage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbPhonemessage.MouseUp
        loadTaskPage("Phone Message")
    End Sub

    ''' <summary>
    ''' Each case and finance tile passes a fixed field key to showCaseAlertDialog. The key is
    ''' forwarded unchanged to CaseAlertDialog, so spelling changes here change which view opens.
    ''' </summary>
    Private Sub tbopenmatter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbopenmatter.MouseUp
        showCaseAlertDialog("OpenMatter")
    End Sub

    Private Sub tbdormatmatter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbdormatmatter.MouseUp
        showCaseAlertDialog("DormantMatter")
    End Sub

    Private Sub tbexpeddate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbexpeddate.MouseUp
        showCaseAlertDialog("InvoiceDatePassed")
    End Sub

    Private Sub tbnoestgiven_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbnoestgiven.MouseUp
        showCaseAlertDialog("NoEstimateFee")
    End Sub

    Private Sub tbappestfee_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbappestfee.MouseUp
        showCaseAlertDialog("ApproachingEstimateFee")
    End Sub

    Private Sub tbcaselockup_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbcaselockup.MouseUp
        showCaseAlertDialog("ApproachingLockedup")
    End Sub

    Private Sub tbMoneyLaunderingchecks_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbMoneyLaunderingchecks.MouseUp
        showCaseAlertDialog("MoneyLanderingChecks")
    End Sub

    Private Sub tbnoestimategiven_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbnoestimategiven.MouseUp
        showCaseAlertDialog("NoEstimateGiven")
    End Sub

    Private Sub tbOsinvoice_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbOsinvoice.MouseUp
        showCaseAlertDialog("OSInvoice")
    End Sub

    Private Sub tbWIP_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbWIP.MouseUp
        showCaseAlertDialog("WIP")
    End Sub

    ''' <summary>
    ''' The statute date caption and its value tile (below) both open the same "StatuteDate" view,
    ''' so clicking either has the same effect.
    ''' </summary>
    Private Sub tbstatutedate_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbstatutedate.MouseUp
        showCaseAlertDialog("StatuteDate")
    End Sub

    Private Sub tbstatutedatevalue_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbstatutedatevalue.MouseUp
        showCaseAlertDialog("StatuteDate")
    End Sub

    ''' <summary>
    ''' As with statute dates, the undertakings caption and its value tile share the "Undertakings"
    ''' key.
    ''' </summary>
    Private Sub tbundertaking_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbundertaking.MouseUp
        showCaseAlertDialog("Undertakings")
    End Sub

    Private Sub tbundertakingvalue_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbundertakingvalue.MouseUp
        showCaseAlertDialog("Undertakings")
    End Sub

    Private Sub tboutlaybalance_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tboutlaybalance.MouseUp
        showCaseAlertDialog("OutlayBalance")
    End Sub

    ''' <summary>
    ''' The four fee tiles that follow differ only in the period text embedded in the key: current
    ''' month, last month, year to date, last year, and last year to date.
    ''' </summary>
    Private Sub tbfeesissuedcurmonth_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbfeesissuedcurmonth.MouseUp
        showCaseAlertDialog("Fees Issued Current Month")
    End Sub

    Private Sub tbfeesissuedlastmonth_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbfeesissuedlastmonth.MouseUp
        showCaseAlertDialog("Fees Issued Last Month")
    End Sub

    Private Sub tbfeesissuedyeartodate_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbfeesissuedyeartodate.MouseUp
        showCaseAlertDialog("Fees Issued Year to Date")
    End Sub

    Private Sub tbFeesIssuedLastYear_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbFeesIssuedLastYear.MouseUp
        showCaseAlertDialog("Fees Issued Last Year")
    End Sub

    Private Sub tbFeesIssuedLastYTD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbFeesIssuedLastYTD.MouseUp
        showCaseAlertDialog("Fees Issued Last Year to Date")
    End Sub


    Private Sub tbtimedaybook_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbtimedaybook.MouseUp
        showCaseAlertDialog("TimeDayBook")
    End Sub

    Private Sub tbtimedaybookweek_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbtimedaybookweek.MouseUp
        showCaseAlertDialog("TimeDayBookforWeek")
    End Sub

    Private Sub tbtimedaybookmonth_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbtimedaybookmonth.MouseUp
        showCaseAlertDialog("TimeDayBookforMonth")
    End Sub


    ''' <summary>
    ''' The admin time tiles use separate keys from the ordinary time day book tiles, even though
    ''' they cover the same yearly and monthly periods.
    ''' </summary>
    Private Sub tbAdminTimeYear_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbAdminTimeYear.MouseUp
        showCaseAlertDialog("AdminTimeDayBookforYear")
    End Sub

    Private Sub tbAdminTimeMonth_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbAdminTimeMonth.MouseUp
        showCaseAlertDialog("AdminTimeDayBookforMonth")
    End Sub

    Private Sub tbtimedaybookyear_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbtimedaybookyear.MouseUp
        showCaseAlertDialog("TimeDayBookforYear")
    End Sub

    Private Sub tbEffectivelyCompleted_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbEffectivelyCompleted.MouseUp
        showCaseAlertDialog("EffectivelyComplete")
    End Sub

    Private Sub tbOsfees_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbOsfees.MouseUp
        showCaseAlertDialog("OSFees")
    End Sub

    Private Sub tbdebtordays_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbdebtordays.MouseUp
        showCaseAlertDialog("DebtorDays")
    End Sub

    Private Sub tbDraftInvoice_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tbDraftInvoice.MouseUp
        showCaseAlertDialog("DraftInvoices")
    End Sub

    ''' <summary>
    ''' Each call creates a new dialog, so repeated clicks open several windows. The context is
    ''' always "Dashboard" with an empty third argument.
    ''' </summary>
    Public Sub showCaseAlertDialog(ByVal Field As String)
        Try
            Dim CaseAlert As New CaseAlertDialog(Field, "Dashboard", "")
            ' Owning the dialog keeps it above the dashboard's window and ties it to that window's
            ' lifetime. If the control is not hosted in a window yet, GetWindow returns Nothing
            ' and the dialog has no owner.
            CaseAlert.Owner = Window.GetWindow(Me)
            ' Show is non-modal, so the dashboard stays usable while the dialog is open.
            CaseAlert.Show()
        Catch ex As Exception
            ' Any failure while building or showing the dialog is logged instead of being
            ' rethrown, so a bad key does not crash the dashboard click.
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when every KPI setting passes. Otherwise it shows one information message
    ''' for the first failing check and returns False, so callers can gate KPI views on it.
    ''' </summary>
    Public Function KPIParametersSet()
        ' Undefined parameters are reported before any individual value is examined, so the field
        ' checks below run only on defined parameters.
        If Not Globals.KPIParameters.Defined Then
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' The English text given as the second argument to GetResourceString differs for each
            ' check. That is the only difference between the messages, and the same header and
            ' single OK button are used every time.
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidKPIContent", "KPI Parameters undefined."), _
                        ResCode.GetResourceString("InvalidKPIHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
            Return False
        Else
            ' A value equal to Nothing counts as unset. The checks run in this order, so when the
            ' year start is missing, problems with the period fields are not reported until it is
            ' fixed.
            If Globals.KPIParameters.YearStart = Nothing Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidKPIContent", "Invalid start of year value."), _
                            ResCode.GetResourceString("InvalidKPIHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Return False
            ElseIf Globals.KPIParameters.PeriodStart = Nothing Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidKPIContent", "Invalid start of period value."), _
                            ResCode.GetResourceString("InvalidKPIHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Return False
            ElseIf Globals.KPIParameters.PeriodEnd = Nothing Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidKPIContent", "Invalid end of period value."), _
                            ResCode.GetResourceString("InvalidKPIHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Return False
            ElseIf Globals.KPIParameters.Period < 1 Or Globals.KPIParameters.Period > 12 Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidKPIContent", "Invalid period value. Please set to a number between 1 and 12."), _
                            ResCode.GetResourceString("InvalidKPIHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Return False
            Else
                Return True
            End If
        End If
    End Function
End Class
