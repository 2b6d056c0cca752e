Imports System.Data.OleDb

''' <summary>
''' Adds or edits one entry of the current matter's reserve ledger (ReserveLedgerPage's add and
''' modify). The page sets ReserveLedgerPage.status ("ADD" or "Edit") and ReserveLedgerPage.id
''' first. The fields are the reserve ledger's own columns, as RLFetchReserveLedger returns them
''' (the id aside): an edit shows the entry with that id, an add starts from the row it is given (the
''' ledger's latest entry) or empty. Save sends the entry's id (0 for a new one), the matter, each
''' field in the ledger's column order and the handler, and closes with True.
''' </summary>
Public Class ReserveLedgerEditor
    Inherits Window

    Private ReadOnly moFields As New Dictionary(Of DataColumn, TextBox)
    Private ReadOnly mnID As Integer
    Private WithEvents btnSave As New Button With {.Content = "Save", .Width = 80, .Margin = New Thickness(0, 0, 5, 0), .IsDefault = True}
    Private WithEvents btnCancel As New Button With {.Content = "Cancel", .Width = 80, .IsCancel = True}

    Public Sub New(ByVal oTemplate As DataRowView)
        Title = "Reserve Ledger"
        Width = 460
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        mnID = If(ReserveLedgerPage.status = "ADD", 0, ReserveLedgerPage.id)

        Dim oLedger As DataTable = Nothing
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)}
            oLedger = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("RLFetchReserveLedger"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        Dim oSource As DataRow = If(oTemplate IsNot Nothing, oTemplate.Row, Nothing)
        If mnID <> 0 AndAlso oLedger IsNot Nothing AndAlso oLedger.Columns.Contains("id") Then
            oSource = Nothing
            For Each oRow As DataRow In oLedger.Rows
                If Not IsDBNull(oRow("id")) AndAlso CInt(oRow("id")) = mnID Then oSource = oRow
            Next
        End If

        Dim oPanel As New StackPanel With {.Margin = New Thickness(10)}
        If oLedger IsNot Nothing Then
            For Each oColumn As DataColumn In oLedger.Columns
                If String.Equals(oColumn.ColumnName, "id", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim oText As New TextBox With {.Margin = New Thickness(0, 0, 0, 4)}
                If oSource IsNot Nothing AndAlso oSource.Table.Columns.Contains(oColumn.ColumnName) AndAlso Not IsDBNull(oSource(oColumn.ColumnName)) Then
                    oText.Text = oSource(oColumn.ColumnName).ToString.Trim
                End If
                oPanel.Children.Add(New TextBlock With {.Text = oColumn.ColumnName})
                oPanel.Children.Add(oText)
                moFields.Add(oColumn, oText)
            Next
        End If
        Dim oButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 6, 0, 0)}
        oButtons.Children.Add(btnSave)
        oButtons.Children.Add(btnCancel)
        oPanel.Children.Add(oButtons)
        Content = New ScrollViewer With {.Content = oPanel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .MaxHeight = 700}
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSave.Click
        Try
            Dim oParams As New List(Of OleDbParameter) From {New OleDbParameter("@id", mnID),
                                                             New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)}
            For Each oField As KeyValuePair(Of DataColumn, TextBox) In moFields
                Dim sText As String = oField.Value.Text.Trim
                Dim oValue As Object = DBNull.Value
                If sText <> "" Then oValue = Convert.ChangeType(sText, oField.Key.DataType)
                oParams.Add(New OleDbParameter("@" & MakeFieldNameValid(oField.Key.ColumnName), oValue))
            Next
            oParams.Add(New OleDbParameter("@User", CurrentUser.msCurrentHandler))
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("RLSaveReserveLedger"), oParams.ToArray, True)
            DialogResult = True
        Catch ex As Exception
            ' A value that does not fit its column (a date or amount typed wrongly) keeps the editor open.
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
