' Shows a dialog to add or edit one estimated-fee (or fee-amount) record for a matter. The
' constructor fills the fee type list. It then either copies an existing row's values through
' LoadData or, for a new record, takes the matter code from the main window's current matter.
' Saving sends every field, including the record ID, to one stored SQL statement and closes with
' DialogResult True. Cancel and Escape close without setting DialogResult.
Imports System.Windows
Imports System.Data.OleDb
Imports DevExpress.Xpf.Editors
Public Class AddMatterEstimatedFeesDialog
    Inherits System.Windows.Window
    Implements IDialog

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Private RecordID As Integer = 0
    ''' <summary>
    ''' Only HandleAccepted and HandleCancel set this; the buttons on this dialog report their
    ''' outcome through DialogResult instead.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Sub New(ByVal dtrowval As DataRowView)

        ' This call is required by the designer.
        InitializeComponent()
        ' When fee types are in use, the label and the edit-mode header say Fee Amounts instead of
        ' Estimated Fees.
        If Globals.UseFeeTypes Then
            lblEstimatedFeesLbl.Content = "Fee Amounts"
        End If
        dcLoad.DoLoaded(Me)
        ' The lookup is given its items here, before LoadData below assigns its EditValue.
        lueFeeType.ItemsSource = Globals.FeeTypes(False)

        ' Add any initialization after the InitializeComponent() call.

        If dtrowval IsNot Nothing Then
            LoadData(dtrowval)
            If Globals.UseFeeTypes Then
                dcLoad.FormHeaderCaption.Text = "Edit " & Globals.MatterLabel & " Fee Amounts"
            Else
                dcLoad.FormHeaderCaption.Text = "Edit " & Globals.MatterLabel & " Estimated Fees"
            End If
        Else
            ' For a new record only the matter code is prefilled; the other fields keep their
            ' designer values and RecordID stays 0.
            txtMatter.Text = Globals.oMainWindow.moCurrentMatter.MatterCode
        End If

    End Sub

    Private Sub LoadData(ByVal dtVal As DataRowView)
        txtEstimatedFees.Text = dtVal.Item("EstimatedFeesAmt")
        txtMatter.Text = dtVal.Item("MatterCode")
        DpEstimatedDate.EditValue = dtVal.Item("EstimatedBillDate")
        RecordID = dtVal.Item("ID")
        ' FeeTypeID is read only when the source table has that column, so rows from tables
        ' without fee types still load without error.
        If dtVal.Row.Table.Columns.Contains("FeeTypeID") Then
            lueFeeType.EditValue = dtVal.Item("FeeTypeID")
        End If
    End Sub

    Private Sub btnSaveMatter_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveMatter.Click
        Try
            ' An empty fee type lookup is sent as DBNull.Value so the parameter carries a database
            ' NULL. Any exception leaves the dialog open and shows the error message.
            Dim oParams() As OleDbParameter = {New OleDbParameter("@RecordID", RecordID),
                                                    New OleDbParameter("@MatterCode", txtMatter.Text),
                                                    New OleDbParameter("@EstimatedDate", DpEstimatedDate.EditValue),
                                                    New OleDbParameter("@EstimatedFee", txtEstimatedFees.Text),
                                                    New OleDbParameter("@FeeType", IIf(lueFeeType.EditValue Is Nothing, DBNull.Value, lueFeeType.EditValue))}

            ' Runs the InsertMattersEstimatedFee statement with the parameters in the order built
            ' above; reaching the next line means no exception was raised, so DialogResult True
            ' tells the caller the save went through.
            DBCode.moKHD.ExecuteNonQuery((ResCode.GetSQLStatement("InsertMattersEstimatedFee")), oParams, True)
            DialogResult = True
            Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
            Globals.ShowMessage(Me, ex.Message, Title, MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Escape closes the dialog just like Cancel and leaves DialogResult unset.
    ''' </summary>
    Private Sub AddMatterEstimatedFees_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        If e.Key = System.Windows.Input.Key.Escape Then
            Close()
        End If
    End Sub

End Class
