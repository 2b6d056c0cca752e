' A WPF dialog creates or edits a control group name and saves it, reporting through the IDialog
' contract whether the user cancelled. AfterLoad decides whether the lock checkbox is shown.
' HandleAccepted relies on that visibility twice: when building a new item, and when deciding
' whether an existing locked item may be edited. The OK and Cancel buttons route to HandleAccepted
' and HandleCancel.
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins

Public Class EvlavelControlGroupDialog2
    Inherits Window
    Implements IDialog


    Public Sub New()
        InitializeComponent()
    End Sub

    Private _Item As EvlavelControlGroupItem
    Public Property Item() As EvlavelControlGroupItem
        Get
            Return _Item
        End Get
        Set(ByVal value As EvlavelControlGroupItem)
            _Item = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the lock checkbox only when the connection's server and database both match one
    ''' particular pair, compared in lower case; everywhere else it stays collapsed.
    ''' </summary>
    Sub AfterLoad() Implements IDialog.AfterLoad
        cbEvlavelLock.Visibility = Windows.Visibility.Collapsed
        If DBCode.moKHD.EvlavelServer.ToLower = "mainhost.example" AndAlso DBCode.moKHD.EvlavelDatabase.ToLower = "evlavelmaster" Then
            cbEvlavelLock.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' With no item and a blank name, nothing happens and the dialog stays open.
        If Item IsNot Nothing OrElse tbGroupName.Text.Trim <> "" Then
            If Item Is Nothing Then
                Item = New EvlavelControlGroupItem
                Item.id = 0
                ' A new item takes the checkbox value only where the checkbox is visible;
                ' otherwise it is created unlocked.
                If cbEvlavelLock.Visibility = Windows.Visibility.Visible Then
                    If cbEvlavelLock.IsChecked.GetValueOrDefault Then
                        Item.EvlavelLock = True
                    Else
                        Item.EvlavelLock = False
                    End If
                Else
                    Item.EvlavelLock = False
                End If
            End If
            ' A locked item can be renamed only where the lock checkbox is visible; otherwise OK
            ' does nothing.
            If cbEvlavelLock.Visibility = Visibility.Visible OrElse Item.EvlavelLock = False Then
                Item.GroupName = tbGroupName.Text
                If Item.GroupName Is Nothing Then
                    Item.GroupName = ""
                End If

                ' An empty name is treated as a deletion, so the user is asked first; an answer of
                ' 1 returns without saving and leaves the dialog open.
                If Item.GroupName = "" Then
                    Dim buttons As New List(Of String)
                    buttons.Add(KHSkin.GetResourceString("YesButton"))
                    buttons.Add(KHSkin.GetResourceString("NoButton"))
                    Dim iresult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 2)
                    If iresult = 1 Then
                        Exit Sub
                    End If
                End If
                ' The dialog closes with Cancelled False only when Save returns True; a failed
                ' save keeps it open for another try.
                If Item.Save Then
                    Cancelled = False
                    Close()
                End If
            End If
        End If
    End Sub

    Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    ''' <summary>
    ''' This dialog has no timers or window state, so both IDialog members are left empty.
    ''' </summary>
    Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub
End Class
