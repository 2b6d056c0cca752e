' A WPF window that builds a FormHandler from its header, caption, size and close controls once
' loaded, then clears the sub-header caption. If Globals.ClosingDown is already set by then, it
' calls KillMyTimers and closes itself. Every close runs KillMyTimers(True) through the Closing
' handler.
Imports System.ComponentModel
Imports System.Windows

Public Class BranchCodeDialog2
    Inherits System.Windows.Window

    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel()
    End Sub
    Public Sub HandleAccepted()
    End Sub
    Private oFormHandler As FormHandler
    Private Sub AfterLoad()
        FormSubHeaderCaption.Content = ""
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean)
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        oFormHandler = New FormHandler(Me, FormHeaderCaption, SizeButtonImg, FormHeader, FormSubHeaderCaption, FormTopLeft, xButton, SizeButton, Nothing)
        AfterLoad()
        ' Any exception from this shutdown path is swallowed, so Loaded never fails. Close raises
        ' Closing, which calls KillMyTimers(True) a second time.
        If Globals.ClosingDown Then
            Try
                KillMyTimers(True)
                Me.Close()
            Catch ex As Exception
            End Try
        End If

    End Sub
    Public Sub SaveWindowState()
    End Sub

End Class
