' A WPF dialog for adding or editing an officer record linked to the current matter's client. The
' six-argument constructor stores the passed values and fills the controls for editing, while the
' parameterless one opens empty for a new entry. On OK, the officer code is looked up through a
' scalar query, and an empty result or "0" reopens the contact picker instead of saving. Then the
' date order is checked, and an empty record id chooses an insert, while any other value chooses
' an update. Each path reads an output parameter to decide whether to close with DialogResult
' True.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Public Class MaintainOfficersEntry
    Implements IDialog

#Region "Variables"
    Private _officersName As String
    Private _coSecretary As String
    Private _dateAppointed As String
    Private _dateResigned As String
    Private _contactOfficer As String
    Private _recordId As String
#End Region

#Region "IDialog"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
#End Region

    ''' <summary>
    ''' The fields are set after InitializeComponent so that LoadValueForEdit can write into
    ''' controls that already exist; non-empty date strings must be parseable by CDate or
    ''' construction throws.
    ''' </summary>
    Public Sub New(ByVal OfficersName As String, ByVal CoSecretary As String, ByVal DateAppointed As String,
                   ByVal DateResigned As String, ByVal ContactOfficer As String, ByVal RecordId As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _officersName = OfficersName
        _coSecretary = CoSecretary
        _dateAppointed = DateAppointed
        _dateResigned = DateResigned
        _contactOfficer = ContactOfficer
        _recordId = RecordId
        LoadValueForEdit()
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#Region "Events"

    ''' <summary>
    ''' Search Button Click event
    ''' </summary>
    Private Sub btnClientCode_Click(sender As Object, e As RoutedEventArgs)
        LoadCode()
    End Sub

    ''' <summary>
    ''' Click event to save the row
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        ' Code validation runs first, so an unknown or blank code never reaches the date check or
        ' the database write; the picker opens and the click ends.
        Dim strResult As String = ValidateCaseCode()
        If strResult IsNot Nothing Then
            If strResult = "0" Then
                lblOfficersName.Text = ""
                LoadCode()
                Return
            End If
        Else
            lblOfficersName.Text = ""
            LoadCode()
            Return
        End If
        ' CheckSelectedDates returns the strings "True" or "False" rather than a Boolean, so the
        ' comparison is against the literal text.
        If CheckSelectedDates() = "True" Then
            If _recordId = "" Then
                OfficersEntryValidation()
                ' OfficersEntryValidation only sets a message, so the write is skipped only when
                ' the code and both dates are all empty; with just one of them missing, the
                ' message shows and the save still runs.
                If txtOfficersCode.Text = Nothing And deAppointed.EditValue Is Nothing And deResigned.EditValue Is Nothing Then

                Else
                    ' The dialog closes only when the stored procedure's output flag comes back
                    ' true; otherwise it stays open for another attempt.
                    If SaveOfficersEntry() Then
                        Me.DialogResult = True
                        Me.Close()
                    End If

                End If
            Else
                OfficersEntryValidation()
                If txtOfficersCode.Text = Nothing And deAppointed.EditValue Is Nothing And deResigned.EditValue Is Nothing Then

                Else
                    If UpdateOfficersEntry() Then
                        Me.DialogResult = True
                        Me.Close()
                    End If

                End If
            End If
        End If
    End Sub

    Public Function CheckSelectedDates() As String
        If deAppointed.EditValue IsNot Nothing Then
            If deResigned.EditValue IsNot Nothing Then
                ' The EditValue objects are compared late-bound as dates, so equal dates are
                ' rejected too; for example, appointed on the 10th and resigned on the 5th returns
                ' "False" with no message.
                If deAppointed.EditValue >= deResigned.EditValue Then
                    Return "False"
                End If
            End If
        ElseIf deResigned.EditValue IsNot Nothing Then
            ' Only the case of a resigned date without an appointed date gets a message; a bad
            ' date order fails silently.
            lblErrorMsg.Content = "Please select Appointed Date"
            Return "False"
        End If
        Return "True"
    End Function
    ''' <summary>
    ''' Event to load contact name when form load
    ''' </summary>
    Private Sub MaintainofficersEntry_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded, MyBase.Loaded
        ' The contact name box is always refreshed from the current matter on load, whichever
        ' constructor was used.
        txtContactName.Text = oMainWindow.moCurrentMatter.ClientName
    End Sub

    ''' <summary>
    ''' CallcelClick event
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape Click Event
    ''' </summary>
    Private Sub MaintainofficersEntry_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub txtOfficersCode_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtOfficersCode.LostFocus
        ' An empty code box clears the name and opens the picker, so leaving the field blank
        ' always prompts for a contact.
        If Not String.IsNullOrEmpty(txtOfficersCode.Text) Then
            Dim strResult As String = ValidateCaseCode()
            If strResult IsNot Nothing Then
                If strResult = "0" Then
                    lblOfficersName.Text = ""
                    LoadCode()
                    Return
                Else
                    ' Any result other than "0" is taken as the officer's name and shown in the
                    ' label.
                    lblOfficersName.Text = strResult
                End If
            Else
                lblOfficersName.Text = ""
                LoadCode()
            End If

        Else
            lblOfficersName.Text = ""
            LoadCode()
        End If
    End Sub
