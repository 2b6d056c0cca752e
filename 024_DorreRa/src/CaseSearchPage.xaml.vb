Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHWPFMatSearch

''' <summary>
''' The centre page of the search and open section's matter lists (all, my and recent matters:
''' CenterPage.GetCaseSearchPage, from the side menu, the bottom menu and the start screen). It
''' lists the matters that the matter search statement finds for the search text and the open or
''' closed choice, those of the fee earner chosen when one is (my matters keep the current
''' handler; the other lists clear the choice), and opens the matter picked in the list.
''' </summary>
Partial Public Class CaseSearchPage
    Inherits UserControl
    Implements ICenterForm

    ''' <summary>
    ''' True while the page itself sets the fee earner, so that the change does not reload the list.
    ''' </summary>
    Public mbLoading As Boolean

    Public Sub New()
        InitializeComponent()
        mbLoading = True
        lkFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlers(True)
        lkFeeEarner.EditValue = CurrentUser.msCurrentHandler
        mbLoading = False
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility <> Visibility.Visible Then Exit Sub
        lvMatters.ItemsSource = FindMatters(txtSearch.Text.Trim, ClosedOption, Convert.ToString(lkFeeEarner.EditValue))
    End Sub

    ''' <summary>
    ''' "N" open matters, "Y" closed ones, "B" both, as the matter search statement takes them.
    ''' </summary>
    Private ReadOnly Property ClosedOption As String
        Get
            If rbClosed.IsChecked = True Then Return "Y"
            If rbBoth.IsChecked = True Then Return "B"
            Return "N"
        End Get
    End Property

    ''' <summary>
    ''' The matters of the matter search statement for the text and closed option, kept to the fee
    ''' earner's when sFeeEarner is given.
    ''' </summary>
    Public Shared Function FindMatters(sSearch As String, sClosed As String, sFeeEarner As String) As List(Of MatterListEntry)
        Dim oMatters As New List(Of MatterListEntry)
        Dim oFound As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("XMLMatterSearch", CaseSearchMatters.SearchXml(sSearch, sClosed, CurrentUser.msCurrentHandler))
        For Each oRow As DataRow In CaseSearchMatters.Rows(oFound, sFeeEarner)
            Dim oValue As Func(Of String, String) = Function(sColumn) If(oRow.Table.Columns.Contains(sColumn), oRow(sColumn).ToString.Trim, String.Empty)
            oMatters.Add(New MatterListEntry With {.Matter = oValue("Code"), .ClientCode = oValue("ClientCode"), .Name = oValue("Name"),
                         .Description = oValue("Description"), .FE = oValue("FeeCode"), .Closed = If(oValue("Closed") = String.Empty, "N", oValue("Closed"))})
        Next
        If oFound IsNot Nothing Then oFound.Dispose()
        Return oMatters
    End Function

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        ReloadPage()
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Key.Enter Then
            ReloadPage()
            e.Handled = True
        End If
    End Sub

    Private Sub OpenClosed_Checked(sender As Object, e As RoutedEventArgs) Handles rbOpen.Checked, rbClosed.Checked, rbBoth.Checked
        If Not mbLoading AndAlso IsLoaded Then ReloadPage()
    End Sub

    Private Sub lkFeeEarner_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles lkFeeEarner.EditValueChanged
        If Not mbLoading Then ReloadPage()
    End Sub

    ''' <summary>
    ''' The matter picked becomes the current matter and its client and case section opens.
    ''' </summary>
    Private Sub OpenSelectedMatter()
        Dim oItem As MatterListEntry = TryCast(lvMatters.SelectedItem, MatterListEntry)
        If oItem Is Nothing Then Exit Sub
        SetCurrentMatterAndFormFields(oItem.Matter)
        oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
    End Sub

    Private Sub lvMatters_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        OpenSelectedMatter()
    End Sub

    Private Sub lvMatters_KeyDown(sender As Object, e As KeyEventArgs) Handles lvMatters.KeyDown
        If e.Key = Key.Enter Then
            OpenSelectedMatter()
            e.Handled = True
        End If
    End Sub

End Class
