' A WPF dialog that adds a branch code record or edits an existing one, depending on the code
' given to the constructor. An empty code means add mode with an editable code box. A non-empty
' code makes AfterLoad retitle the header, lock the code box and fill the fields from the
' database. Saving checks the required fields and email validation, then runs one insert statement
' with an output result, and closes with DialogResult True only when that result is zero;
' otherwise a message says the code already exists.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class BranchCodeDialog
    Inherits Window
    Implements IDialog


    Private _Cancelled As Boolean
    Private _Code As String
    ''' <summary>
    ''' Shared, so callers can read the last saved code after the dialog has closed.
    ''' </summary>
    Public Shared Property Category_Code As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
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


    ''' <summary>
    ''' Runs after the host has loaded the dialog; in edit mode the code box is read-only, so the
    ''' key of the record being edited can't change.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        lblErrorMesssage.Content = ""
        If _Code <> "" Then
            DialogHost.FormHeaderCaption.Text = "Change " + Globals.BranchLabel + " Code"
            txtCode.IsReadOnly = True
            LoadGrid()
        Else
            txtCode.IsReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' The add caption is set here; AfterLoad swaps the header for the change caption when a code
    ''' is supplied.
    ''' </summary>
    Public Sub New(code As String)
        InitializeComponent()
        _Code = code
        Me.Title = "Add " + Globals.BranchLabel + " Code"
    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub


    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Checks run in order (code, description, email validation), and the first failure stops the
    ''' save; an email validation failure sets no message here.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        If txtCode.Text = "" Then

            lblErrorMesssage.Content = "Please Enter the " + Globals.BranchLabel + " Code"
            Exit Sub
        End If

        If txtDescription.Text = "" Then

            lblErrorMesssage.Content = "Please Enter the " + Globals.BranchLabel + " Description"
            Exit Sub
        End If

        If ValidateInvalidError() Then

            SaveDetails()
            ' Runs after SaveDetails whatever its result code, so it also runs when the duplicate
            ' message was shown.
            Category_Code = txtCode.Text.Trim()

        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes without saving, leaving DialogResult unset.
    ''' </summary>
    Private Sub MaintainAddBranchCode_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown


        If e.Key = Key.Escape Then
            Me.Close()
        End If

    End Sub

    Private Sub LoadGrid()

        Try
            Dim dt As New DataTable

            ' OleDb binds parameters by position, so this order must match the placeholders in the
            ' MaintainGetMasterDetails statement.
            Dim params(1) As OleDb.OleDbParameter
            params(0) = New OleDb.OleDbParameter("@Code", _Code)
            params(1) = New OleDb.OleDbParameter("@mastername", "Branch Code")

            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainGetMasterDetails"), params)

            ' With no table or no rows, the fields keep whatever they held.
            If dt Is Nothing Then
                Exit Sub
            End If
            If dt.Rows.Count > 0 Then

                txtCode.Text = _Code
                txtDescription.Text = dt.Rows(0).Item("Description").ToString()
                txtAddress1.Text = dt.Rows(0).Item("Address1").ToString()
                txtAddress2.Text = dt.Rows(0).Item("Address2").ToString()
                txtAddress3.Text = dt.Rows(0).Item("Address3").ToString()
                txtAddress4.Text = dt.Rows(0).Item("Address4").ToString()
                txtEmail.Text = dt.Rows(0).Item("Email").ToString()
                txtPostal.Text = dt.Rows(0).Item("Postal Code").ToString()
                txtFax.Text = dt.Rows(0).Item("Fax Number").ToString()
                txtPhone.Text = dt.Rows(0).Item("Phone Number").ToString()
                DxRefEdit.Text = dt.Rows(0).Item("DxRef").ToString()

                ' The Retired column is optional; a DBNull value counts as not retired.
                If dt.Columns.Contains("Retired") Then
                    Dim retired As Boolean = False
                    If Not IsDBNull(dt.Rows(0).Item("Retired")) Then
                        retired = Convert.ToBoolean(dt.Rows(0).Item("Retired"))
                    End If
                    ceRetired.IsChecked = retired
                End If

            End If
        Catch ex As Exception
            ' Load errors are logged and swallowed, so the dialog stays open with any fields
            ' filled before the failure.
            Application.LogHandledError(ex)
        End Try

    End Sub
    Private Sub SaveDetails()
        Dim resultCode As Integer = New Integer()
        Dim resultcodeParameter As New System.Data.OleDb.OleDbParameter("Result", resultCode)
        ' Fourteen positional parameters; their order must match MaintainInsertBranch, which
        ' serves both add and edit.
        Dim params(13) As OleDb.OleDbParameter
        params(0) = New OleDb.OleDbParameter("@Code", txtCode.Text)
        params(1) = New OleDb.OleDbParameter("@desc", txtDescription.Text.Trim())
        params(2) = New OleDb.OleDbParameter("@Address1", txtAddress1.Text.Trim())
        params(3) = New OleDb.OleDbParameter("@Address2", txtAddress2.Text.Trim())
        params(4) = New OleDb.OleDbParameter("@Address3", txtAddress3.Text)
        params(5) = New OleDb.OleDbParameter("@Address4", txtAddress4.Text)
        params(6) = New OleDb.OleDbParameter("@Postal", txtPostal.Text)
        params(7) = New OleDb.OleDbParameter("@PhoneNumber", txtPhone.Text)
        params(8) = New OleDb.OleDbParameter("@FaxNumber", txtFax.Text)
        params(9) = New OleDb.OleDbParameter("@Email", txtEmail.Text)
        ' "True" when adding (empty _Code), "False" when editing an existing code.
        params(10) = New OleDb.OleDbParameter("@status", If(_Code = "", "True", "False"))
        params(11) = New OleDb.OleDbParameter("@DxRef", DxRefEdit.Text)
        params(12) = resultcodeParameter
        params(13) = New OleDb.OleDbParameter("@Retired", IIf(ceRetired.IsChecked.Value, 1, 0))
        ' The result is an output parameter the statement fills in; size 255 gives it a buffer.
        params(12).Direction = ParameterDirection.Output
        params(12).Size = 255
        DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MaintainInsertBranch"), params, True)
        ' Zero means saved; any other value is reported as the code already existing, and the
        ' dialog stays open.
        resultCode = CInt(resultcodeParameter.Value)

        If resultCode = 0 Then

            Me.DialogResult = True
            Close()
        Else
            Dim Buttons As New List(Of String)()

            Buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(GetWindow(CType(Me, DependencyObject)), ResCode.GetResourceString("CodeAlreadyExists", Globals.BranchLabel), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, Buttons, Nothing, 1)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Only the email box's validation state is checked here; the required fields are checked in
    ''' btnSave_Click.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        Dim result As Boolean = True
        If txtEmail.HasValidationError = True Then
            result = False
        End If
        Return result
    End Function
End Class
