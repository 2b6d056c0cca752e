' Dialog for the KPI period parameters: start of year, a from/to date range, a period number and a
' year. The constructor fills defaults for the current month, then overwrites them from a supplied
' row and stores that row's Id in the shared Code, or 0 when there is no row. After loading,
' values from Globals.KPIParameters replace what is shown if they are defined. Insert converts the
' fields and runs "InsertKPIParamerter" with Code as @ID. It then refreshes the globals through
' Globals.UpdateKPIParameters.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Public Class KpiParameterDialog : Implements IDialog

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
    Public Shared Code As Integer = 0

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' This runs after the constructor, so defined global parameters take precedence over both
        ' the defaults and the bound row.
        If Globals.KPIParameters.Defined Then
            Me.txtStartofYear.EditValue = Globals.KPIParameters.YearStart
            Me.txtFromDate.EditValue = Globals.KPIParameters.PeriodStart
            Me.txtToDate.EditValue = Globals.KPIParameters.PeriodEnd
            Me.txtPeriod.Text = Globals.KPIParameters.Period
            Me.txt_Year.Text = Globals.KPIParameters.Year
        End If
    End Sub
    Public Sub New(ByVal row As DataRowView)

        InitializeComponent()

        'Default Value
        txtStartofYear.EditValue = New DateTime(Date.Now.Year, 1, 1)
        ' The default range covers the current calendar month. The end date is the first of the
        ' next month minus one day, so a 30-day month runs from day 1 to day 30.
        txtFromDate.EditValue = New DateTime(Date.Now.Year, Date.Now.Month, 1)
        txtToDate.EditValue = New DateTime(Date.Now.Year, Date.Now.Month, 1).AddMonths(1).AddDays(-1)
        txtPeriod.Text = Date.Now.Month.ToString
        txt_Year.Text = Date.Now.Year.ToString
        If Not row Is Nothing Then
            BindData(row)
            Code = row("Id")
        Else
            Code = 0
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub BindData(ByVal _row As DataRowView)
        ' A DBNull column gives "" from ToString, which leaves the date display blank; otherwise
        ' the value is parsed as a date and shown as text.
        Me.txtStartofYear.DateDisplay.Text = If(_row("StartOfYear").ToString = "", "", Convert.ToDateTime(_row("StartOfYear").ToString))
        Me.txtFromDate.DateDisplay.Text = If(_row("FromDate").ToString = "", "", Convert.ToDateTime(_row("FromDate").ToString))
        Me.txtToDate.DateDisplay.Text = If(_row("ToDate").ToString = "", "", Convert.ToDateTime(_row("ToDate").ToString))
        Me.txtPeriod.Text = _row("Period").ToString
        Me.txt_Year.Text = _row("Year").ToString

    End Sub
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Text that is not numeric throws here, and the error is caught and logged below, so
            ' nothing is saved. The Int64 result is narrowed to Integer.
            Dim period As Integer = Convert.ToInt64(txtPeriod.Text)
            Dim _year As Integer = Convert.ToInt64(txt_Year.Text)

            Dim loParams() As OleDb.OleDbParameter = {
                New OleDb.OleDbParameter("@ID", Code),
                New OleDb.OleDbParameter("@StartOfYear", If(txtStartofYear.EditValue Is Nothing, DBNull.Value, Convert.ToDateTime(txtStartofYear.DateDisplay.Text))),
                New OleDb.OleDbParameter("@FromDate", If(txtFromDate.EditValue Is Nothing, DBNull.Value, Convert.ToDateTime(txtFromDate.DateDisplay.Text))),
                New OleDb.OleDbParameter("@ToDate", If(txtToDate.EditValue Is Nothing, DBNull.Value, Convert.ToDateTime(txtToDate.DateDisplay.Text))),
                New OleDb.OleDbParameter("@Period", period),
                New OleDb.OleDbParameter("@Year", _year)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertKPIParamerter"), loParams, True)
            Globals.UpdateKPIParameters()
            ' For a window opened with ShowDialog, setting DialogResult also closes it.
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Numeric values above 12 become 12 and negative ones become 1. Zero, in-range decimals and
    ''' non-numeric text are left unchanged.
    ''' </summary>
    Private Sub txtPeriod_Validate(sender As Object, e As EventArgs) Handles txtPeriod.Validate
        If IsNumeric(txtPeriod.Text) Then
            If Convert.ToDecimal(txtPeriod.Text) > 12 Then
                txtPeriod.Text = "12"
            ElseIf Convert.ToDecimal(txtPeriod.Text) < 0 Then
                txtPeriod.Text = "1"
            End If
        End If

    End Sub
End Class
