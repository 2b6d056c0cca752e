Imports System.Data.OleDb

''' <summary>
''' The document classes (FetchDocumentClass): pick one (ClassCode holds it after OK), or add and
''' edit them through DocumentClassDialog. Opened from the ribbon ("RibbonBar") it is the classes'
''' maintenance list.
''' </summary>
Public Class WorkFlowDocumentClass
    Implements IDialog

    ''' <summary>
    ''' The class picked, or the one last saved in DocumentClassDialog.
    ''' </summary>
    Public Shared Property ClassCode As String = String.Empty

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Private msFrom As String

    Public Sub New(ByVal sFrom As String)
        InitializeComponent()
        msFrom = sFrom
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Dim oParams() As OleDbParameter = {New OleDbParameter("@Retired", If(msFrom = "RibbonBar", "Y", "N"))}
        dgClasses.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDocumentClass"), oParams).DefaultView
    End Sub

    Private Function SelectedRow() As DataRowView
        Return TryCast(dgClasses.SelectedItem, DataRowView)
    End Function

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Dim oRow As DataRowView = SelectedRow()
        If oRow Is Nothing Then
            If msFrom <> "RibbonBar" Then Exit Sub
        Else
            ClassCode = oRow.Row(0).ToString
        End If
        Cancelled = False
        DialogResult = True
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub EditClass(ByVal sStatus As String, ByVal oRow As DataRowView)
        Dim oDialog As DocumentClassDialog
        If oRow Is Nothing Then
            oDialog = New DocumentClassDialog(sStatus, String.Empty, String.Empty, String.Empty)
        Else
            oDialog = New DocumentClassDialog(sStatus, oRow.Row(0).ToString, oRow.Row(1).ToString, If(oRow.Row.Table.Columns.Count > 2, oRow.Row(2).ToString, String.Empty))
        End If
        oDialog.Owner = Me
        If oDialog.ShowDialog().GetValueOrDefault() Then AfterLoad()
    End Sub

    Private Sub WorkFlowDocumentClass_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs)
        EditClass("Add", Nothing)
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As RoutedEventArgs)
        If SelectedRow() IsNot Nothing Then EditClass("Modify", SelectedRow())
    End Sub

    Private Sub dgClasses_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

End Class
