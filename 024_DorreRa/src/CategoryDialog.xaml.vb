Imports System.Data.OleDb

''' <summary>
''' Adds (mode 0) or changes (mode 1) one category of a client: its category type and category
''' (the client details and Know Your Client pages). DialogResult is True once it is saved.
''' </summary>
Partial Public Class CategoryDialog
    Inherits Window

    Private ReadOnly msClientCode As String
    Private ReadOnly mnMode As Integer
    Private ReadOnly mnRecordId As Integer
    Private mdtCategories As DataTable

    Public Sub New(ByVal sClientCode As String, ByVal sClientName As String, ByVal nMode As Integer, ByVal sCode As String, ByVal sCategoryType As String, ByVal nRecordId As Integer)
        InitializeComponent()
        msClientCode = sClientCode
        mnMode = nMode
        mnRecordId = nRecordId
        tbClient.Text = sClientName
        LoadCategories()
        If mnMode = 1 Then
            lkCategoryType.EditValue = If(sCategoryType, "").Trim
            lkCategory.EditValue = If(sCode, "").Trim
        End If
    End Sub

    Private Sub LoadCategories()
        mdtCategories = BindCategoryLists(lkCategoryType, lkCategory)
    End Sub

    ''' <summary>
    ''' CONFetchCategoryTypes: the category types (0: CTCode, CTDescription) and their categories (1:
    ''' CTCode, CCode, CDescription), bound to the two lists; returns the categories.
    ''' </summary>
    Friend Shared Function BindCategoryLists(ByVal lkCategoryType As DevExpress.Xpf.Grid.LookUp.LookUpEdit, ByVal lkCategory As DevExpress.Xpf.Grid.LookUp.LookUpEdit) As DataTable
        Try
            Dim ds As DataSet = DBCode.moKHD.FillDataSetFromStatementWithoutTransaction(ResCode.GetSQLStatement("CONFetchCategoryTypes"), True)
            If ds Is Nothing OrElse ds.Tables.Count < 2 Then Return Nothing
            lkCategoryType.ValueMember = "CTCode"
            lkCategoryType.DisplayMember = "CTDescription"
            lkCategoryType.ItemsSource = ds.Tables(0)
            lkCategory.ValueMember = "CCode"
            lkCategory.DisplayMember = "CDescription"
            lkCategory.ItemsSource = ds.Tables(1).DefaultView
            Return ds.Tables(1)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>Only the categories of the chosen type are offered.</summary>
    Friend Shared Sub FilterCategories(ByVal dtCategories As DataTable, ByVal oCategoryType As Object)
        If dtCategories Is Nothing Then Exit Sub
        dtCategories.DefaultView.RowFilter = If(oCategoryType Is Nothing, "", "CTCode = '" & oCategoryType.ToString.Replace("'", "''") & "'")
    End Sub

    Private Sub lkCategoryType_SelectedIndexChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        FilterCategories(mdtCategories, lkCategoryType.EditValue)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If lkCategoryType.EditValue Is Nothing OrElse lkCategory.EditValue Is Nothing Then
            lblError.Text = ResCode.GetResourceString("SelectCategory")
            Exit Sub
        End If
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@RecordId", mnRecordId),
                                                New OleDbParameter("@ClientCode", msClientCode),
                                                New OleDbParameter("@CategoryType", lkCategoryType.EditValue.ToString.Trim),
                                                New OleDbParameter("@Code", lkCategory.EditValue.ToString.Trim),
                                                New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(If(mnMode = 1, "CONUpdateCategory", "CONInsertCategory")), oParams, True)
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
