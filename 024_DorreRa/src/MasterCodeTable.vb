Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports KHSkins

''' <summary>
''' The grid of one master code table, shared by the code-table windows that the Maintenance ribbon
''' opens (DepartmentsDialog, MaintainWorkTypesWindow, FeeEarnerDialog, ...). The rows come from
''' MaintainLoadMaster and are deleted through MaintainDeleteMaster, both by master name, as in the
''' other code-table windows. The window's own named elements are joined here: btn_insert,
''' btn_change, btn_delete, the grid menu's gvAddMenu, gvChangeMenu and gvDeleteMenu, a double click
''' on a row, chk_retired (show retired codes) and Escape; a window leaves out those it lacks.
''' </summary>
Public Class MasterCodeTable

    Private ReadOnly moWindow As Window
    Private ReadOnly msMasterName As String
    Private ReadOnly moGrid As GridControl
    Private ReadOnly msCodeField As String
    Private ReadOnly mfnAdd As Action
    Private ReadOnly mfnChange As Action
    Private ReadOnly moRetired As CheckEdit

    ''' <summary>
    ''' fnAdd and fnChange open the window's entry dialog (see Edit); fnChange is only called when a
    ''' row is focused. sCodeField is the column that holds the code.
    ''' </summary>
    Public Sub New(ByVal oWindow As Window, ByVal sMasterName As String, ByVal oGrid As GridControl, ByVal fnAdd As Action, ByVal fnChange As Action, Optional ByVal sCodeField As String = "Code")
        moWindow = oWindow
        msMasterName = sMasterName
        moGrid = oGrid
        msCodeField = sCodeField
        mfnAdd = fnAdd
        mfnChange = fnChange

        Dim oButton As Button = TryCast(moWindow.FindName("btn_insert"), Button)
        If oButton IsNot Nothing Then AddHandler oButton.Click, Sub() DoAdd()
        oButton = TryCast(moWindow.FindName("btn_change"), Button)
        If oButton IsNot Nothing Then AddHandler oButton.Click, Sub() DoChange()
        oButton = TryCast(moWindow.FindName("btn_delete"), Button)
        If oButton IsNot Nothing Then AddHandler oButton.Click, Sub() Delete()

        Dim oItem As BarButtonItem = TryCast(moWindow.FindName("gvAddMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() DoAdd()
        oItem = TryCast(moWindow.FindName("gvChangeMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() DoChange()
        oItem = TryCast(moWindow.FindName("gvDeleteMenu"), BarButtonItem)
        If oItem IsNot Nothing Then AddHandler oItem.ItemClick, Sub() Delete()

        Dim oView As TableView = TryCast(moGrid.View, TableView)
        If oView IsNot Nothing Then AddHandler oView.RowDoubleClick, AddressOf View_RowDoubleClick

        moRetired = TryCast(moWindow.FindName("chk_retired"), CheckEdit)
        If moRetired IsNot Nothing Then
            AddHandler moRetired.Checked, Sub() LoadGrid()
            AddHandler moRetired.Unchecked, Sub() LoadGrid()
        End If

        AddHandler moWindow.KeyDown, AddressOf Window_KeyDown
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
    Public Function Cell(ByVal sField As String) As String
        If moGrid.VisibleRowCount = 0 Then Return ""
        Dim oValue As Object = moGrid.GetFocusedRowCellValue(sField)
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString.Trim
    End Function

    ''' <summary>
    ''' Shows the entry dialog over the window. When it returns True the grid is reloaded and the
    ''' saved code selected: sCode when changing, else the code the entry window saved last.
    ''' </summary>
    Public Sub Edit(ByVal oEntry As Window, ByVal sCode As String)
        Try
            oEntry.Owner = moWindow
            If oEntry.ShowDialog = True Then
                LoadGrid()
                SelectCode(If(sCode = "", MaintenanceEntryWindow.Category_Code, sCode))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub DoAdd()
        If mfnAdd IsNot Nothing Then mfnAdd()
    End Sub

    Private Sub DoChange()
        If mfnChange IsNot Nothing AndAlso Cell(msCodeField) <> "" Then mfnChange()
    End Sub

    ''' <summary>
    ''' After a Yes to the question, deletes the focused code and takes its row out of the grid.
    ''' </summary>
    Public Sub Delete()
        Try
            If Cell(msCodeField) = "" Then Exit Sub
            Dim aButtons As New List(Of String)
            aButtons.Add(KHSkin.GetResourceString("YesButton"))
            aButtons.Add(KHSkin.GetResourceString("NoButton"))
            If Globals.ShowMessage(moWindow, ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, aButtons, Nothing, 2) <> 1 Then Exit Sub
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
    Public Sub SelectCode(ByVal sCode As String)
        If moGrid.ItemsSource Is Nothing OrElse String.IsNullOrEmpty(sCode) Then Exit Sub
        For nRow As Integer = 0 To moGrid.VisibleRowCount - 1
            If Convert.ToString(moGrid.GetCellValue(nRow, msCodeField)).Trim = sCode.Trim Then
                moGrid.UnselectAll()
                moGrid.SelectItem(nRow)
                moGrid.View.Focus()
                moGrid.View.FocusedRowHandle = nRow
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

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Escape Then moWindow.Close()
    End Sub

End Class
