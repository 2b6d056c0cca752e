' Lists fee types in a DevExpress grid and lets the user add, edit and delete them. AfterLoad
' fills the grid from Globals.FeeTypes. After MaintenanceEntryWindow reports success for an add or
' edit, the grid is reloaded with bForce set to True and the affected row is reselected by
' RecordID. Deletion packs the selected IDs into one XML document and sends it in a single
' DeleteFeeType call, then reloads. Toolbar buttons, context menu items and a left double-click
' all lead to the same handlers, and Escape closes the window.
Imports KHSkins
Imports KHSkins.KHSkin
Imports KHSkins.KHFunctionsWPF
Imports KHDocManager.DocEventManager
Imports System.Xml
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel

Public Class FeeTypeMaintenanceWindow
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
#Region "  Standard Form Functions"
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#End Region

#Region " Event Handlers "
    Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Unlike EditFeeType, no ID or description is passed, so the entry window opens
            ' without an existing record; "FeeTypes" names the category and the remaining
            ' arguments are blanks and defaults.
            Dim w As New DorreRa.MaintenanceEntryWindow("", "FeeTypes", "", "", "", "", -1, 0, 0, 0)
            w.Owner = Window.GetWindow(Me)
            Dim oResult = w.ShowDialog()
            If oResult = True Then
                LoadGrid(True)
                ' The new record's code is read from the shared
                ' MaintenanceEntryWindow.Category_Code after the forced reload, so the freshly
                ' added row can be highlighted.
                SelectItem(CInt(MaintenanceEntryWindow.Category_Code))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        EditFeeType()
    End Sub
    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvFeeTypes.SelectedItems.Count > 0 Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                ' DeleteFeeTypes runs only when ShowMessage returns 1; any other response leaves
                ' the selection and data untouched.
                Dim nConfirmResponse As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FeeTypesDeletePrompt"), _
                                                                      ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, oButtons, Nothing, 1)
                If nConfirmResponse = 1 Then
                    DeleteFeeTypes()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gvAddMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' Menu clicks reuse the button handlers with the menu's event args, which is harmless
        ' because those handlers read neither sender nor e.
        btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub
    Private Sub gvDeleteMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub
    Private Sub tvFeeTypes_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles tvFeeTypes.RowDoubleClick
        ' Only left-button double-clicks open the editor.
        If Not e.ChangedButton = Input.MouseButton.Left Then Exit Sub

        Dim hitinfo As TableViewHitInfo = Nothing
        Try
            hitinfo = TryCast(e.HitInfo, TableViewHitInfo)
        Catch
        End Try
        ' If the hit info is not a TableViewHitInfo, the cast yields Nothing and the handler ends
        ' without editing.
        If hitinfo Is Nothing Then Exit Sub
        Try
            EditFeeType()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub MaintainContactType_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
#End Region
#Region " Functions "
    Private Sub LoadGrid(Optional ByVal bForce As Boolean = False)
        Try
            ' The initial load from AfterLoad passes False, while every reload after an insert,
            ' edit or delete passes True.
            gvFeeTypes.ItemsSource = Globals.FeeTypes(bForce)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub SelectItem(ByVal RecordID As Integer)
        ' With no source or no visible rows there is nothing to search, so nothing is selected.
        If gvFeeTypes.ItemsSource Is Nothing OrElse gvFeeTypes.VisibleRowCount = 0 Then Exit Sub
        'Find the row number and select the row that is being used
        Dim nCnt As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0
        For nCnt = 0 To gvFeeTypes.VisibleRowCount - 1
            nHandle = gvFeeTypes.GetRowHandleByVisibleIndex(nCnt)
            ' Group rows are skipped because they carry no RecordID. For example, if visible index
            ' 2 holds RecordID 7, SelectItem(7) stops with nCnt = 2 and nHandle set to that row's
            ' handle.
            If Not gvFeeTypes.IsGroupRowHandle(nHandle) AndAlso gvFeeTypes.GetCellValue(nHandle, "RecordID") = RecordID Then
                bFound = True
                Exit For
            End If
        Next
        ' After Exit For, nHandle still holds the matching row's handle. If nothing matched, nCnt
        ' ends one past the last row, so bFound guards the selection.
        If bFound Then
            ' Clearing the selection first leaves only the found row selected, and focusing the
            ' view lets the focused-row change take visible effect.
            gvFeeTypes.UnselectAll()
            gvFeeTypes.View.Focus()
            gvFeeTypes.View.FocusedRowHandle = nHandle
            gvFeeTypes.SelectItem(nHandle)
        End If
    End Sub

    Private Sub DeleteFeeTypes()
        Dim xResponse As XmlDocument = New XmlDocument
        xResponse.AppendChild(xResponse.CreateElement("data"))
        ' Each selected item becomes one FeeType element, so IDs 3 and 5 give <data><FeeType
        ' ID="3"/><FeeType ID="5"/></data>.
        For Each oItem As FeeTypeItem In gvFeeTypes.SelectedItems
            Dim XMLElement As XmlElement = xResponse.CreateElement("FeeType")
            XMLElement.SetAttribute("ID", oItem.ID)
            xResponse.FirstChild.AppendChild(XMLElement)
        Next
        ' A result of 1 shows the item-in-use warning; the grid is reloaded afterwards whatever
        ' the result.
        If DBCode.ExecuteScalar("DeleteFeeType", {xResponse.OuterXml}) = 1 Then
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FeeTypesCannotDeleteItemInUse"), _
                                ResCode.GetResourceString("FeeTypesCannotDeleteHeader"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)
        End If
        LoadGrid(True)
    End Sub
    Private Sub EditFeeType()
        Try
            ' Editing requires exactly one selected row, so zero or several selected rows do
            ' nothing.
            If gvFeeTypes.SelectedItems.Count = 1 Then
                Dim oCurrent As FeeTypeItem = gvFeeTypes.SelectedItems(0)
                Dim w As New DorreRa.MaintenanceEntryWindow(Convert.ToString(oCurrent.ID), "FeeTypes", oCurrent.Description, "", "", "", -1, 0, 0, 0)
                w.Owner = Window.GetWindow(Me)
                Dim oResult = w.ShowDialog()
                If oResult = True Then
                    LoadGrid(True)
                    ' The ID is taken from oCurrent, captured before the reload replaced
                    ' ItemsSource, so the edited row can still be found in the new list.
                    SelectItem(oCurrent.ID)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

End Class
