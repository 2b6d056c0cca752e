Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Adds, changes or discharges an undertaking (the matter's undertakings page, the firm's undertakings page).
''' New("") adds one to the current matter, New("Firm") to the matter typed in; New(1, ...) changes the record
''' and New(2, ...) discharges it. Without a record id the record selected on the matter's page is meant
''' (UndertakingsPage.shrRecordId). A saved new record's id is left in UndertakingID for the pages to select.
''' OK closes it with DialogResult True.
''' </summary>
Public Class UndertakingDialog
    Implements IDialog

    Private Const ModeAdd As Integer = 0
    Private Const ModeChange As Integer = 1
    Private Const ModeDischarge As Integer = 2

    ''' <summary>The record id of the undertaking saved last.</summary>
    Public Shared Property UndertakingID As Integer

    Private ReadOnly mnMode As Integer
    Private ReadOnly mnRecordId As Integer

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    ''' <param name="sFrom">"Firm" when the matter is chosen in the dialog, else the current matter's.</param>
    Public Sub New(ByVal sFrom As String)
        InitializeComponent()
        mnMode = ModeAdd
        Title = "Add Undertaking"
        If sFrom <> "Firm" Then
            txtMatterCode.Text = Globals.oMainWindow.moCurrentMatter.MatterCode
            txtMatterCode.IsReadOnly = True
        End If
        dpUndertakingDate.EditValue = Date.Today
        tbDischargeDate.Visibility = Visibility.Collapsed
        dpDischargeDate.Visibility = Visibility.Collapsed
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <param name="nMode">1 changes the undertaking, 2 discharges it.</param>
    ''' <param name="sMatterRef">Its matter; empty for the current matter.</param>
    ''' <param name="nRecordId">Its record id; 0 for the one selected on the matter's undertakings page.</param>
    Public Sub New(ByVal nMode As Integer, ByVal sMatterRef As String, ByVal nRecordId As Integer, ByVal sMatter As String)
        InitializeComponent()
        mnMode = nMode
        mnRecordId = If(nRecordId = 0, UndertakingsPage.shrRecordId, nRecordId)
        txtMatterCode.Text = If(String.IsNullOrEmpty(sMatterRef), Globals.oMainWindow.moCurrentMatter.MatterCode, sMatterRef)
        txtMatterCode.IsReadOnly = True
        LoadUndertaking()
        If mnMode = ModeDischarge Then
            Title = "Discharge Undertaking"
            dpUndertakingDate.IsEnabled = False
            txtWho.IsReadOnly = True
            txtDescription.IsReadOnly = True
            If Not dpDischargeDate.EditValue.HasValue Then dpDischargeDate.EditValue = Date.Today
        Else
            Title = "Change Undertaking"
            tbDischargeDate.Visibility = Visibility.Collapsed
            dpDischargeDate.Visibility = Visibility.Collapsed
        End If
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Fills the fields from the record (UndertakingFetch: MATTERCODE, UNDERTAKINGDATE, WHO, DESCRIPTION,
    ''' DISCHARGEDATE).
    ''' </summary>
    Private Sub LoadUndertaking()
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@RecordId", mnRecordId)}
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("UndertakingFetch"), oParams)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
            Dim oRow As DataRow = dt.Rows(0)
            txtWho.Text = TextOf(oRow, "WHO")
            txtDescription.Text = TextOf(oRow, "DESCRIPTION")
            dpUndertakingDate.EditValue = DateOf(oRow, "UNDERTAKINGDATE")
            dpDischargeDate.EditValue = DateOf(oRow, "DISCHARGEDATE")
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Shared Function TextOf(oRow As DataRow, sColumn As String) As String
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    Private Shared Function DateOf(oRow As DataRow, sColumn As String) As Date?
        Dim dValue As Date
        If Date.TryParse(TextOf(oRow, sColumn), dValue) Then Return dValue.Date
        Return Nothing
    End Function

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    ''' <summary>
    ''' A discharge needs its date; an undertaking needs a matter, its date and its description. A refusal
    ''' is shown in lblError and the dialog stays open.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        lblError.Text = String.Empty
        Try
            If mnMode = ModeDischarge Then
                If Not dpDischargeDate.EditValue.HasValue Then
                    lblError.Text = "Enter the date of the discharge."
                    Exit Sub
                End If
                Dim oParams As OleDbParameter() = {New OleDbParameter("@RecordId", mnRecordId),
                                                   New OleDbParameter("@DischargeDate", dpDischargeDate.EditValue.Value),
                                                   New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UndertakingDischarge"), oParams, True)
            Else
                If txtMatterCode.Text.Trim = "" Then
                    lblError.Text = "Enter the matter."
                    Exit Sub
                ElseIf Not dpUndertakingDate.EditValue.HasValue Then
                    lblError.Text = "Enter the date of the undertaking."
                    Exit Sub
                ElseIf txtDescription.Text.Trim = "" Then
                    lblError.Text = "Enter the undertaking."
                    Exit Sub
                End If
                Dim oNewRecordId As New OleDbParameter("@NewRecordId", mnRecordId) With {.Direction = ParameterDirection.InputOutput}
                Dim oParams As OleDbParameter() = {New OleDbParameter("@RecordId", mnRecordId),
                                                   New OleDbParameter("@MatterCode", txtMatterCode.Text.Trim),
                                                   New OleDbParameter("@Date", dpUndertakingDate.EditValue.Value),
                                                   New OleDbParameter("@Who", txtWho.Text.Trim),
                                                   New OleDbParameter("@Description", txtDescription.Text.Trim),
                                                   New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                                   oNewRecordId}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UndertakingSave"), oParams, True)
                UndertakingID = If(IsDBNull(oNewRecordId.Value) OrElse oNewRecordId.Value Is Nothing, mnRecordId, CInt(oNewRecordId.Value))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            Exit Sub
        End Try
        Cancelled = False
        DialogResult = True
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

End Class
