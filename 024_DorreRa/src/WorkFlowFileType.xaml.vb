' Shows the file types from a database query in a grid and lets the user add, change, delete or
' pick one. AfterLoad fills the grid first. Each toolbar button and its matching bar item call the
' same Add, Modify or Delete routine. Each of those reloads the grid only when its child dialog or
' delete query reports success. Selecting stores the focused row's Type in the shared Code
' property and closes with a true dialog result, so callers read Code after ShowDialog returns.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class FileTypeWindow
    Implements IDialog

#Region "Private Member Vars"
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so the chosen value outlives the window and every instance sees it. Cancel does not
    ''' clear it, so it keeps the last selection until the next one.
    ''' </summary>
    Public Shared Property Code As String = ""
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
#End Region

#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' The grid is filled here rather than in the constructor. Callers reach this private method
    ''' through IDialog.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        loadGrid()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub barAdd_Click(sender As Object, e As RoutedEventArgs) Handles barAdd.Click
        Add()
    End Sub
    Private Sub bAdd_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAdd.ItemClick
        Add()
    End Sub
    Private Sub barModify_Click(sender As Object, e As RoutedEventArgs) Handles barModify.Click
        Modify()
    End Sub
    Private Sub bModify_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bModify.ItemClick
        Modify()
    End Sub
    Private Sub barDelete_Click(sender As Object, e As RoutedEventArgs) Handles barDelete.Click
        Delete()
    End Sub
    Private Sub bDelete_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bDelete.ItemClick
        Delete()
    End Sub
    Private Sub gvFile_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gvFileGrid.MouseDoubleClick
        Modify()
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnSelect.Click
        ' With no focused row this value is Nothing and the click does nothing, so the window
        ' stays open.
        If gvFileGrid.GetFocusedRowCellValue("Type") IsNot Nothing Then
            Code = gvFileGrid.GetFocusedRowCellValue("Type")
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Escape closes without setting DialogResult, so a modal caller gets the same false result as
    ''' Cancel and Code is left unchanged.
    ''' </summary>
    Private Sub WorkFlowFileType_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If

    End Sub
    Private Sub loadGrid()
        ' Each call rebinds the grid to a new table from the FetchFileTypes statement. This is how
        ' Add, Modify and Delete make their changes visible.
        gvFileGrid.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchFileTypes"))

    End Sub

    Private Sub Add()
        Dim oAddWindow As New FileTypeDialog("Add") With {.Owner = Window.GetWindow(Me)}
        If oAddWindow.ShowDialog = True Then
            loadGrid()
        End If
    End Sub

    Private Sub Modify()
        If gvFileGrid.GetFocusedRowCellValue("Type") IsNot Nothing Then
            ' The child dialog is prefilled from the focused row. Type and Description are
            ' trimmed, but filePath is assigned as it comes.
            Dim oAddWindow As New FileTypeDialog("Modify") : oAddWindow.txtType.Text = gvFileGrid.GetFocusedRowCellValue("Type").ToString.Trim
            oAddWindow.txtDescription.Text = gvFileGrid.GetFocusedRowCellValue("Description").ToString.Trim
            oAddWindow.txtFilePath.Text = gvFileGrid.GetFocusedRowCellValue("filePath") : oAddWindow.Title = GetResourceString("ChangeFileType")
            oAddWindow.Owner = Window.GetWindow(Me)
            If oAddWindow.ShowDialog = True Then
                loadGrid()
            End If

        End If
    End Sub
    Private Sub Delete()
        If gvFileGrid.GetFocusedRowCellValue("Type") IsNot Nothing Then
            ' Yes is added first, so a return value of 1 means Yes. The default button is the
            ' second one, No.
            Dim aButtons As New List(Of String) : Dim iReturnValue As Integer : aButtons.Add(KHSkin.GetResourceString("YesButton")) : aButtons.Add(KHSkin.GetResourceString("NoButton"))
            iReturnValue = ShowMessage(Window.GetWindow(Me), GetResourceString("ConfirmDeleteMessage"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, aButtons, Nothing, MessageDialog.defaultButton.Button2)
            If iReturnValue = 1 Then
                ' The focused row's Type is bound as the @ActionID parameter of the delete
                ' statement.
                Dim Params() As OleDbParameter = {New OleDbParameter("@ActionID", gvFileGrid.GetFocusedRowCellValue("Type"))}
                ' The grid reloads only when the scalar result equals the string "True". Any other
                ' result leaves the grid as it was.
                If moKHD.ExecuteScalar(GetSQLStatement("DeleteFileTypes"), Params, True) = "True" Then
                    loadGrid()
                End If
            End If
        End If
    End Sub
#End Region

End Class
