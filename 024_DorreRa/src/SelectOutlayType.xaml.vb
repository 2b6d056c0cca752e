''' <summary>
''' A WPF dialog that shows outlay code items in a grid and lets the user pick one. The caller reads
''' the pick from SelectedOutlayType and the outcome from Cancelled after the window closes. The
''' list comes from the constructor argument; when none is given, AfterLoad loads
''' OutlayCodeListItem.ListOutlayCodes and binds the list to the grid. A left double-click on a row,
''' or OK with exactly one row selected, accepts the choice, while Cancel or Escape clears it.
''' </summary>
Public Class SelectOutlayTypeDialog
    Implements IDialog, IDisposable

    Public Property SelectedOutlayType As OutlayCodeListItem
    Public Property oOutlayTypes As List(Of OutlayCodeListItem)
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Shadows Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Shadows Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The grid is bound here and not in the constructor, so until AfterLoad runs the grid has no
    ''' rows to show.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' The full code list is loaded only when no list was passed in, so a caller can limit the
        ' choices by passing its own list.
        If Not Me.oOutlayTypes Is Nothing Then

        Else
            Me.oOutlayTypes = OutlayCodeListItem.ListOutlayCodes
        End If
        gOutlayTypes.ItemsSource = Me.oOutlayTypes
        gOutlayTypesView.AutoWidth = True
        
    End Sub

    Public Sub New()

        ' Passing Nothing leaves oOutlayTypes unset, which makes AfterLoad fall back to the full
        ' list.
        Me.New(Nothing)
    End Sub

    Public Sub New(oListOfOutlay As List(Of OutlayCodeListItem))

        ' This call is required by the designer.
        If Not oListOfOutlay Is Nothing Then
            ' The caller's own list object is kept and later becomes the grid's source.
            Me.oOutlayTypes = oListOfOutlay
        End If

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Cancelled = False

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        Try

        Catch

        End Try
    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, _
                               ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        Try

        Catch

        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub gOutlayTypes_MouseDoubleClick(sender As System.Object, _
                                            e As System.Windows.Input.MouseButtonEventArgs) _
                                            Handles gOutlayTypes.MouseDoubleClick
        ' Double-clicks from other buttons are ignored, as are those landing on a border, repeat
        ' button, rectangle or grid panel, so only clicks on row content accept a choice.
        If Not e.ChangedButton = System.Windows.Input.MouseButton.Left _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Border _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.RepeatButton _
        OrElse TypeOf e.OriginalSource Is System.Windows.Shapes.Rectangle _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then
            Exit Sub
        End If

        Dim grid As DevExpress.Xpf.Grid.GridControl = TryCast(e.Source, DevExpress.Xpf.Grid.GridControl)
        If grid IsNot Nothing Then
            ' CurrentItem is the focused row; if it is missing or is not an outlay item, the
            ' dialog stays open.
            Dim outlaytype As OutlayCodeListItem = TryCast(grid.CurrentItem, OutlayCodeListItem)
            If outlaytype IsNot Nothing Then
                Me.SelectedOutlayType = outlaytype
                Me.Cancelled = False
                Me.Close()
            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.SelectedOutlayType = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' With zero rows or several rows selected, OK does nothing and the dialog stays open.
        If Me.gOutlayTypes.SelectedItems.Count = 1 Then
            Me.SelectedOutlayType = CType(Me.gOutlayTypes.SelectedItems.Item(0), OutlayCodeListItem)
            Me.Cancelled = False
            Me.Close()
        End If
    End Sub

    Private Sub SelectOutlayType_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown

        ' Escape behaves exactly like the Cancel button.
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Cancelled = True
            Me.SelectedOutlayType = Nothing
            Me.Close()
        End If

    End Sub


End Class
