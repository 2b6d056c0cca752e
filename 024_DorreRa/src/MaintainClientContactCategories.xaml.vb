''' <summary>
''' Adds or changes one category of a client's other contact: its type, category, date and ten
''' prompts. The row goes into the contact window's category table (dtContactCategories), which
''' that window saves with the contact; DialogResult is True when a row was written.
''' </summary>
Partial Public Class MaintainClientContactCategories
    Inherits Window

    Private ReadOnly moContactNumber As Object
    Private ReadOnly msRowNumber As String = String.Empty
    Private mdtCategories As DataTable

    ''' <summary>A new category for the contact.</summary>
    Public Sub New(ByVal oContactNumber As Object, ByVal sContactName As String)
        InitializeComponent()
        moContactNumber = oContactNumber
        tbContact.Text = sContactName
        LoadCategories()
    End Sub

    ''' <summary>The contact's category in row RowNumber of the table, to change.</summary>
    Public Sub New(ByVal oContactNumber As Object, ByVal sContactName As String, ByVal sCTCode As String, ByVal sCCode As String, ByVal sDate As String,
                   ByVal sPrompt1 As String, ByVal sPrompt2 As String, ByVal sPrompt3 As String, ByVal sPrompt4 As String, ByVal sPrompt5 As String,
                   ByVal sPrompt6 As String, ByVal sPrompt7 As String, ByVal sPrompt8 As String, ByVal sPrompt9 As String, ByVal sPrompt10 As String,
                   ByVal sRowNumber As String)
        Me.New(oContactNumber, sContactName)
        msRowNumber = sRowNumber
        lkCategoryType.EditValue = sCTCode
        lkCategory.EditValue = sCCode
        Dim dDate As Date
        If Date.TryParse(sDate, dDate) Then deCategoryDate.EditValue = dDate
        Dim aPrompts() As String = {sPrompt1, sPrompt2, sPrompt3, sPrompt4, sPrompt5, sPrompt6, sPrompt7, sPrompt8, sPrompt9, sPrompt10}
        For i As Integer = 0 To 9
            PromptBox(i + 1).Text = aPrompts(i)
        Next
    End Sub

    Private Function PromptBox(ByVal n As Integer) As DevExpress.Xpf.Editors.TextEdit
        Return CType(FindName("txtPrompt" & n), DevExpress.Xpf.Editors.TextEdit)
    End Function

    ''' <summary>
    ''' CONFetchCategoryTypes: the category types (0: CTCode, CTDescription) and their categories (1:
    ''' CTCode, CCode, CDescription).
    ''' </summary>
    Private Sub LoadCategories()
        Try
            Dim ds As DataSet = DBCode.moKHD.FillDataSetFromStatementWithoutTransaction(ResCode.GetSQLStatement("CONFetchCategoryTypes"), True)
            If ds Is Nothing OrElse ds.Tables.Count < 2 Then Exit Sub
            lkCategoryType.ValueMember = "CTCode"
            lkCategoryType.DisplayMember = "CTDescription"
            lkCategoryType.ItemsSource = ds.Tables(0)
            mdtCategories = ds.Tables(1)
            lkCategory.ValueMember = "CCode"
            lkCategory.DisplayMember = "CDescription"
            lkCategory.ItemsSource = mdtCategories.DefaultView
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>Only the categories of the chosen type are offered.</summary>
    Private Sub lkCategoryType_SelectedIndexChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If mdtCategories Is Nothing Then Exit Sub
        mdtCategories.DefaultView.RowFilter = If(lkCategoryType.EditValue Is Nothing, "", "CTCode = '" & lkCategoryType.EditValue.ToString.Replace("'", "''") & "'")
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If lkCategoryType.EditValue Is Nothing OrElse lkCategory.EditValue Is Nothing Then
            lblError.Text = ResCode.GetResourceString("SelectCategory")
            Exit Sub
        End If
        Dim dt As DataTable = MaintainContactOtherContactWindow.dtContactCategories
        Dim oRow As DataRow = Nothing
        If msRowNumber <> String.Empty Then
            oRow = dt.AsEnumerable.FirstOrDefault(Function(r) r("RowNumber").ToString = msRowNumber)
        End If
        If oRow Is Nothing Then
            oRow = dt.NewRow
            oRow("RowNumber") = (dt.Rows.Count + 1).ToString
            oRow("CatId") = 0
            dt.Rows.Add(oRow)
        End If
        oRow("CTCode") = lkCategoryType.EditValue
        oRow("CTDescription") = lkCategoryType.DisplayText
        oRow("CCode") = lkCategory.EditValue
        oRow("CDescription") = lkCategory.DisplayText
        oRow("Date") = If(deCategoryDate.EditValue.HasValue, CObj(deCategoryDate.EditValue.Value), DBNull.Value)
        For i As Integer = 1 To 10
            oRow("Prompt" & i) = PromptBox(i).Text
        Next
        oRow("ContactNum") = moContactNumber
        DialogResult = True
    End Sub

End Class
