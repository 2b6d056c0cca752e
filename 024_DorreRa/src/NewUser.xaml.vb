' Collects a new user's name, handler code, team, role and rate, and creates that user through
' named database calls. AfterLoad fills and lays out the team lookup, and typing a name fills the
' code with the name's initials. The OK handler checks the inputs in a fixed order and rejects a
' code that is already in use. It then runs CreateUser, sets activation and privileges, and
' closes. The caller reads Cancelled and NewlyAddedUser once the window has closed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHSkins

Public Class NewUserDialog
    Inherits Window
    Implements IDialog
    ''' <summary>
    ''' Set to True by HandleCancel and to False by HandleAccepted; it keeps its default of False if
    ''' the window is closed any other way.
    ''' </summary>
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Holds the handler code only after CreateUser has succeeded; it stays Nothing when the dialog
    ''' is cancelled or creation fails.
    ''' </summary>
    Private _NewlyAddedUser As String
    ''' <summary>
    ''' Binds the team list and shows only Code and Name. Columns are looked up by name, so each
    ''' name listed here must match a column produced from the HandlerListItem items.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

        leTeam.ItemsSource = HandlerListItem.GetAllTeams
        leTeam.DisplayMember = "Name"
        leTeam.ValueMember = "Code"

        leTeam.gList.Columns("Code").Width = 50
        leTeam.gList.Columns("Name").Width = 200

        leTeam.gList.Columns("Team").Visible = False

        leTeam.gList.Columns("Team").Visible = False
        leTeam.gList.Columns("ExchangeAlias").Visible = False
        leTeam.gList.Columns("Retired").Visible = False
        leTeam.gList.Columns("IsTeamCode").Visible = False
        leTeam.gList.Columns("Branch").Visible = False
        leTeam.gList.Columns("Nominal").Visible = False
        leTeam.gList.Columns("TeamName").Visible = False
        leTeam.gList.Columns("Email").Visible = False
        leTeam.gList.Columns("BitWiseID").Visible = False

        leTeam.gListView.AutoWidth = True

    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Property NewlyAddedUser As String
        Get
            Return _NewlyAddedUser
        End Get
        Set(value As String)
            _NewlyAddedUser = value
        End Set
    End Property

    ''' <summary>
    ''' Marks the dialog as accepted before closing, so the caller sees Cancelled = False.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        Cancelled = False
        Me.Close()

    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel

        Cancelled = True
        Me.Close()

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.HandleCancel()

    End Sub
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        ' A role must be chosen before any other check runs; the four radio states are combined,
        ' and the message shows only when none is checked.
        If (radHandler.IsChecked Or radPartner.IsChecked Or radSupportStaff.IsChecked Or radOther.IsChecked) = False Then

            Dim userOptions = New List(Of String)
            userOptions.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PleaseSelect"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)
            Exit Sub

        End If

        Try
            Dim dRate As Decimal
            dRate = Math.Round(CDec(tbRate.tbText.EditValue), 2, MidpointRounding.AwayFromZero)
        Catch
            'do nothing for now
        End Try

        ' The checks run in order: name, code, team item, then team value. Each one shows a
        ' message, focuses the field at fault and leaves the dialog open.
        If tbUserName.Text.Trim = "" Then
            Dim userOptions = New List(Of String)
            userOptions.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PleaseEnter"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)
            tbUserName.Focus()
            Exit Sub
        End If
        If tbHandlerCode.Text.Trim = "" Then

            Dim userOptions = New List(Of String)
            userOptions.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PleaseEnter"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)
            tbHandlerCode.Focus()
            Exit Sub

        End If
        If leTeam.SelectedItem Is Nothing Then

            Dim userOptions = New List(Of String)
            userOptions.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PleaseSelect"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)
            leTeam.Focus()
            Exit Sub

        End If
        ' A selected item can still carry an empty value, so the bound Code value is checked on
        ' its own.
        If String.IsNullOrEmpty(leTeam.EditValue) Then

            Dim userOptions = New List(Of String)
            userOptions.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PleaseSelect"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)
            leTeam.Focus()
            Exit Sub

        End If

        ' The comparison ignores case, so "abc" matches an existing "ABC". The dialog stays open
        ' so the code can be edited.
        Dim allhandler As List(Of HandlerListItem) = HandlerListItem.GetAllHandlers(False)
        For Each existingHandler In allhandler

            If existingHandler.Code.ToUpper = tbHandlerCode.Text.ToUpper Then

                Dim userOptions = New List(Of String)
                userOptions.Add(KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CodeAlreadyExistInHandler"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Exclamation, userOptions, Nothing, 1)

                Exit Sub
            End If

        Next

        ' Maps the role to a one-letter status. The Else branch covers Other, since at least one
        ' radio button is known to be checked by this point.
        Dim strCaseStatus As String
        If Me.radHandler.IsChecked Then

            strCaseStatus = "L"

        ElseIf Me.radSupportStaff.IsChecked Then

            strCaseStatus = "S"

        ElseIf Me.radPartner.IsChecked Then

            strCaseStatus = "P"

        Else

            strCaseStatus = "F"

        End If

        ' An empty rate is sent as an empty string, and any entered value is sent as its text.
        Dim dResult As String = ""
        If Not tbRate.tbText.EditValue Is Nothing Then

            dResult = CStr(tbRate.tbText.EditValue)

        End If
        ' Arguments go in the order code, team code, name, status, email, rate. Only a result
        ' above zero continues; otherwise the dialog stays open with no message.
        Dim objResult = DBCode.ExecuteNonQueryStayConnected("CreateUser", {tbHandlerCode.Text, leTeam.EditValue, tbUserName.Text, strCaseStatus, tbEmailaddress.Text, dResult})

        If objResult > 0 Then

            ' Three hashes are made, each keyed on the handler code. The code is hashed with
            ' itself, "Yes" is hashed with the code, and "No" is hashed with the code plus
            ' "Supervisor".
            Dim strUser As String = Globals.HashString(tbHandlerCode.Text, tbHandlerCode.Text)

            Dim encYes As String = Globals.HashString("Yes", tbHandlerCode.Text)

            Dim encNo As String = Globals.HashString("No", tbHandlerCode.Text & "Supervisor")

            ' Privileges are set to "0" only if the activation call reports success. The user is
            ' recorded and the dialog closes either way.
            If DBCode.ExecuteNonQuery("ChangeHandlerActivation", {tbHandlerCode.Text, encYes, strUser, encNo}) Then
                DBCode.ExecuteNonQueryStayConnected("SetHandlerPrivileges", {tbHandlerCode.Text, "0"})
            End If

            ' Must be set before HandleAccepted closes the window, so the caller can read it.
            Me.NewlyAddedUser = tbHandlerCode.Text
            Me.HandleAccepted()

        End If

    End Sub
    ''' <summary>
    ''' Builds the code from the first letter of each word, splitting at whichever comes first of a
    ''' space or an apostrophe. For "mary o'brien smith": the space at 4 comes before the apostrophe
    ''' at 6, giving "M" then "O". In "o'brien smith" the apostrophe at 1 comes before the space at
    ''' 7, giving "B", then "S", so the code is "MOBS". This replaces any hand-typed code on every
    ''' change.
    ''' </summary>
    Private Sub tbUserName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbUserName.TextChanged

        Dim strString As String = tbUserName.Text.Trim

        If Not String.IsNullOrEmpty(strString) Then

            Dim strHandler As String = strString.Substring(0, 1).ToUpper
            Dim iBreakPoint As Integer = strString.IndexOf(" ")
            Dim iBreakPoint2 As Integer = strString.IndexOf("'")

            If iBreakPoint2 > -1 AndAlso ((iBreakPoint2 < iBreakPoint) Or iBreakPoint < 0) Then

                iBreakPoint = iBreakPoint2

            End If

            Do Until iBreakPoint <= -1

                ' Trimming skips repeated separators. A name that ends in a separator leaves an
                ' empty string, which ends the loop.
                strString = strString.Substring(iBreakPoint + 1).Trim

                If String.IsNullOrEmpty(strString) Then

                    Exit Do

                End If

                strHandler = strHandler & strString.Substring(0, 1).ToUpper
                iBreakPoint = strString.IndexOf(" ")
                iBreakPoint2 = strString.IndexOf("'")

                If iBreakPoint2 > -1 AndAlso ((iBreakPoint2 < iBreakPoint) Or iBreakPoint < 0) Then

                    iBreakPoint = iBreakPoint2

                End If

            Loop

            If Not String.IsNullOrEmpty(strHandler) Then

                Me.tbHandlerCode.Text = strHandler

            End If

        End If

    End Sub
    Private Sub NewUser_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown

        If e.Key = Key.Escape Then

            Me.HandleCancel()

        End If

    End Sub
    ''' <summary>
    ''' Runs when the lookup resets its columns and applies the same widths and hidden columns
    ''' again.
    ''' </summary>
    Private Sub leTeam_ResetColumns() Handles leTeam.ResetColumns

        leTeam.gList.Columns("Code").Width = 50
        leTeam.gList.Columns("Name").Width = 200

        leTeam.gList.Columns("ExchangeAlias").Visible = False
        leTeam.gList.Columns("Retired").Visible = False
        leTeam.gList.Columns("IsTeamCode").Visible = False
        leTeam.gList.Columns("Branch").Visible = False
        leTeam.gList.Columns("Nominal").Visible = False
        leTeam.gList.Columns("TeamName").Visible = False
        leTeam.gList.Columns("Email").Visible = False
        leTeam.gList.Columns("BitWiseID").Visible = False

        leTeam.gListView.AutoWidth = True

    End Sub
    ''' <summary>
    ''' MaxLength is set after InitializeComponent, because the text box does not exist before it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        tbHandlerCode.MaxLength = Globals.MaxHandlerLength
    End Sub
End Class
