Imports System.Data.OleDb

''' <summary>
''' Copies the current case's diary actions (those selected, or all), their attachments, its
''' associates and its other case details to another existing case (the Case ribbon's Copy Case).
''' </summary>
Partial Public Class CopyCaseWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
        txtSourceMatter.Text = oMainWindow.moCurrentMatter.MatterCode
        LoadActions()
    End Sub

    ''' <summary>The source case's diary actions (CopyCaseFetchCaseAction).</summary>
    Private Sub LoadActions()
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@MatterCode", txtSourceMatter.Text)}
            gcActions.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CopyCaseFetchCaseAction"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnSearchTarget_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sMatter As String = txtTargetMatter.Text
        Globals.DoMatterSearch(Me, sMatter, True)
        txtTargetMatter.Text = sMatter
    End Sub

    Private Function MatterParams(ByVal sTarget As String) As OleDbParameter()
        Return {New OleDbParameter("@SourceMatter", txtSourceMatter.Text), New OleDbParameter("@TargetMatter", sTarget)}
    End Function

    ''' <summary>CopyCaseMatterCheck as the merge and write-off windows send it: the case code, read from the @Result output (1: the database holds the case).</summary>
    Private Function MatterExists(ByVal sCase As String) As Boolean
        Dim pResult As New OleDbParameter("@Result", "") With {.Direction = ParameterDirection.Output, .Size = 255}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseMatterCheck"), {New OleDbParameter("@CaseCode", sCase), pResult}, True)
        Return Integer.Parse(pResult.Value.ToString) = 1
    End Function

    Private Sub btnCopy_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sTarget As String = txtTargetMatter.Text.Trim
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
        Try
            ' The target must be another case the database holds.
            If sTarget = String.Empty OrElse sTarget = txtSourceMatter.Text OrElse Not MatterExists(sTarget) Then
                Globals.ShowMessage(Me, ResCode.GetResourceString("ValidMatter", Globals.MatterLabel, sTarget), Title, MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
                Exit Sub
            End If
            If chkActions.IsChecked = True AndAlso gcActions.VisibleRowCount > 0 Then
                Dim aHandles() As Integer = gcActions.GetSelectedRowHandles
                If aHandles Is Nothing OrElse aHandles.Length = 0 Then aHandles = Enumerable.Range(0, gcActions.VisibleRowCount).ToArray
                For Each nHandle As Integer In aHandles
                    Dim oActionId As Object = gcActions.GetCellValue(nHandle, "ACTIONID")
                    Dim oParams() As OleDbParameter = {New OleDbParameter("@SourceMatter", txtSourceMatter.Text), New OleDbParameter("@TargetMatter", sTarget),
                                                        New OleDbParameter("@ActionId", oActionId), New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseAction"), oParams, True)
                    If chkAttachments.IsChecked = True Then
                        Dim oAttach() As OleDbParameter = {New OleDbParameter("@SourceMatter", txtSourceMatter.Text), New OleDbParameter("@TargetMatter", sTarget),
                                                            New OleDbParameter("@ActionId", oActionId)}
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseDiaryAttachments"), oAttach, True)
                    End If
                Next
            End If
            If chkAssociates.IsChecked = True Then DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseCaseAssociates"), MatterParams(sTarget), True)
            If chkOtherCase.IsChecked = True Then DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseInsertOtherCase"), MatterParams(sTarget), True)
            lblStatus.Text = ResCode.GetResourceString("CopyCaseWizard") & ": " & txtSourceMatter.Text & " > " & sTarget
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub

End Class
