' Shows the billing addresses of the main window's current matter in a grid and lets the user pick
' one. On load, AfterLoad fetches the rows through DBCode, using the "GetBillingAddresses" query
' and the current matter code, and binds the first returned table to the grid. A double-click on a
' row, or OK with exactly one row selected, stores that DataRow in SelectedAddress, sets Cancelled
' to False and closes the window. The Cancel button or the Escape key sets Cancelled to True,
' clears SelectedAddress and closes. Callers read both properties after the window has closed.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports DevExpress.Xpf.Grid

Public Class AddressSelectDialog
    Implements IDialog

#Region " IDialog implementation "

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Stays Nothing unless a selection path succeeds, so callers should check Cancelled before
    ''' using it.
    ''' </summary>
    Public Property SelectedAddress As DataRow = Nothing

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    ''' <summary>
    ''' Any exception from the fetch is swallowed and leaves oDS as Nothing, so a failed query just
    ''' shows an empty grid and raises no error.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Dim oDS As DataSet = Nothing

        Dim oReturnList As New List(Of cIManageClassReference)

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetBillingAddresses", Globals.oMainWindow.moCurrentMatter.MatterCode)
        Catch
        End Try

        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                ' Only the first table is bound. If the query returns no tables, the grid keeps
                ' whatever ItemsSource it already had.
                If oDS.Tables.Count > 0 Then
                    gAddresses.ItemsSource = oDS.Tables(0)
                End If
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
        End If

    End Sub

#End Region

#Region " construction etc "

    Public Sub New()
        InitializeComponent()
        Me.Cancelled = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


    Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.KillMyTimers(True)
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' The data is fetched before the ClosingDown check, so the query still runs when the
        ' application is shutting down, and the window then closes itself at once.
        Me.AfterLoad()

        If Globals.ClosingDown Then
            Try
                Me.KillMyTimers(True)
                Me.Close()
            Catch ex As Exception

            End Try
            Exit Sub
        End If

    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub


#End Region

#Region " GridEvents "

    Private Sub gAddresses_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles gAddresses.MouseDoubleClick
        ' Only left double-clicks count. The type checks below skip clicks whose original source
        ' is a Border, RepeatButton, Rectangle or layout Grid, such as scroll-bar pieces, so those
        ' clicks do not pick a row.
        If e.ChangedButton <> Input.MouseButton.Left Then Exit Sub
        If TypeOf e.OriginalSource Is Border Then Exit Sub
        If TypeOf e.OriginalSource Is RepeatButton Then Exit Sub
        If TypeOf e.OriginalSource Is Rectangle Then Exit Sub
        If TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then Exit Sub

        Dim oDel = TryCast(e.Source, GridControl)
        If oDel Is Nothing Then Exit Sub
        ' If several rows are selected, the first selected item is used, whereas OK demands
        ' exactly one selection.
        If oDel.SelectedItems.Count = 0 Then Exit Sub

        Dim oSelectedRowView As DataRowView = TryCast(oDel.SelectedItems(0), DataRowView)
        If oSelectedRowView Is Nothing Then Exit Sub
        If oSelectedRowView.Row Is Nothing Then Exit Sub

        Me.SelectedAddress = oSelectedRowView.Row
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.SelectedAddress = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' With zero or several rows selected, OK does nothing and the dialog stays open.
        If gAddresses.SelectedItems.Count <> 1 Then Exit Sub
        If Not TypeOf gAddresses.SelectedItems(0) Is DataRowView Then Exit Sub
        If (TryCast(gAddresses.SelectedItems(0), DataRowView)).Row Is Nothing Then Exit Sub

        Me.SelectedAddress = (TryCast(gAddresses.SelectedItems(0), DataRowView)).Row
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub SelectContact_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape behaves exactly like the Cancel button.
        If e.Key = Key.Escape Then
            Me.Cancelled = True
            Me.SelectedAddress = Nothing
            Me.Close()
            Exit Sub
        End If
    End Sub

#End Region

End Class
