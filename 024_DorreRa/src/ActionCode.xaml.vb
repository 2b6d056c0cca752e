' Code for a window that edits a workflow action. It turns the checked radio buttons into
' one-letter codes and runs add, modify and delete for action records, dependent tasks and
' workflow e-mails. Each edit opens a modal dialog owned by this window, or runs a parameterised
' SQL statement after a Yes/No confirmation, and then calls RefreshGrid. The action code in
' txtActionCode and the focused row of each grid are the shared keys that every operation reads.
Option Explicit On
Option Strict Off

Imports System.Data.OleDb
Imports System.Windows
Imports KHSkins
Imports KHDialogs

Partial Public Class CaseActionWindow
    Inherits System.Windows.Window
    Implements IDialog

#Region "Declarations"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Tests the buttons in a fixed order and returns the letter for the first checked one, so the
    ''' order decides the result if more than one is checked. For example, with RaAppoinment checked
    ''' it returns "P". If none is checked it returns Nothing.
    ''' </summary>
    Private Function GetActionCategory() As String
        Dim ActionCategory As String = Nothing
        If RaAction.IsChecked Then
            ActionCategory = "A"
        ElseIf RaFixedDate.IsChecked Then
            ActionCategory = "F"
        ElseIf RaNote.IsChecked Then
            ActionCategory = "N"
        ElseIf RaAppoinment.IsChecked Then
            ActionCategory = "P"
        ElseIf RaRemainder.IsChecked Then
            ActionCategory = "R"
        ElseIf RaEmail.IsChecked Then
            ActionCategory = "E"
        ElseIf RaDictation.IsChecked Then
            ActionCategory = "D"
        ElseIf RaLink.IsChecked Then
            ActionCategory = "L"
        ElseIf RaPhone.IsChecked Then
            ActionCategory = "T"
        ElseIf Raundertaking.IsChecked Then
            ActionCategory = "U"
        ElseIf RaStatute.IsChecked Then
            ActionCategory = "S"
        ElseIf RaCritical.IsChecked Then
            ActionCategory = "C"
        ElseIf RaCourt.IsChecked Then
            ActionCategory = "O"
        ElseIf RaScanned.IsChecked Then
            ActionCategory = "M"
        ElseIf RaCheque.IsChecked Then
            ActionCategory = "Q"
        ElseIf CPhotoID.IsChecked Then
            ActionCategory = "K"
        ElseIf CNonPhotoID.IsChecked Then
            ActionCategory = "I"
        ElseIf CCorporateID.IsChecked Then
            ActionCategory = "V"
        End If
        Return ActionCategory
    End Function

    ''' <summary>
    ''' Same first-match pattern as GetActionCategory, giving "I", "O", "P" or Nothing. Comparing
    ''' IsChecked = True treats an unset (Nothing) state as unchecked.
    ''' </summary>
    Private Function GetProcessType() As String
        Dim ProcessType As String = Nothing
        If RaIn.IsChecked = True Then
            ProcessType = "I"
        ElseIf RaOut.IsChecked = True Then
            ProcessType = "O"
        ElseIf RaProcess.IsChecked = True Then
            ProcessType = "P"
        End If
        Return ProcessType
    End Function

    ''' <summary>
    ''' Returns "N", "P", "E" or "A" for the checked publishing option, or Nothing when none is
    ''' checked.
    ''' </summary>
    Private Function GetPublisher() As String
        Dim Publisher As String = Nothing
        If RaNone.IsChecked = True Then
            Publisher = "N"
        ElseIf RaWEB.IsChecked = True Then
            Publisher = "P"
        ElseIf RaExport.IsChecked = True Then
            Publisher = "E"
        ElseIf RaAll.IsChecked = True Then
            Publisher = "A"
        End If
        Return Publisher
    End Function
    Private Sub AddActionRecord()

        ' An action code is required first. Without one, the user gets a warning with a single OK
        ' button and no dialog opens.
        If String.IsNullOrEmpty(txtActionCode.Text) Then
            Dim Button As New List(Of String)
            Button.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, Button, Nothing, 1)

        Else
            ' Opens the dialog in "Add" mode with order 0. ShowDialog returns a nullable Boolean,
            ' so the grid refreshes only when the dialog ends with True, not on cancel or close.
            If New ActionDialog("Add", txtActionCode.Text.Trim, 0) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
                RefreshGrid()
            End If
        End If

    End Sub

    Private Sub Modify()
        ' Does nothing when no row is focused or the focused row has no ORDER value.
        If gvRecord.GetFocusedRowCellValue("ORDER") IsNot Nothing Then
            If New ActionDialog("Modify", txtActionCode.Text.Trim, gvRecord.GetFocusedRowCellValue("ORDER")) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
                RefreshGrid()
            End If
        End If


    End Sub
    Private Sub delete()
        If gvRecord.GetFocusedRowCellValue("ORDER") IsNot Nothing Then
            Dim Button As New List(Of String)

            Button.Add(KHSkin.GetResourceString("YesButton"))
            Button.Add(KHSkin.GetResourceString("NoButton"))
            ' A result of 1 is taken as confirmation, matching "Yes" as the first button added.
            ' Any other result leaves the record in place.
            Dim Result As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, Button, Nothing, 2)
            If Result = 1 Then 'delete

                ' Parameters(1) makes a two-element array. OleDb binds parameters by position, not
                ' by name, so this order must match the placeholders in the DeleteCommands
                ' statement.
                Dim Parameters(1) As OleDbParameter
                ' Uses the untrimmed action code text, while the add and modify paths pass trimmed
                ' text.
                Parameters(0) = New OleDbParameter("@ActionCode", txtActionCode.Text)
                Parameters(1) = New OleDbParameter("@Order", gvRecord.GetFocusedRowCellValue("ORDER"))
                ' The grid refreshes only when the scalar result equals "True". Option Strict Off
                ' lets the returned object be compared to the string directly.
                If DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteCommands"), Parameters, True) = "True" Then
                    RefreshGrid()
                End If

            End If
        End If


    End Sub

    Private Sub AddTask()
        ' A new task gets the action description, the action code and an empty record ID.
        If New TaskDialog("Add", txtAction.Text, txtActionCode.Text, "") With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
            RefreshGrid()
        End If

    End Sub

    Private Sub ModifyTask()
        ' Tasks are keyed by the RECORDID of the focused task row. The call is skipped when there
        ' is none.
        If gvTask.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            If New TaskDialog("Modify", txtAction.Text, txtActionCode.Text, gvTask.GetFocusedRowCellValue("RECORDID")) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
                RefreshGrid()
            End If
        End If
    End Sub
    Private Sub DeleteTask()
        If gvTask.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            Dim Button As New List(Of String)

            Button.Add(KHSkin.GetResourceString("YesButton"))
            Button.Add(KHSkin.GetResourceString("NoButton"))
            Dim Result As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, Button, Nothing, 2)
            If Result = 1 Then 'delete

                ' The array has one element, so the DeleteDependentAction statement is expected to
                ' take a single positional parameter.
                Dim Parameters(0) As OleDbParameter
                Parameters(0) = New OleDbParameter("@RecordID", gvTask.GetFocusedRowCellValue("RECORDID"))

                If DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteDependentAction"), Parameters, True) = "True" Then
                    RefreshGrid()
                End If

            End If
        End If

    End Sub

    Private Sub AddEmail()
        ' StartDocAssist is called before the e-mail dialog opens, in both the add and modify
        ' paths.
        Globals.StartDocAssist()
        If New EmailDialog("Add", "", txtActionCode.Text.Trim) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
            RefreshGrid()
        End If
    End Sub

    Private Sub ModifyEmail()
        If gvEmail.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            Globals.StartDocAssist()

            ' The record ID comes first and the trimmed action code second, the reverse of the
            ' TaskDialog argument order.
            If New EmailDialog("Modify", gvEmail.GetFocusedRowCellValue("RECORDID"), txtActionCode.Text.Trim) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
                RefreshGrid()
            End If
        End If
    End Sub
    Private Sub DeleteEmail()
        If gvEmail.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            Dim Button As New List(Of String)

            Button.Add(KHSkin.GetResourceString("YesButton"))
            Button.Add(KHSkin.GetResourceString("NoButton"))
            Dim Result As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, Button, Nothing, 2)
            If Result = 1 Then 'delete

                Dim Parameters(0) As OleDbParameter
                Parameters(0) = New OleDbParameter("@RecordID", gvEmail.GetFocusedRowCellValue("RECORDID"))

                ' Unlike the other deletes, the scalar result is not checked here. The grid
                ' refreshes whenever the user confirms.
                DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteWorkFlowEmail"), Parameters, True)
                RefreshGrid()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Clears only the charge arrangement text box and leaves the other fields unchanged.
    ''' </summary>
    Private Sub btnClearArrangement_Click(sender As Object, e As RoutedEventArgs) Handles btnClearArrangement.Click
        txtChargeArrangement.Text = ""
    End Sub
End Class
