Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' What the action set-up dialogs (ActionDialog, TaskDialog, EmailDialog, FollowUpAction, AssociatedDocumentDialog)
''' share: reading the record they change, refusing an entry, saving and closing, the code a combo box's chosen item
''' stands for, choosing an item by its code, the text of a row's column and an action code's description. Their Cancel
''' buttons are the windows' cancel buttons.
''' </summary>
Friend Module ActionSetupDialogs

    ''' <summary>The record a dialog changes (sSqlID with its parameters); Nothing when it cannot be read (logged).</summary>
    Friend Function FetchRecord(sSqlID As String, ParamArray oParams As OleDbParameter()) As DataTable
        Try
            Return DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement(sSqlID), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>Shows why an entry is refused (a resource text) and puts the cursor in the field.</summary>
    Friend Sub Refuse(lblError As TextBlock, oField As UIElement, sResourceKey As String)
        lblError.Text = ResCode.GetResourceString(sResourceKey)
        oField.Focus()
    End Sub

    ''' <summary>Saves with sSqlID and closes the dialog with True; a failed save is logged and leaves it open.</summary>
    Friend Sub SaveAndClose(oDialog As Window, sSqlID As String, ParamArray oParams As OleDbParameter())
        Try
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(sSqlID), oParams, True)
            oDialog.DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The Tag (code) of the chosen item, or an empty string.</summary>
    Friend Function ChosenCode(oCombo As ComboBox) As String
        Dim oItem As ComboBoxItem = TryCast(oCombo.SelectedItem, ComboBoxItem)
        If oItem Is Nothing OrElse oItem.Tag Is Nothing Then Return String.Empty
        Return oItem.Tag.ToString
    End Function

    ''' <summary>Chooses the item whose Tag is sCode; no item is chosen for a code the list does not hold.</summary>
    Friend Sub ChooseCode(oCombo As ComboBox, sCode As String)
        oCombo.SelectedIndex = -1
        For Each oItem As ComboBoxItem In oCombo.Items
            If oItem.Tag IsNot Nothing AndAlso String.Equals(oItem.Tag.ToString, sCode.Trim, StringComparison.OrdinalIgnoreCase) Then
                oCombo.SelectedItem = oItem
                Exit For
            End If
        Next
    End Sub

    ''' <summary>The trimmed text of a column of the first row, or an empty string when there is none.</summary>
    Friend Function FirstRowText(dt As DataTable, sColumn As String) As String
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains(sColumn) Then Return String.Empty
        If IsDBNull(dt.Rows(0)(sColumn)) Then Return String.Empty
        Return dt.Rows(0)(sColumn).ToString.Trim
    End Function

    ''' <summary>The description of an action code (ValidateEnteredActionCode), or an empty string for a code that is not one.</summary>
    Friend Function ActionDescription(sActionCode As String) As String
        If String.IsNullOrWhiteSpace(sActionCode) Then Return String.Empty
        Dim sResult As String = Convert.ToString(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ValidateEnteredActionCode"), {New OleDbParameter("@ActionCode", sActionCode.Trim)}, True))
        Return If(sResult Is Nothing OrElse sResult = "0", String.Empty, sResult.Trim)
    End Function

End Module
