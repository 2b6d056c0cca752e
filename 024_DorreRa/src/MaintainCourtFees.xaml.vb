' Maintains the CourtFees master list in a DevExpress grid: LoadGrid fills it from a shared SQL
' statement, and MaintenanceEntryWindow is opened to add or edit an entry. After a confirmed entry
' dialog, the grid is reloaded and the affected code is reselected. Deletion asks for
' confirmation, runs a stored statement that reports back through an output parameter, and drops
' the grid row only when that result is not 1. Context-menu items and row double-click reuse the
' same handlers, and exceptions are logged rather than shown. The grid is first filled when the
' host calls AfterLoad.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins

Public Class CourtFeesWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The grid is filled here, once the host signals loading is done, rather than in the
    ''' constructor.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try

            ' A new entry opens with empty code and description and numeric defaults of -1, 0, 0,
            ' 0. After a confirmed dialog, the code to reselect is read from the entry window's
            ' class-level Category_Code.
            Dim oViewWin As New MaintenanceEntryWindow("", "CourtFees", "", "", "", "", -1, 0, 0, 0) With {
                .Owner = Window.GetWindow(Me)
            }
            If oViewWin.ShowDialog = True Then
                LoadGrid()
                SelectItem(MaintenanceEntryWindow.Category_Code)
            End If

        Catch Ex As Exception
            Call Application.LogHandledError(Ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' With no visible rows there is no focused row to read values from, so the handler
            ' does nothing.
            If gvCourtFees.VisibleRowCount = 0 Then Exit Sub


            Dim sCode As String
            ' The code is captured before the dialog because LoadGrid replaces ItemsSource, so the
            ' focused row may no longer be the edited one.
            sCode = gvCourtFees.GetFocusedRowCellValue("Code").ToString.Trim


            ' The row's current Code, Description, ChargeClient, Value and ClientValue are passed
            ' in Edit mode, so the entry window starts from the existing values.
            Dim oViewWin As New MaintenanceEntryWindow(gvCourtFees.GetFocusedRowCellValue("Code"), "CourtFees", gvCourtFees.GetFocusedRowCellValue("Description"), "Edit", "", "", -1, gvCourtFees.GetFocusedRowCellValue("ChargeClient"), gvCourtFees.GetFocusedRowCellValue("Value"), gvCourtFees.GetFocusedRowCellValue("ClientValue")) With {
                .Owner = Window.GetWindow(Me)
            }
            If oViewWin.ShowDialog = True Then
                LoadGrid()
                SelectItem(sCode)
            End If


        Catch Ex As Exception
            Call Application.LogHandledError(Ex)
        End Try
    End Sub


    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvCourtFees.VisibleRowCount = 0 Then Exit Sub


            ' The result parameter is created up front so its value can still be read after
            ' ExecuteNonQuery fills it; its direction and size are set before execution.
            Dim oResult As New OleDb.OleDbParameter("@Result", 0)
            Dim oMsgAns As List(Of String) = New List(Of String)
            oMsgAns.Add(KHSkin.GetResourceString("YesButton"))
            oMsgAns.Add(KHSkin.GetResourceString("NoButton"))

            Dim nMsgResponse As Integer

            nMsgResponse = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, oMsgAns, Nothing, 2)

            ' A response of 1 is the first answer in the list, the Yes button; any other response
            ' leaves the row alone.
            If nMsgResponse = 1 Then
                Dim oParm() As OleDb.OleDbParameter
                oParm = {New OleDb.OleDbParameter("@mastername", "CourtFees"),
                    New OleDb.OleDbParameter("@code", gvCourtFees.GetFocusedRowCellValue("Code").ToString.Trim), oResult}
                oResult.Direction = ParameterDirection.Output
                oResult.Size = 10


                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMaintain"), oParm, True)

                ' A result of 1 shows a warning and exits, keeping the grid row.
                If CInt(oResult.Value.ToString()) = 1 Then

                    Dim oMsgAns2 As List(Of String) = New List(Of String)
                    oMsgAns2.Add(KHSkin.GetResourceString("OkButton"))
                    Dim nMsgResponse2 As Integer

                    nMsgResponse2 = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("Alreadyexists", "Court Fees", Globals.ClientLabel), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, oMsgAns2, Nothing, 1)

                    Exit Sub
                End If

                ' Otherwise the row is removed from the view locally instead of reloading the list
                ' from the database.
                InterestTableview.DeleteRow(InterestTableview.FocusedRowHandle)
                gvCourtFees.RefreshData()
            End If

        Catch Ex As Exception
            Call Application.LogHandledError(Ex)
        End Try
    End Sub

    ''' <summary>
    ''' The menu items call the button handlers directly, so the menu and the buttons behave the
    ''' same way.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Only left-button double-clicks whose hit info is a TableViewHitInfo open the editor; the
    ''' rest mirrors btn_change_Click.
    ''' </summary>
    Private Sub contacttableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles InterestTableview.RowDoubleClick
        Dim oHitInfo As TableViewHitInfo = Nothing

        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then


            Try
                oHitInfo = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try

            If oHitInfo IsNot Nothing Then



                Try
                    If gvCourtFees.VisibleRowCount = 0 Then Exit Sub

                    Dim sCode As String
                    sCode = gvCourtFees.GetFocusedRowCellValue("Code").ToString.Trim


                    Dim oViewWin As New MaintenanceEntryWindow(gvCourtFees.GetFocusedRowCellValue("Code"), "CourtFees", gvCourtFees.GetFocusedRowCellValue("Description"), "Edit", "", "", -1, gvCourtFees.GetFocusedRowCellValue("ChargeClient"), gvCourtFees.GetFocusedRowCellValue("Value"), gvCourtFees.GetFocusedRowCellValue("ClientValue")) With {
                        .Owner = Window.GetWindow(Me)
                    }
                    If oViewWin.ShowDialog = True Then
                        LoadGrid()
                        SelectItem(sCode)
                    End If


                Catch Ex As Exception
                    Call Application.LogHandledError(Ex)
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window, which raises Closing and therefore KillMyTimers.
    ''' </summary>
    Private Sub MaintainContactType_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the whole data source, which drops the current selection, so callers follow it with
    ''' SelectItem. If the query throws, the grid keeps its previous source.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            Dim dDatatable As New DataTable

            Dim oParm() As OleDb.OleDbParameter
            oParm = {New OleDb.OleDbParameter("@mastername", "CourtFees"),
                      New OleDb.OleDbParameter("Retired", "")}
            dDatatable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParm)

            gvCourtFees.ItemsSource = dDatatable
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks visible rows in display order, skipping group rows, and compares each trimmed Code
    ''' cell with tax. The argument itself is not trimmed, so a cell "CF1 " matches tax "CF1" but
    ''' not "CF1 ". If nothing matches, selection and focus stay unchanged.
    ''' </summary>
    Public Sub SelectItem(tax As String)
        If Me.gvCourtFees.ItemsSource Is Nothing OrElse Me.gvCourtFees.VisibleRowCount = 0 Then
            Return
        End If

        Dim nRow As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0

        For nRow = 0 To Me.gvCourtFees.VisibleRowCount - 1
            nHandle = Me.gvCourtFees.GetRowHandleByVisibleIndex(nRow)
            ' Convert.ToString turns a null cell into an empty string, so Trim does not fail on
            ' it.
            If Not Me.gvCourtFees.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(Me.gvCourtFees.GetCellValue(nHandle, "Code")).Trim = tax Then
                bFound = True
                Exit For
            End If
        Next nRow

        If bFound = True Then
            ' Existing selections are removed one at a time so only the found row ends up
            ' selected.
            While Me.gvCourtFees.SelectedItems.Count > 0
                Me.gvCourtFees.SelectedItems.Remove(Me.gvCourtFees.SelectedItems(0))
            End While

            Me.gvCourtFees.SelectItem(nHandle)
            ' The view takes keyboard focus before the focused row handle is moved to the match.
            Me.gvCourtFees.View.Focus()
            Me.gvCourtFees.View.FocusedRowHandle = nHandle
        End If
    End Sub

End Class
