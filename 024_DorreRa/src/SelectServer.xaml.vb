' Shows a caller-supplied list of SQL servers in a grid and returns the user's choice through
' SelectedServer and Cancelled. A server is chosen either by left double-clicking a grid row or by
' typing a name into the manual box and pressing Ok. Either path sets SelectedServer, clears
' Cancelled and closes the window. Cancelled is set True in the constructor, so closing the window
' any other way reads as a cancel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Public Class SelectServerDialog
    Implements IDialog

#Region " Private Members "

    Private _Cancelled As Boolean

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' nothing to load
    End Sub

#End Region

#Region " Public Properties "

#Region " Public User Properties "

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until a row is double-clicked or a manual name is accepted.
    ''' </summary>
    Private _SelectedServer As KHCaseImport.SQLServer

    Public Property SelectedServer As KHCaseImport.SQLServer
        Get
            Return _SelectedServer
        End Get
        Set(value As KHCaseImport.SQLServer)
            _SelectedServer = value
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Closes as accepted without setting SelectedServer, so it keeps whatever value it already
    ''' had.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' nothing to kill
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        ' nothing to save
    End Sub

    Public Sub New(oServers As List(Of KHCaseImport.SQLServer))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.gServers.ItemsSource = oServers

        ' Default to cancelled until one of the selection paths clears it.
        Cancelled = True

        Me.dcLoad.DoLoaded(Me)

    End Sub

    Private Sub gServersView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gServersView.RowDoubleClick
        ' Only a left-button double-click on a data row counts; clicks elsewhere in the grid are
        ' ignored.
        If e.HitInfo.InRow AndAlso e.ChangedButton = MouseButton.Left Then
            If Me.gServers.SelectedItem IsNot Nothing Then
                ' TryCast gives Nothing for an item that is not a SQLServer, and in that case the
                ' dialog stays open.
                Me.SelectedServer = TryCast(Me.gServers.SelectedItem, KHCaseImport.SQLServer)
                If Me.SelectedServer IsNot Nothing Then
                    Me.Cancelled = False
                    Me.Close()
                End If
            End If
        End If
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Ok reads only the manual text box, not the grid; blank text or text that starts with a
        ' backslash is ignored and the dialog stays open.
        If tbManualServerName.Text.Trim <> "" AndAlso tbManualServerName.Text.IndexOf("\") <> 0 Then
            Dim oSer As New KHCaseImport.SQLServer
            ' Splits at the first backslash: "DBHOST\SQLEXPRESS" gives Server "DBHOST" and
            ' Instance "SQLEXPRESS". Without a backslash, the whole text becomes the server and
            ' the instance is empty.
            If tbManualServerName.Text.IndexOf("\") > -1 Then
                oSer.Server = tbManualServerName.Text.Substring(0, tbManualServerName.Text.IndexOf("\"))
                oSer.Instance = tbManualServerName.Text.Substring(tbManualServerName.Text.IndexOf("\") + 1)
            Else
                oSer.Server = tbManualServerName.Text
                oSer.Instance = ""
            End If
            Me.SelectedServer = oSer
            Me.Cancelled = False
            Me.Close()
        End If
    End Sub

End Class
