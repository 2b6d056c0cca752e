' Edits one row of the shared time write-off DataTable returned by
' TimeWriteoffClass.GetTimeWriteOff, or adds a new one. The constructor binds the fee earner
' lookup to non-retired handlers from the database, defaulting to the current handler, then, for a
' positive record id, fills the fields from the matching row. Two buttons convert between a total
' in minutes and an hours-plus-minutes pair. Save writes type, fee earner, total minutes and
' balance back to the table and hides the dialog, inserting or updating according to iMasterID.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf

Public Class ManageTimeWriteOffDialog
    Implements IDialog

    Dim _Cancelled As Boolean

    ''' <summary>
    ''' Stays True until the next mouse-up in txtBalance selects all its text, and is set back to
    ''' True each time txtBalance loses focus.
    ''' </summary>
    Dim _GotFocus As Boolean = True

    ''' <summary>
    ''' Id of the row being edited; 0 makes Save add a new row instead of updating one.
    ''' </summary>
    Dim iMasterID As Integer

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

    Public Sub New(ByVal iRecordID As Integer, Optional strFeeEarn As String = "ADM")

        InitializeComponent()

        iMasterID = iRecordID

        ' Fee earners load before the row, so the row's FeeEarn replaces the current-handler
        ' default that LoadFeeEarn sets.
        LoadFeeEarn()

        If iRecordID > 0 Then
            LoadWriteOffValues(iRecordID)
        End If

    End Sub

    Public Sub LoadWriteOffValues(ByVal iRecordID As Integer)

        Try
            If Not TimeWriteoffClass.GetTimeWriteOff Is Nothing Then
                ' Fills the fields from the first row with this Id; any failure is logged and
                ' leaves the remaining fields as they were.
                Dim dr As DataRow() = TimeWriteoffClass.GetTimeWriteOff.Select("Id = " & iRecordID.ToString)
                If Not dr Is Nothing Then
                    With dr(0)
                        lkFeeEarner.EditValue = .Item("FeeEarn").ToString.Trim
                        txtBalance.Text = .Item("WipValue")
                        txtMinutes.Text = .Item("WipMins")
                        ' Splits the stored total into whole hours and leftover minutes, so
                        ' WipMins 135 shows as 2 hours and 15 minutes.
                        txtHours.Text = Math.Truncate(Convert.ToInt32(.Item("WipMins")) / 60)
                        txtHoursMinutes.Text = Convert.ToInt32(.Item("WipMins")) Mod 60
                        ' Type C ticks the chargeable box; any other value leaves it unticked.
                        chkIsChargeable.IsChecked = IIf(.Item("Type").ToString = "C", True, False)
                    End With
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub LoadFeeEarn()

        Try

            Dim dtHandlers As New DataTable

            Dim sdParams(1) As OleDbParameter

            sdParams(0) = New OleDbParameter("@mastername", "Handlers")
            sdParams(1) = New OleDbParameter("@retired", "N")


            ' The MaintainLoadMaster statement is run with master name Handlers and retired flag
            ' N, and its rows become the lookup's items.
            dtHandlers = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), sdParams)

            lkFeeEarner.ItemsSource = dtHandlers
            lkFeeEarner.EditValue = CurrentUser.msCurrentHandler

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    Private Sub btnCaluculateMinutes_Click(sender As Object, e As RoutedEventArgs)

        Try

            ' Blank boxes count as zero, so 2 hours and 15 minutes give 135, and 2 hours with a
            ' blank minutes box give 120; non-numeric text is logged and leaves txtMinutes
            ' unchanged.
            Dim iTotalMinutes As Integer = 0

            If txtHours.Text.Trim.Length > 0 Then
                iTotalMinutes = iTotalMinutes + (Convert.ToInt32(txtHours.Text.Trim) * 60)
            End If

            If txtHoursMinutes.Text.Trim.Length > 0 Then
                iTotalMinutes = iTotalMinutes + Convert.ToInt32(txtHoursMinutes.Text.Trim)
            End If

            txtMinutes.Text = iTotalMinutes.ToString()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    Private Sub btnCaluculateHours_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim iTotalHoursMinutes As Integer = 0, iTotalHours As Integer = 0

            If txtMinutes.Text.Trim.Length > 0 Then
                ' Reverses the minutes button: 135 gives 2 hours and 15 minutes, and a blank total
                ' sets both boxes to 0.
                iTotalHoursMinutes = iTotalHoursMinutes + (Convert.ToInt32(txtMinutes.Text.Trim) Mod 60)
                iTotalHours = iTotalHours + Convert.ToInt32(Math.Truncate(txtMinutes.Text.Trim / 60))
            End If

            txtHours.Text = iTotalHours.ToString()
            txtHoursMinutes.Text = iTotalHoursMinutes.ToString()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Only the three time boxes are validated; the dialog stays open when any has an error
            ' or when saving throws.
            If ValidateInvalidError() = True Then

                ' WipMins comes from txtMinutes alone, so hours and minutes edited without
                ' pressing the minutes button are not stored.
                If iMasterID = 0 Then

                    ' New Id is the highest Id, compared as a number, plus one, or 1 when the
                    ' table is empty. For example, Ids 1, 2 and 5 give 6, and Ids 1 to 10 give 11.
                    ' Rows.Add is positional, so the values must follow the table's column order:
                    ' Id, Type, FeeEarn, Name, WipMins, WipValue.
                    TimeWriteoffClass.GetTimeWriteOff.Rows.Add(TimeWriteOffWindow.NextWriteOffId(), IIf(chkIsChargeable.IsChecked = True, "C", "N"),
                                                               lkFeeEarner.EditValue.ToString.Trim, lkFeeEarner.DisplayText.Trim, txtMinutes.Text.Trim, txtBalance.Text.Trim)
                Else

                    ' Updates the row in place with the same C or N mapping as the insert;
                    ' AcceptChanges then commits pending changes for the whole table, leaving no
                    ' row marked modified.
                    Dim dr As DataRow() = TimeWriteoffClass.GetTimeWriteOff.Select("Id = " & iMasterID.ToString)
                    If Not dr Is Nothing Then
                        With dr(0)
                            .Item("Type") = IIf(chkIsChargeable.IsChecked = True, "C", "N")
                            .Item("FeeEarn") = lkFeeEarner.EditValue.ToString.Trim
                            .Item("Name") = lkFeeEarner.DisplayText
                            .Item("WipMins") = txtMinutes.Text.Trim
                            .Item("WipValue") = txtBalance.Text.Trim
                            TimeWriteoffClass.GetTimeWriteOff.AcceptChanges()
                        End With

                    End If

                End If

                ' Hides rather than closes the window, so Window_Closing does not run here.
                Me.Hide()

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)

        Me.Hide()

    End Sub

    Private Sub lkFeeEarner_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub txtBalance_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtBalance.LostFocus

        _GotFocus = True
    End Sub

    ''' <summary>
    ''' The first click after focus selects all text so typing replaces the balance; later clicks
    ''' keep a full selection if any text is selected, otherwise collapse it.
    ''' </summary>
    Private Sub txtBalance_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtBalance.PreviewMouseLeftButtonUp

        If _GotFocus Then
            TryCast(sender, Editors.TextEdit).SelectAll()
            _GotFocus = False
        ElseIf TryCast(sender, Editors.TextEdit).SelectionLength > 0 Then
            TryCast(sender, Editors.TextEdit).SelectAll()
        Else
            TryCast(sender, Editors.TextEdit).SelectionLength = 0
        End If

    End Sub

    Private Sub ManageTimeWriteOff_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        If e.Key = Key.Escape Then
            ' Escape hides the dialog the same way as Cancel, without saving.
            Me.Hide()
        End If

    End Sub

    Private Function ValidateInvalidError() As Boolean

        ValidateInvalidError = True

        ' Returns False if any of the three time boxes reports a validation error.
        If txtMinutes.HasValidationError Or txtHours.HasValidationError Or txtHoursMinutes.HasValidationError Then
            ValidateInvalidError = False
            Exit Function
        End If

    End Function


End Class
