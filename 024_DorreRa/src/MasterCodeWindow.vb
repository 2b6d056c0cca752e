Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports KHSkins

''' <summary>
''' The base of the code-table windows that the Maintenance ribbon opens (DepartmentsDialog,
''' MaintainWorkTypesWindow, FeeEarnerDialog, ...): the grid of one master code table. The rows come
''' from MaintainLoadMaster and are deleted through MaintainDeleteMaster, both by master name, and a
''' code is added and changed in the maintenance entry window, as in the other code-table windows.
''' The window's own named elements are joined here: btn_insert, btn_change, btn_delete, the grid
''' menu's gvAddMenu, gvChangeMenu and gvDeleteMenu, a double click on a row (with a change button),
''' chk_retired (show retired codes) and Escape; a window leaves out those it lacks.
''' </summary>
Public Class MasterCodeWindow
    Inherits Window
    Implements IDialog

    Private msMasterName As String
    Private moGrid As GridControl
    Private msCodeField As String
    Private moRetired As CheckEdit

#Region "Dialog Support"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The grid is first filled here, after the dialog has loaded.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#End Region

    ''' <summary>
    ''' Called by the window after InitializeComponent: its master name, its grid and the column that
    ''' holds the code.
    ''' </summary>
    Protected Sub SetUp(ByVal sMasterName As String, ByVal oGrid As GridControl, Optional ByVal sCodeField As String = "Code")
        msMasterName = sMasterName
        moGrid = oGrid
        msCodeField = sCodeField

        Dim oButton As Button = TryCast(FindName("btn_insert"), Button)
        If oButton IsNot Nothing Then AddHandler oButton.Click, Sub() AddCode()
        oButton = TryCast(FindName("btn_change"), Button)
        If oButton IsNot Nothing Then
            AddHandler oButton.Click, Sub() DoChange()
            Dim oView As TableView = TryCast(moGrid.View, TableView)
            If oView IsNot Nothing Then AddHandler oView.RowDoubleClick, AddressOf View_RowDoubleClick
        End If
        oButton = TryCast(FindName("btn_delete"), Button)
        If oButton IsNot Nothing Then AddHandler oButton.Click, Sub() Delete()

        Dim oItem As BarButtonItem = TryCast(FindName("gvAddMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() AddCode()
        oItem = TryCast(FindName("gvChangeMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() DoChange()
        oItem = TryCast(FindName("gvDeleteMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() Delete()

        moRetired = TryCast(FindName("chk_retired"), CheckEdit)
        If moRetired IsNot Nothing Then
            AddHandler moRetired.Checked, Sub() LoadGrid()
            AddHandler moRetired.Unchecked, Sub() LoadGrid()
        End If
    End Sub

    ''' <summary>
    ''' Loads the table's codes; retired ones too while chk_retired is ticked ("Y"), else only the
    ''' current ones ("N"). The Retired column is shown only with retired codes.
    ''' </summary>
    Public Sub LoadGrid()
        Try
            Dim bRetired As Boolean = moRetired IsNot Nothing AndAlso moRetired.IsChecked = True
            Dim oParams() As OleDbParameter = {New OleDbParameter("@mastername", msMasterName),
                                               New OleDbParameter("@retired", If(bRetired, "Y", "N"))}
            moGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
            If moRetired IsNot Nothing AndAlso moGrid.Columns("Retired") IsNot Nothing Then moGrid.Columns("Retired").Visible = bRetired
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The focused row's value in the column, trimmed; empty when there is none.</summary>
    Protected Function Cell(ByVal sField As String) As String
        If moGrid.VisibleRowCount = 0 Then Return ""
        Dim oValue As Object = moGrid.GetFocusedRowCellValue(sField)
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString.Trim
    End Function

    ''' <summary>A new code of the table, in the maintenance entry window.</summary>
    Protected Overridable Sub AddCode()
        Edit(New MaintenanceEntryWindow("", msMasterName, "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    ''' <summary>
    ''' The focused code in the maintenance entry window, with its description and retired flag.
    ''' </summary>
    Protected Overridable Sub ChangeCode()
        Edit(New MaintenanceEntryWindow(Cell(msCodeField), msMasterName, Cell("Description"), "", Cell("Retired"), "", -1, 0, 0D, 0D), Cell(msCodeField))
    End Sub

    ''' <summary>
    ''' Shows the entry dialog over the window. When it returns True the grid is reloaded and the
    ''' saved code selected: sCode when changing, else the code the entry window saved last.
    ''' </summary>
    Protected Sub Edit(ByVal oEntry As Window, ByVal sCode As String)
        Try
            oEntry.Owner = Me
            If oEntry.ShowDialog = True Then
                LoadGrid()
                SelectCode(If(sCode = "", MaintenanceEntryWindow.Category_Code, sCode))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>A change needs a focused code.</summary>
    Private Sub DoChange()
        If Cell(msCodeField) <> "" Then ChangeCode()
    End Sub

    ''' <summary>
    ''' After a Yes to the question, deletes the focused code and takes its row out of the grid.
    ''' </summary>
    Private Sub Delete()
        Try
            If Cell(msCodeField) = "" Then Exit Sub
            Dim aButtons As New List(Of String)
            aButtons.Add(KHSkin.GetResourceString("YesButton"))
            aButtons.Add(KHSkin.GetResourceString("NoButton"))
            If Globals.ShowMessage(Me, ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, aButtons, Nothing, 2) <> 1 Then Exit Sub
            Dim oParams() As OleDbParameter = {New OleDbParameter("@mastername", msMasterName),
                                               New OleDbParameter("@code", Cell(msCodeField))}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParams, True)
            Dim oView As TableView = TryCast(moGrid.View, TableView)
            If oView IsNot Nothing Then oView.DeleteRow(oView.FocusedRowHandle)
            moGrid.RefreshData()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>Selects and focuses the row whose code is sCode, when there is one.</summary>
    Protected Sub SelectCode(ByVal sCode As String)
        If moGrid.ItemsSource Is Nothing OrElse String.IsNullOrEmpty(sCode) Then Exit Sub
        For nRow As Integer = 0 To moGrid.VisibleRowCount - 1
            Dim nHandle As Integer = moGrid.GetRowHandleByVisibleIndex(nRow)
            If Not moGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(moGrid.GetCellValue(nHandle, msCodeField)).Trim = sCode.Trim Then
                moGrid.UnselectAll()
                moGrid.SelectItem(nHandle)
                moGrid.View.Focus()
                moGrid.View.FocusedRowHandle = nHandle
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>A left double click on a row changes that row.</summary>
    Private Sub View_RowDoubleClick(ByVal sender As Object, ByVal e As RowDoubleClickEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Exit Sub
        Dim oHit As TableViewHitInfo = TryCast(e.HitInfo, TableViewHitInfo)
        If oHit Is Nothing OrElse oHit.RowHandle < 0 Then Exit Sub
        moGrid.View.FocusedRowHandle = oHit.RowHandle
        DoChange()
    End Sub

    Private Sub MasterCodeWindow_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then Close()
    End Sub

End Class
