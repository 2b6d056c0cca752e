' Adds or changes one handler's monthly budget: fee, chargeable time and non-chargeable time. The
' constructor fills the boxes from its optional arguments and keeps the id, which AfterLoad uses
' to choose the title. Insert checks the handler code, turns the fields into seven OleDb
' parameters and runs one stored SQL statement through ExecuteScalar. The dialog closes with
' DialogResult True only when the returned value is "True". The three number boxes share one focus
' flag, so the first click after entering a box selects its whole text.
Imports DevExpress.Xpf.Editors.Settings
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports KHSkins

Public Class BudgetEntryWindow
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private oFormHandler As FormHandler
    Private _id As Integer
    Private _handler As String
    ''' <summary>
    ''' Shared by all three number boxes: any of them losing focus sets it, and the next left-button
    ''' release clears it.
    ''' </summary>
    Private _GotFocus As Boolean = True
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        Me.Title = "Add Budget"
        ' Comparing an Integer with Nothing compares it with 0, so the default id of 0 means Add
        ' and any other id means Change.
        If _id <> Nothing Then
            Me.Title = "Change Budget"
        End If
        DialogHost.FormHeaderCaption.Text = Me.Title
    End Sub
    Public Sub New(Optional id As Integer = Nothing, Optional handler As String = "", Optional month As String = "", Optional year As String = "", Optional fees As String = "", Optional chargetime As String = "", Optional nonchargetime As String = "")

        InitializeComponent()
        _id = id
        _handler = handler
        txt_handler.Text = _handler
        txt_fee.Text = fees
        txt_chargeabletime.Text = chargetime
        txt_nonchargabletime.Text = nonchargetime
        txt_month.Text = month
        txt_year.Text = year

        ' txt_fee gets these handlers through Handles clauses, and the two time boxes are wired to
        ' the same handlers here so all three behave alike.
        AddHandler txt_chargeabletime.LostFocus, AddressOf txt_fee_LostFocus
        AddHandler txt_chargeabletime.PreviewMouseLeftButtonUp, AddressOf txt_fee_PreviewMouseLeftButtonUp

        AddHandler txt_nonchargabletime.LostFocus, AddressOf txt_fee_LostFocus
        AddHandler txt_nonchargabletime.PreviewMouseLeftButtonUp, AddressOf txt_fee_PreviewMouseLeftButtonUp

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Call KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub



    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' A blank or whitespace-only handler code shows a message and sends nothing to the
            ' database.
            If txt_handler.Text Is Nothing Or txt_handler.Text.Trim = "" Then
                Dim li As New List(Of String)
                li.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("MaintainHandler"), MessageDialog.IconType.Exclamation, li, Nothing, 1)
            Else
                ' The array holds seven parameters, indices 0 to 6. OleDb matches parameters by
                ' position, not by name, so this order must follow the statement's placeholders.
                Dim params(6) As OleDbParameter
                params(0) = New OleDbParameter("@id", _id)
                params(1) = New OleDbParameter("@handler", txt_handler.Text)
                ' A blank year or month becomes 0. Other text goes through Convert.ToInt16, so
                ' "12" becomes 12, while non-numeric text throws and ends in the Catch.
                params(2) = New OleDbParameter("@year", System.Convert.ToInt16(If(txt_year.Text.Trim = "", 0, txt_year.Text)))
                params(3) = New OleDbParameter("@month", System.Convert.ToInt16(If(txt_month.Text.Trim = "", 0, txt_month.Text)))
                ' A blank amount becomes 0.0. Other text is parsed by Convert.ToDecimal with the
                ' current culture, so "1500.50" gives 1500.50 where the decimal separator is a
                ' dot.
                params(4) = New OleDbParameter("@feebudget", System.Convert.ToDecimal(If(txt_fee.Text.Trim = "", 0.0, txt_fee.Text)))
                params(5) = New OleDbParameter("@ChargableTimeBudget", System.Convert.ToDecimal(If(txt_chargeabletime.Text.Trim = "", 0.0, txt_chargeabletime.Text)))
                params(6) = New OleDbParameter("@NonChargableTimeBudget", System.Convert.ToDecimal(If(txt_nonchargabletime.Text.Trim = "", 0.0, txt_nonchargabletime.Text)))

                Dim result = moKHD.ExecuteScalar(ResCode.GetSQLStatement("MaintainSpInsertHandlerBudget"), params, True)
                ' Success is the returned text "True". Any other returned value becomes the
                ' warning text, and the dialog stays open.
                If result <> "True" Then
                    Dim li As New List(Of String)
                    li.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(GetWindow(Me), result, ResCode.GetResourceString("MaintainHandler"), MessageDialog.IconType.Warning, li, Nothing, 1)
                Else
                    Me.DialogResult = True
                    Me.Close()
                End If
            End If

        Catch ex As Exception
            ' Conversion and database errors are only logged, and the dialog stays open for
            ' correction.
            Application.LogHandledError(ex)
        Finally

        End Try
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally

        End Try
    End Sub
    Private Sub txt_fee_LostFocus(sender As Object, e As RoutedEventArgs) Handles txt_fee.LostFocus
        _GotFocus = True
    End Sub
    Private Sub txt_fee_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txt_fee.PreviewMouseLeftButtonUp
        ' The first release after entering the box selects everything and clears the flag, so
        ' later clicks can place the caret.
        If _GotFocus Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False
        Else
            ' On later clicks, a selection is widened to the whole text, and with no selection the
            ' caret stays where the click put it.
            If TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0 Then
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            Else
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0
            End If
        End If
    End Sub
    Private Sub MaintainHandlerBudgetsEntryForm_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes without setting DialogResult, just like the cancel button.
        If e.Key = Input.Key.Escape Then
            Close()
        End If
    End Sub
End Class