#End Region

#Region "Functions"
    Private Sub LoadValueForEdit()
        txtOfficersCode.Text = _contactOfficer
        lblOfficersName.Text = _officersName
        ' Only the exact value "Y" ticks the box; any other text, including lowercase "y", leaves
        ' it cleared.
        chkCoSecretary.IsChecked = IIf(_coSecretary = "Y", True, False)
        If _dateAppointed.ToString <> "" Then
            deAppointed.EditValue = CDate(_dateAppointed.ToString)
        End If
        If _dateResigned <> "" Then
            deResigned.EditValue = CDate(_dateResigned.ToString)
        End If
    End Sub
    Private Sub OfficersEntryValidation()
        If txtOfficersCode.Text = Nothing Then
            lblErrorMsg.Content = "Please select officers code"
            Exit Sub
        End If
        If deAppointed.EditValue Is Nothing Then
            lblErrorMsg.Content = "Please select Appointed"
            Exit Sub
        End If
        If deResigned.EditValue Is Nothing Then
            lblErrorMsg.Content = "Please select Resigned"
            Exit Sub
        End If
    End Sub

    Public Function SaveOfficersEntry() As Boolean

        Try
            Dim bResult As Boolean = False
            ' The output parameter is seeded from a Boolean and sized at 5, and its returned value
            ' is converted back to Boolean below.
            Dim ParamOutput = New OleDbParameter("@Result", bResult)
            Dim Params = {New OleDbParameter("@Contactcode", oMainWindow.moCurrentMatter.ClientCode),
                           New OleDbParameter("@OfficerCode", txtOfficersCode.Text),
                           New OleDbParameter("@Name", lblOfficersName.Text),
                           New OleDbParameter("@CoSecretary", chkCoSecretary.IsChecked),
                           New OleDbParameter("@Appointed", If(deAppointed.EditValue Is Nothing, DBNull.Value, deAppointed.DateTime)),
                           New OleDbParameter("@Resigned", If(deResigned.DateTime Is Nothing, DBNull.Value, deResigned.DateTime)),
                          ParamOutput}
            ParamOutput.Direction = ParameterDirection.Output
            ParamOutput.Size = 5
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertOfficers"), Params, True)
            bResult = ParamOutput.Value
            Return bResult
        Catch ex As Exception
            Application.LogHandledError(ex)
            lblErrorMsg.Content = ex.Message
            Return False
        End Try
    End Function
    Public Function UpdateOfficersEntry() As Boolean
        ' This method has no Try block, so database exceptions rise to btnOk_Click.
        Dim ParamOutput = New OleDbParameter("@Result", "")
        Dim Params = {New OleDbParameter("@RecordId", _recordId),
                       New OleDbParameter("@Contactcode", oMainWindow.moCurrentMatter.ClientCode),
                       New OleDbParameter("@OfficerCode", txtOfficersCode.Text),
                       New OleDbParameter("@Name", lblOfficersName.Text.Trim),
                       New OleDbParameter("@CoSecretary", chkCoSecretary.IsChecked),
                       New OleDbParameter("@Appointed", If(deAppointed.EditValue Is Nothing, DBNull.Value, deAppointed.DateTime)),
                       New OleDbParameter("@Resigned", If(deResigned.DateTime Is Nothing, DBNull.Value, deResigned.DateTime)),
                      ParamOutput}
        ParamOutput.Direction = ParameterDirection.Output
        ParamOutput.Size = 5
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateOfficers"), Params, True)
        ' The output value is converted implicitly to the Boolean result, so a value that cannot
        ' be converted throws here.
        Return ParamOutput.Value
    End Function

    Private Sub LoadCode()
        Dim oSel = New ContactSelectionDialog(False)
        oSel.Owner = Window.GetWindow(Me)
        oSel.ShowDialog()

        ' Cancelling the picker leaves the code box and name label as they were, and the dialog is
        ' disposed on both paths.
        If oSel.Cancelled Then
            oSel.Dispose()
            oSel = Nothing
            Return
        End If

        Dim sel As ContactInfo = oSel.SelectedContact
        oSel.Dispose()
        oSel = Nothing
        ' A picker closed without a selection also leaves the fields untouched.
        If sel IsNot Nothing Then
            txtOfficersCode.Text = sel.Code
            lblOfficersName.Text = sel.Name
        End If
    End Sub

    ''' <summary>
    ''' Function to validate code exists or not
    ''' </summary>
    ''' <returns>case code if exists</returns>
    Public Function ValidateCaseCode() As String
        ' A code made only of spaces is treated as empty and returns Nothing without a query, but
        ' a non-blank code is sent untrimmed.
        If txtOfficersCode.Text.Trim <> Nothing Then
            Dim Params = {New OleDbParameter("@Code", txtOfficersCode.Text)}
            Return DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ValidateContactsCode"), Params, True)
        End If
        Return Nothing
    End Function
#End Region

End Class
