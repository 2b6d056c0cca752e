' Shows and edits one stored time entry in a modal window. The constructor keeps the record id,
' fills the controls from the GetTimeEntryDetails query, then loads the work-type list from
' GetTasksCodes. Save sends the edited fields to UpdateTimeEntry and hides the window only on
' success. AfterLoad disables Save when the shared current matter is closed.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors

Public Class ManageTimeEntryDialog
    Inherits Window
    Implements IDialog
#Region " Properties "
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Record id given to the constructor; it keys both the details query and the first update
    ''' argument.
    ''' </summary>
    Private iMasterID As Integer = 0
    ''' <summary>
    ''' True until the rate box is clicked after gaining focus; it starts True, so the first click
    ''' selects all of the text.
    ''' </summary>
    Private _GotFocus As Boolean = True
#End Region
#Region "Event handlers"

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
#End Region
#Region "Constructors"
    Sub New(ByVal iRecordID As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        iMasterID = iRecordID
        ' LoadData runs first, so the combo's EditValue is set from the record before
        ' LoadTasksCodes assigns its ItemsSource.
        LoadData()
        LoadTasksCodes()
    End Sub

#End Region
#Region " Routines "
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' Only Save is disabled for a closed matter; Cancel and Escape still close the window.
        If oMainWindow.moCurrentMatter.Closed Then
            btnSave.IsEnabled = False
        End If
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        Dim bSaved As Boolean = False
        Try
            ' Arguments are positional: id, date as yyyyMMdd (today if no date is picked), time,
            ' rate, task, "C" when chargeable or else "N", comments, current handler, Windows
            ' account name. If no work type is set, EditValue.ToString raises, and the Catch shows
            ' the message.
            DBCode.ExecuteNonQueryStayConnected("UpdateTimeEntry", New String() {
                                iMasterID.ToString,
                                If(txtDate.SelectedDate Is Nothing, DateTime.Today.ToString("yyyyMMdd"), txtDate.SelectedDate.Value.ToString("yyyyMMdd")),
                                txtTime.Text.Trim,
                                txtRate.Text.Trim,
                                cmbWorkType.EditValue.ToString().Trim(),
                                IIf(CBool(chkIsChargeable.IsChecked) = True, "C", "N"),
                                txtComments.Text.Trim(),
                                CurrentUser.msCurrentHandler,
                                System.Security.Principal.WindowsIdentity.GetCurrent().Name
                               })
            bSaved = True
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
            ' A failure after the update has already run is only logged, and no message is shown.
            If Not bSaved Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Me, ex.Message, Title, MessageDialog.IconType.Critical, oButtons, Nothing, 1)
            End If
        Finally
            ' Hides the dialog only once the update has run; a failed save keeps it open with the
            ' user's edits.
            If bSaved Then
                Hide()
            End If
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Hide()
    End Sub

    Private Sub cmbWorkType_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        Dim orowview As DataRowView = cmbWorkType.SelectedItem
        ' The comment takes the selected task's second column only when it is blank, equals the
        ' task code, or still holds the last auto-filled text. Typed comments are kept.
        If txtComments.Text.Trim = "" Or txtComments.Text.Trim = cmbWorkType.EditValue.ToString().Trim() Or txtComments.Text.Trim() = hdnTaskPreVal.Text.Trim() Then
            txtComments.Text = orowview.Item(1).ToString().Trim()
            ' Stores the combo text so the next task change can tell whether the comment is still
            ' auto-filled.
            hdnTaskPreVal.Text = cmbWorkType.Text.ToString
        End If
    End Sub

    Private Sub txtRate_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtRate.LostFocus
        _GotFocus = True
    End Sub

    ''' <summary>
    ''' The first click after focusing selects all. Later clicks select all again only when
    ''' something is selected, and otherwise leave a plain caret.
    ''' </summary>
    Private Sub txtRate_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txtRate.PreviewMouseLeftButtonUp
        If _GotFocus Then
            TryCast(sender, TextEdit).SelectAll()
            _GotFocus = False
        Else

            If TryCast(sender, TextEdit).SelectionLength > 0 Then
                TryCast(sender, TextEdit).SelectAll()
            Else
                TryCast(sender, TextEdit).SelectionLength = 0
            End If
        End If
    End Sub
    Private Sub ManageTimeEntry_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Close raises Closing, so Window_Closing still runs.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
    Public Sub LoadTasksCodes()
        Try
            Dim odrTasksCodes As DataTable = Nothing
            ' OleDb matches parameters by position, so PostDay, Code and HandlerCode must stay in
            ' this order. Empty strings are sent for both codes.
            Dim pPostDay As New OleDbParameter("PostDay", OleDbType.Boolean)
            pPostDay.Value = True
            Dim pCode As New OleDbParameter("Code", OleDbType.VarChar, 20)
            pCode.Value = String.Empty
            Dim pHandlerCode As New OleDbParameter("HandlerCode", OleDbType.VarChar, 10)
            pHandlerCode.Value = String.Empty
            Dim oParams() As OleDbParameter = {pPostDay, pCode, pHandlerCode}
            odrTasksCodes = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetTasksCodes"), oParams)
            ' A null or empty result leaves the combo's existing items alone. Errors are logged
            ' and not shown.
            If Not odrTasksCodes Is Nothing Then
                If odrTasksCodes.Rows.Count > 0 Then
                    cmbWorkType.ItemsSource = odrTasksCodes
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    Private Sub LoadData()
        Dim oDTTimeEntryDtls As New DataTable
        Dim uParams() As OleDbParameter = {New OleDbParameter("@RecordID", iMasterID)}
        oDTTimeEntryDtls = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetTimeEntryDetails"), uParams)
        ' Only the first row is read, so the query must return at least one row. An empty DATE
        ' leaves the picker unset, and Save then sends today's date.
        If oDTTimeEntryDtls.Rows(0).Item("DATE").ToString.Trim() <> "" Then
            txtDate.SelectedDate = CDate(oDTTimeEntryDtls.Rows(0).Item("DATE").ToString())
        End If

        txtRate.Text = oDTTimeEntryDtls.Rows(0).Item("RATE").ToString.Trim
        txtTime.Text = oDTTimeEntryDtls.Rows(0).Item("TIME").ToString.Trim
        txtComments.Text = oDTTimeEntryDtls.Rows(0).Item("COMMENT").ToString.Trim()
        cmbWorkType.EditValue = oDTTimeEntryDtls.Rows(0).Item("TASK").ToString.Trim()
        ' "C" checks the box and any other value clears it, matching the C/N value that Save
        ' writes.
        If oDTTimeEntryDtls.Rows(0).Item("REC_IRR").ToString.Trim() = "C" Then chkIsChargeable.IsChecked = True Else chkIsChargeable.IsChecked = False
    End Sub
End Class
