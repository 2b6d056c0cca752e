Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Adds a category to a client, or changes one (the know your client page's categories, the contacts page's
''' categories). The category type comes from the "Category Type" list (CategoryTypeDialog maintains it); the
''' record is saved with CONSaveCategory, a record id of 0 adding it. OK closes it with DialogResult True.
''' </summary>
Public Class CategoryDialog
    Implements IDialog

    Private ReadOnly msClientCode As String
    Private ReadOnly mnRecordId As Integer

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    ''' <param name="nMode">0 adds a category, 1 changes the one given by sCode, sCategoryType and nRecordId.</param>
    Public Sub New(ByVal sClientCode As String, ByVal sClientName As String, ByVal nMode As Integer,
                   ByVal sCode As String, ByVal sCategoryType As String, ByVal nRecordId As Integer)
        InitializeComponent()
        msClientCode = sClientCode
        mnRecordId = If(nMode = 0, 0, nRecordId)
        tbClient.Text = sClientCode & " - " & sClientName
        Title = If(nMode = 0, "Add Client Category", "Change Client Category")
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@mastername", "Category Type"), New OleDbParameter("@retired", "")}
            lkCategoryType.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        If nMode <> 0 Then
            lkCategoryType.EditValue = If(sCategoryType, String.Empty).Trim
            txtCode.Text = If(sCode, String.Empty).Trim
        End If
        dcLoad.DoLoaded(Me)
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    ''' <summary>
    ''' A category type and a code are needed; without them nothing is saved and the dialog stays open.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If lkCategoryType.EditValue Is Nothing OrElse lkCategoryType.EditValue.ToString.Trim = "" Then Exit Sub
        If txtCode.Text.Trim = "" Then Exit Sub
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@RecordId", mnRecordId),
                                               New OleDbParameter("@ClientCode", msClientCode),
                                               New OleDbParameter("@CategoryType", lkCategoryType.EditValue.ToString.Trim),
                                               New OleDbParameter("@Code", txtCode.Text.Trim)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONSaveCategory"), oParams, True)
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
