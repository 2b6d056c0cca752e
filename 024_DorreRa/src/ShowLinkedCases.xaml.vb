' Shows the cases linked to the current matter in a grid and lets the user jump to one of them.
' AfterLoad fills the grid once, querying the database with the current matter's code and a fixed
' function tag. Double-clicking a row makes that row's case the current matter and switches the
' main window's bottom menu to the case view. HandleAccepted, HandleCancel, KillMyTimers and
' SaveWindowState do nothing here.
Imports System.Windows
Imports System.Data.OleDb
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Grid
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls
Public Class ShowLinkedCases
    Inherits Window

    Implements IDialog
    Private _Cancelled As Boolean
    Sub AfterLoad() Implements IDialog.AfterLoad
        loadGrid()
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property


    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub loadGrid()
        Try

            ' OleDb binds parameters by position, not name, so this order must match the
            ' placeholders in the stored statement.
            Dim oParams(1) As OleDbParameter
            oParams(0) = New OleDbParameter("@MATTERCODE", Globals.oMainWindow.moCurrentMatter.MatterCode)
            oParams(1) = New OleDbParameter("@FUNCTION", "LinkedCases")
            dxgLinkedCases.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetLinkedCases"), oParams)

        Catch ex As Exception
            ' On failure the error is logged and the grid keeps whatever source it had before.
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gcTVCrossRef_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gcTVCrossRef.RowDoubleClick
        ' The case code comes from whichever row of dxgLinkedCases has focus, read from its
        ' "CaseCode" column.
        Globals.SetCurrentMatterAndFormFields(dxgLinkedCases.GetCellValue(dxgLinkedCases.View.FocusedRowHandle, "CaseCode"))
        Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
    End Sub
End Class
