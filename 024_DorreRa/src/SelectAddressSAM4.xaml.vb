' A dialog that loads the current matter's billing addresses into a grid and lets the user pick
' one row. When the window loads, AfterLoad passes the matter code to the GetBillingAddresses data
' call and binds the first returned table to gAddresses. A double click on a grid cell, or OK with
' exactly one row selected, stores that row in SelectedAddress, sets Cancelled to False and
' closes. The Cancel button or Escape sets Cancelled to True, clears SelectedAddress and closes.
' Callers read both properties after the window closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid
Imports EvlavelData
Imports EvlavelData.DBCompressClasses
Imports KHButtons
Imports KHCommonControls
Imports BelnoRen
Imports LanneVan
Imports KHSearch
Imports KHActionsGrid
Imports DorreRa.Utilities
Imports DorreRa.Framework.Utilities
Imports System.ComponentModel

Public Class SelectAddressDialog
    Implements IDialog


#Region "Dialog Properties"

    ''' <summary>
    ''' Set to False by the constructor. Closing with the window's own close button leaves it False
    ''' while SelectedAddress stays Nothing, so callers should check both.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Dim oFormHandler As FormHandler
    Public Property SelectedAddress As DataRow = Nothing

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted


    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel


    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

        Dim oDs As DataSet = Nothing
        Dim oReferences As New List(Of cIManageClassReference)
        Try
            ' Any exception from the data call is swallowed and oDs stays Nothing, so the dialog
            ' opens with an empty grid instead of failing.
            oDs = FillDataSetWithoutTransactionStayConnected("GetBillingAddresses", Globals.oMainWindow.moCurrentMatter.MatterCode)
        Catch
        End Try
        If Not oDs Is Nothing Then
            If Not oDs.Tables Is Nothing AndAlso oDs.Tables.Count > 0 Then
                ' Only the first table is shown; any further result sets are ignored.
                Me.gAddresses.ItemsSource = oDs.Tables.Item(0)
            End If
            Try
                ' Errors raised while disposing the DataSet are ignored.
                oDs.Dispose()
            Catch
            End Try
            oDs = Nothing

        End If

    End Sub

#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Cancelled = False

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        KillMyTimers(True)

    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' The data is loaded before the shutdown check, so the query still runs even when the
        ' application is closing down.
        Me.AfterLoad()


        'Immediately kill the form if the app is closing down
        'to avoid Preview class initialization errors
        If Globals.ClosingDown = True Then
            Try
                KillMyTimers(True)
                Me.Close()

            Catch ex As Exception

            End Try

        End If

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    Private Sub gAddresses_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gAddresses.MouseDoubleClick

        ' Right and middle double clicks are ignored, so only a left double click can pick a row.
        If e.ChangedButton <> System.Windows.Input.MouseButton.Left Then
            Exit Sub
        End If

        ' Only open associate if the user is clicking on a cell and not clicking on empty grid space. Clicking empty grid space keeps the row selected, but leaves current cell null.
        ' Ignore double clicks on scroll bars
        If TypeOf (e.OriginalSource) Is Border Then Exit Sub
        If TypeOf (e.OriginalSource) Is System.Windows.Controls.Primitives.RepeatButton Then Exit Sub
        If TypeOf (e.OriginalSource) Is System.Windows.Shapes.Rectangle Then Exit Sub
        If TypeOf (e.OriginalSource) Is Grid Then Exit Sub

        Dim oSelectedAssociate As DataRowView
        ' e.Source is checked with TryCast, so a double click that does not come from a
        ' GridControl does nothing.
        Dim oGrid As GridControl = TryCast(e.Source, GridControl)
        If Not oGrid Is Nothing Then
            oSelectedAssociate = TryCast(oGrid.SelectedItems(0), DataRowView)
            If Not oSelectedAssociate Is Nothing Then
                If Not oSelectedAssociate.Row Is Nothing Then

                    SelectedAddress = oSelectedAssociate.Row
                    Cancelled = False
                    Me.Close()

                End If
            End If
        End If


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.Cancelled = True
        SelectedAddress = Nothing
        Me.Close()

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        If gAddresses.SelectedItems.Count <> 1 Then Exit Sub 'must have just one selected
        ' This type check means the TryCast on the next line cannot return Nothing.
        If Not TypeOf (gAddresses.SelectedItems.Item(0)) Is DataRowView Then Exit Sub
        Dim oItem As DataRowView = TryCast(gAddresses.SelectedItems.Item(0), DataRowView)
        If Not oItem.Row Is Nothing Then

            SelectedAddress = oItem.Row
            Cancelled = False
            Me.Close()

        End If

    End Sub

    Private Sub SelectContact_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        ' Escape has the same effect as the Cancel button, so callers see Cancelled as True and no
        ' address.
        If e.Key = Key.Escape Then
            Me.Cancelled = True

            SelectedAddress = Nothing
            Me.Close()
        End If

    End Sub

End Class
