' A modal search dialog that hosts one shared AdvancedMatterSearchFmw, created lazily by the AMS
' property and reused by every instance of this dialog. The constructor moves that control into
' the gBody grid and hooks it through the WithEvents field mcAMS. The OK button only asks the
' control to process its selection. The dialog stores a result and closes only when the control
' raises ItemSelected. Closed drops the hook and Dispose empties gBody, so the shared control can
' be parented by the next dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports KHWPFMatSearch

Partial Public Class MatterSelectDialog
    Inherits Window
    Implements IDialog, IDisposable

    ''' <summary>
    ''' Shared by all dialogs, so search state carries over between openings; reach it through AMS,
    ''' which creates it on first use.
    ''' </summary>
    Private Shared moAMS As AdvancedMatterSearchFmw
    ''' <summary>
    ''' Refers to the same object as moAMS, but per dialog, so only this dialog's Handles methods
    ''' fire; Nothing until the end of New and again after Closed.
    ''' </summary>
    Private WithEvents mcAMS As AdvancedMatterSearchFmw

    Private WithEvents mbtnOK As KHButtons.BorderedLeftImageButton
    Private WithEvents mbtnCancel As KHButtons.BorderedLeftImageButton

    ''' <summary>
    ''' Set only by mcAMS_ItemSelected; stays Nothing when the dialog is cancelled or closed any
    ''' other way.
    ''' </summary>
    Public oSelectedItem As KHWPFMatSearch.MatterListEntry
    Private mbShowOpenClosedOptions As Boolean = True

    Public Property ShowOpenClosedOptions As Boolean
        Get
            Return mbShowOpenClosedOptions
        End Get
        Set(value As Boolean)
            mbShowOpenClosedOptions = value
            ' Before New assigns mcAMS, only the flag is stored; afterwards the change reaches the
            ' control at once.
            If mcAMS IsNot Nothing Then
                mcAMS.ShowOpenClosedOptions = mbShowOpenClosedOptions
                ' Two grid rows when the open/closed options are shown, one when hidden, matching
                ' the span set in New and AMS.
                If mbShowOpenClosedOptions = True Then
                    mcAMS.SetValue(Grid.RowSpanProperty, 2)
                Else
                    mcAMS.SetValue(Grid.RowSpanProperty, 1)
                End If
            End If
        End Set
    End Property

    Public Shared ReadOnly Property AMS As AdvancedMatterSearchFmw
        Get
            ' The handler is copied into the control's shared field only on this first creation.
            If moAMS Is Nothing Then
                moAMS = New AdvancedMatterSearchFmw
                moAMS.HorizontalAlignment = HorizontalAlignment.Stretch
                moAMS.VerticalAlignment = VerticalAlignment.Stretch
                moAMS.Margin = New Thickness(0)
                moAMS.StartExpanded = True
                AdvancedMatterSearchFmw.msCurrentHandler = CurrentUser.msCurrentHandler
                moAMS.ShowOpenClosedOptions = True
                moAMS.SetValue(Grid.RowSpanProperty, 2)
            End If
            Return moAMS
        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        CurrentMatter.UpdateSelectControls(False)
    End Sub

    Private _Cancelled As Boolean
    ''' <summary>
    ''' Starts False, so a dialog closed without either button reads as not cancelled.
    ''' </summary>
    Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(val As Boolean)
            _Cancelled = val
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Removing every child of gBody detaches the shared search control, which a WPF element
        ' needs before another dialog's grid can add it.
        If Not Me.disposedValue Then
            If disposing Then
                gBody.Children.RemoveRange(0, gBody.Children.Count)
            End If
        End If
        ' Set after the work so later calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub New()
        InitializeComponent()
        Me.Title = "Advanced " & Globals.MatterLabel & " Search"

        With AMS
            .ShowOpenClosedOptions = mbShowOpenClosedOptions

            .SetValue(Grid.RowProperty, 0)
            .SetValue(Grid.RowSpanProperty, 2)
            .SetValue(Grid.ColumnProperty, 0)
            .SetValue(Grid.ColumnSpanProperty, 3)

            Try
                ' Add throws if the shared control still has a parent from an earlier dialog. The
                ' fallback removes it from that parent and retries. Errors are swallowed, so the
                ' window can open without the control.
                gBody.Children.Add(AMS)
            Catch
                Try
                    If AMS IsNot Nothing Then
                        Try
                            If AMS.Parent IsNot Nothing Then
                                AMS.Parent.Children.Remove(AMS)
                            End If
                        Catch
                        End Try
                        Try
                            gBody.Children.Add(AMS)
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End Try

        End With

        ' Re-adding the buttons puts them after the search control in Children, and later Grid
        ' children draw above earlier ones in shared cells.
        mbtnCancel = btnCancel
        mbtnOK = btnOk
        gBody.Children.Remove(btnOk)
        gBody.Children.Remove(btnCancel)
        gBody.Children.Add(mbtnOK)
        gBody.Children.Add(mbtnCancel)

        mcAMS = AMS
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Does not close the window; closing happens in mcAMS_ItemSelected.
    ''' </summary>
    Private Sub mbtnOK_Click(sender As Object, e As RoutedEventArgs) Handles mbtnOK.Click
        mcAMS.ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' The only path that returns a selection.
    ''' </summary>
    Private Sub mcAMS_ItemSelected(oItem As KHWPFMatSearch.MatterListEntry) Handles mcAMS.ItemSelected
        Me.Cancelled = False
        Me.oSelectedItem = oItem
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clearing the shared control makes the next dialog start blank; the OK path keeps the last
    ''' search.
    ''' </summary>
    Private Sub mbtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles mbtnCancel.Click
        Me.Cancelled = True
        moAMS.ResetControls()
        moAMS.ClearRetainedSearch()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Activated fires every time the window regains focus, so the search box is refocused each
    ''' time.
    ''' </summary>
    Private Sub MatterSelectWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        mcAMS.FocusOnSearch()
    End Sub

    Private Sub MatterSelectWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Releasing the reference unhooks this dialog's handlers from the shared search control.
        mcAMS = Nothing
    End Sub
End Class
