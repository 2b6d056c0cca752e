' Shows registered post types in a grid and lets the user add or edit them through a modal dialog,
' make one the default, retire it or reinstate it. Add and Edit clicks only start a 100 ms timer,
' and the timer's Tick opens the dialog. Each change saves the record, rebuilds the grid through
' ReloadGrid and then reselects the changed record by id through SelectType. The selection handler
' shows or hides the action buttons to match the selected record's state.
Imports System.Windows
Imports EvlavelData


Partial Public Class MaintainRegisteredPostTypesWindow
    Implements IDialog
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Declared WithEvents so that assigning a new timer hooks the Handles dtAdd.Tick handler, and
    ''' assigning Nothing unhooks it.
    ''' </summary>
    WithEvents dtAdd As Windows.Forms.Timer
    WithEvents dtEdit As Windows.Forms.Timer

    Private disposedValue As Boolean

    ''' <summary>
    ''' The show-retired handlers are attached here, after the first load, rather than through
    ''' Handles.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ReloadGrid()

        AddHandler cbShowRetired.Checked, AddressOf cbShowRetired_CheckedChange
        AddHandler cbShowRetired.Unchecked, AddressOf cbShowRetired_CheckedChange
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Stops and releases both timers, so a pending Add or Edit tick cannot fire later. Assigning
    ''' Nothing to a WithEvents field also detaches its Tick handler. Any error from Stop is
    ''' swallowed, so teardown carries on.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        If dtAdd IsNot Nothing Then
            Try
                dtAdd.Stop()
                dtAdd = Nothing
            Catch
            End Try
        End If

        If dtEdit IsNot Nothing Then
            Try
                dtEdit.Stop()
                dtEdit = Nothing
            Catch
            End Try
        End If
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub



#End Region

#Region "Constructors & Destructors"
    ''' <summary>
    ''' The search panel is pointed at the grid and at this window, and its view options are hidden.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        gRPT_Search.oGrid = gRPT
        gRPT_Search.oOwner = Me
        gRPT_Search.gViewOptions.Visibility = System.Windows.Visibility.Collapsed

        dcLoad.DoLoaded(Me)
    End Sub


#End Region

#Region "Subs & Functions"
    ''' <summary>
    ''' The checkbox state decides both the list requested and whether the retired column shows.
    ''' GetValueOrDefault treats an indeterminate checkbox as unchecked.
    ''' </summary>
    Private Sub ReloadGrid()
        If cbShowRetired.IsChecked.GetValueOrDefault = True Then
            Me.gcRetired.Visible = True
            Me.gRPT.ItemsSource = RegisteredPostType.ListRegisteredPostTypes(True)
        Else
            Me.gcRetired.Visible = False
            Me.gRPT.ItemsSource = RegisteredPostType.ListRegisteredPostTypes(False)
        End If
    End Sub

    Private Sub cbShowRetired_CheckedChange(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ReloadGrid()
    End Sub

    ''' <summary>
    ''' Existing timers are killed first, so a double click leaves only one pending timer and opens
    ''' one dialog.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        KillMyTimers(True)
        dtAdd = New Windows.Forms.Timer
        dtAdd.Interval = 100
        dtAdd.Start()
    End Sub

    ''' <summary>
    ''' A Forms timer repeats, so it is killed before the dialog opens, making each click open the
    ''' dialog once.
    ''' </summary>
    Private Sub dtAdd_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtAdd.Tick
        KillMyTimers(True)
        AddNewType()
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEdit.Click
        KillMyTimers(True)
        dtEdit = New Windows.Forms.Timer
        dtEdit.Interval = 100
        dtEdit.Start()
    End Sub
    Private Sub dtEdit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtEdit.Tick
        KillMyTimers(True)
        UpdateType()

    End Sub
    ''' <summary>
    ''' Works only when exactly one row is selected. A cancelled dialog returns without a reload.
    ''' Otherwise the record the dialog hands back is reselected after the reload.
    ''' </summary>
    Private Sub UpdateType()
        If Me.gRPT.SelectedItems IsNot Nothing AndAlso Me.gRPT.SelectedItems.Count = 1 Then
            Dim frm As RegisteredPostTypeDialog
            Dim oSel As RegisteredPostType = DirectCast(Me.gRPT.SelectedItem, RegisteredPostType)

            frm = New RegisteredPostTypeDialog(oSel)
            frm.Owner = Window.GetWindow(Me)
            frm.ShowDialog()
            If frm.Cancelled = True Then
                frm = Nothing
                Return
            End If

            oSel = frm.oSelectedRegisteredPostType
            frm = Nothing

            ReloadGrid()
            SelectType(oSel)

        End If
    End Sub
    Private Sub AddNewType()
        ' Passing Nothing opens the dialog for a new record instead of an existing one.
        Dim frm As New RegisteredPostTypeDialog(Nothing)
        frm.Owner = Window.GetWindow(Me)
        frm.ShowDialog()
        If frm.Cancelled = True Then
            frm = Nothing
            Return
        End If

        Dim oSel As RegisteredPostType = frm.oSelectedRegisteredPostType
        frm = Nothing
        ReloadGrid()
        SelectType(oSel)
    End Sub
    ''' <summary>
    ''' Matches on id rather than on the object, so the equivalent row in the reloaded list is
    ''' found. The lookup runs only when ItemsSource is a List(Of RegisteredPostType). If no row
    ''' matches, the current selection stays unchanged. For example, after retiring a record while
    ''' retired types are hidden, the record is not in the list, so nothing new is selected.
    ''' </summary>
    Private Sub SelectType(ByVal oSel As RegisteredPostType)
        Dim oLst As List(Of RegisteredPostType) = TryCast(Me.gRPT.ItemsSource, List(Of RegisteredPostType))
        If oLst IsNot Nothing Then
            Dim lngCount As Integer = oLst.Count
            For i As Integer = 0 To lngCount - 1
                If oLst(i).id = oSel.id Then
                    Me.gRPT.UnselectAll()
                    Me.gRPT.SelectItem(Me.gRPT.GetRowHandleByListIndex(i))
                    Me.gRPT.CurrentItem = oLst(i)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' disposedValue is set on every call, so only the first call with disposing True kills the
    ''' timers.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                KillMyTimers(True)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Every button is hidden unless exactly one RegisteredPostType is selected. A default record
    ''' shows only Edit. A retired record that is not the default shows only Reinstate. Any other
    ''' record shows Edit, Retire and Default.
    ''' </summary>
    Private Sub gRPT_SelectionChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gRPT.SelectionChanged
        If Me.gRPT.SelectedItems Is Nothing Then
            Me.btnEdit.Visibility = Visibility.Collapsed
            Me.btnDefault.Visibility = Visibility.Collapsed
            Me.btnRetire.Visibility = Visibility.Collapsed
            Me.btnReinstate.Visibility = Visibility.Collapsed
        ElseIf Me.gRPT.SelectedItems.Count <> 1 Then
            Me.btnEdit.Visibility = Visibility.Collapsed
            Me.btnDefault.Visibility = Visibility.Collapsed
            Me.btnRetire.Visibility = Visibility.Collapsed
            Me.btnReinstate.Visibility = Visibility.Collapsed
        Else
            Dim orpt As RegisteredPostType = TryCast(Me.gRPT.SelectedItem, RegisteredPostType)
            If orpt Is Nothing Then
                Me.btnEdit.Visibility = Visibility.Collapsed
                Me.btnDefault.Visibility = Visibility.Collapsed
                Me.btnRetire.Visibility = Visibility.Collapsed
                Me.btnReinstate.Visibility = Visibility.Collapsed
            Else
                If orpt.SetAsDefault = True Then
                    Me.btnEdit.Visibility = Visibility.Visible
                    Me.btnDefault.Visibility = Visibility.Collapsed
                    Me.btnRetire.Visibility = Visibility.Collapsed
                    Me.btnReinstate.Visibility = Visibility.Collapsed
                ElseIf orpt.Retired = True Then
                    Me.btnEdit.Visibility = Visibility.Collapsed
                    Me.btnRetire.Visibility = Visibility.Collapsed
                    Me.btnReinstate.Visibility = Visibility.Visible
                    Me.btnDefault.Visibility = Visibility.Collapsed
                Else
                    Me.btnEdit.Visibility = Visibility.Visible
                    Me.btnRetire.Visibility = Visibility.Visible
                    Me.btnReinstate.Visibility = Visibility.Collapsed
                    Me.btnDefault.Visibility = Visibility.Visible
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only this record's SetAsDefault flag is set and saved. The reload then shows the stored
    ''' state of every record.
    ''' </summary>
    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDefault.Click
        If Me.gRPT.SelectedItems IsNot Nothing AndAlso Me.gRPT.SelectedItems.Count = 1 Then
            Dim oSel As RegisteredPostType = TryCast(Me.gRPT.SelectedItem, RegisteredPostType)
            If oSel IsNot Nothing Then
                oSel.SetAsDefault = True
                oSel.Save()
                ReloadGrid()
                SelectType(oSel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With retired types hidden, the retired record drops out of the reloaded list, and SelectType
    ''' finds nothing to select.
    ''' </summary>
    Private Sub btnRetire_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRetire.Click
        If Me.gRPT.SelectedItems IsNot Nothing AndAlso Me.gRPT.SelectedItems.Count = 1 Then
            Dim oSel As RegisteredPostType = TryCast(Me.gRPT.SelectedItem, RegisteredPostType)
            If oSel IsNot Nothing Then
                oSel.Retired = True
                oSel.Save()
                ReloadGrid()
                SelectType(oSel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reinstate is only visible while retired rows are listed, so the record is still in the
    ''' reloaded list and is reselected.
    ''' </summary>
    Private Sub btnReinstate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReinstate.Click
        If Me.gRPT.SelectedItems IsNot Nothing AndAlso Me.gRPT.SelectedItems.Count = 1 Then
            Dim oSel As RegisteredPostType = TryCast(Me.gRPT.SelectedItem, RegisteredPostType)
            If oSel IsNot Nothing Then
                oSel.Retired = False
                oSel.Save()
                ReloadGrid()
                SelectType(oSel)
            End If
        End If
    End Sub
End Class
