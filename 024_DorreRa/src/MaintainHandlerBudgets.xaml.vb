' A WPF dialog that records one year of budgets for a handler: it opens with the handler code
' already filled in, and its insert button checks the handler and year, then runs one
' parameterised insert per month. All twelve rows get the same fee, chargeable-time and
' non-chargeable-time figures from the text boxes. After all twelve inserts succeed, DialogResult
' is set to True and the window closes. Cancel, Escape or closing the window leave it unset. The
' IDialog members do nothing beyond storing the Cancelled flag.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports KHSkins
Imports KHCommonControls

Public Class MaintainHandlerBudgetsDialog
    Implements IDialog
    Private _Cancelled As Boolean

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' The handler argument only fills the text box; the insert reads the box, not this argument.
    ''' </summary>
    Public Sub New(sHandler As String)
        InitializeComponent()
        txt_handler.Text = sHandler

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' KillMyTimers is empty here, so closing runs no extra cleanup.
    ''' </summary>
    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)

    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            Dim paramList As List(Of System.Data.OleDb.OleDbParameter)

            ' Only handler and year are checked; the fee and time boxes are converted below
            ' without a check, so empty or non-numeric text there raises an error that the catch
            ' block reports.
            If txt_handler.Text Is Nothing Or txt_handler.Text.Trim = "" Then
                Dim asButtons = New List(Of String)() From {KHSkins.KHSkin.GetResourceString("OkButton")}
                ShowMessage(GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("MaintainHandler"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
                Exit Sub
            ElseIf txt_year.Text Is Nothing Or txt_year.Text.Trim = "" Then
                Dim asButtons = New List(Of String)() From {KHSkins.KHSkin.GetResourceString("OkButton")}
                ShowMessage(GetWindow(Me), ResCode.GetResourceString("Enteryear"), ResCode.GetResourceString("MaintainHandler"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
                Exit Sub
            End If

            oDlg.FormHeaderCaption.Text = "Add Budgets"

            ' The figures are copied, not divided: a fee of 1000 gives twelve rows with 1000 each,
            ' for months 1 to 12.
            For j As Integer = 1 To 12

                ' All conversions run before the insert in each pass, so bad input fails in month
                ' 1 before any row is written.
                paramList = New List(Of System.Data.OleDb.OleDbParameter)

                paramList.Add(New System.Data.OleDb.OleDbParameter("@id", 0))
                paramList.Add(New System.Data.OleDb.OleDbParameter("@handler", txt_handler.Text))
                ' The year must fit in Int16, up to 32767; a larger value raises an overflow
                ' error.
                paramList.Add(New System.Data.OleDb.OleDbParameter("@year", System.Convert.ToInt16(txt_year.Text)))
                paramList.Add(New System.Data.OleDb.OleDbParameter("@month", j))
                paramList.Add(New System.Data.OleDb.OleDbParameter("@feebudget", System.Convert.ToDecimal(txt_fee.Text)))
                paramList.Add(New System.Data.OleDb.OleDbParameter("@ChargableTimeBudget", System.Convert.ToDecimal(txt_chargeabletime.Text)))
                paramList.Add(New System.Data.OleDb.OleDbParameter("@NonChargableTimeBudget", System.Convert.ToDecimal(txt_nonchargabletime.Text)))

                ' Each month is a separate call, with no transaction around the loop.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainSpInsertHandlerBudget"), paramList.ToArray(), True)

            Next

            DialogResult = True
            Me.Close()
        Catch ex As Exception
            ' Any failure is logged and shown, and the dialog stays open, so the loop stops at
            ' the failing month; the months inserted before it stay saved.
            Application.LogHandledError(ex)
            Dim asButtons = New List(Of String)() From {KHSkins.KHSkin.GetResourceString("OkButton")}
            ShowMessage(GetWindow(Me), ex.Message, ResCode.GetResourceString("MaintainHandler"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
        End Try
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainHandlerBudgets_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes without setting DialogResult, the same as the cancel button.
        If e.Key = Key.Escape Then Me.Close()
    End Sub

End Class
