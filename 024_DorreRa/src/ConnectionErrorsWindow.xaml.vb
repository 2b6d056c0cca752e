' Shows the details of a failed connection in a WPF window. The caller sets the public properties
' before the window loads, and the Loaded handler copies them into the window's labels, text boxes
' and check boxes. On load, a FormHandler is built from the header, caption and sizing controls,
' and then the sub-header caption is cleared. If the application is already shutting down, the
' window closes itself during load.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports EvlaVel.Globals
Imports EvlaVel.WPF.LinkButtons
Imports System.Windows
Imports System.Windows.Controls

Public Class ConnectionErrorsWindow
    Implements IDisposable


#Region "Properties"

    Public Property Cancelled As Boolean
    Public Property ErrTitle As String
    Public Property ErrDetail As String

    Public Property ErrorList As String

    Public Property ConsoleINI As String
    ''' <summary>
    ''' Shown as the checked state of the matching check box; SAMINIExists works the same way.
    ''' </summary>
    Public Property ConsoleINIExists As Boolean
    Public Property SAMINI As String
    Public Property SAMINIExists As Boolean

    Public Property EvlavelServer As String
    Public Property EvlavelDatabase As String
    Public Property EvlavelProvider As String
    Public Property ActiveLogon As String

#End Region

#Region "Form and Button Events"

    Public Sub HandleCancel()
    End Sub

    Public Sub HandleAccepted()
    End Sub

    Private Sub AfterLoad()
        FormSubHeaderCaption.Content = ""
    End Sub
#End Region

#Region "Form and Button Events"

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean)

    End Sub

    ''' <summary>
    ''' Closing also fires for the self-close during load, so the timer cleanup runs there too.
    ''' </summary>
    Private Sub ConnectionErrors_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        oFormHandler = New FormHandler(Me, FormHeaderCaption, SizeButtonImg, FormHeader, FormSubHeaderCaption, FormTopLeft, xButton, SizeButton, MinButton)
        AfterLoad()

        ' Any exception from this close is swallowed, and the controls below are still filled in.
        If Globals.ClosingDown Then
            Try
                KillMyTimers(True)
                Me.Close()
            Catch ex As Exception

            End Try
        End If

        ' The properties are read only here, so they must be set before the window is shown; later
        ' changes do not reach the controls.
        txtErrDetail.Text = ErrDetail
        lblConsole.Content = ConsoleINI
        chkConsoleExists.IsChecked = ConsoleINIExists
        lblSAMINI.Content = SAMINI
        chkSAMINIExists.IsChecked = SAMINIExists
        lblEvlavelDatabase.Content = EvlavelDatabase
        lblEvlavelProvider.Content = EvlavelProvider
        lblEvlavelServer.Content = EvlavelServer
        lblCurrentLogon.Content = ActiveLogon
        txtErrorList.Text = ErrorList

    End Sub


    Public Sub SaveWindowState()

    End Sub

#End Region

#Region "IDisposable Support"
    Private oFormHandler As FormHandler

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless; the handler reference is dropped only
        ' when disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                oFormHandler = Nothing
            End If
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

End Class
