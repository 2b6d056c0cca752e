Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Core

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' This delegate is nested in the window class, so outside code refers to it as
    ''' DiaryActionWindow.ReloadActionEventHandler. Any event declared with it passes the ID of
    ''' the action to reload.
    ''' </summary>
    Public Delegate Sub ReloadActionEventHandler(nActionID As Integer)
End Class
''' <summary>
''' This class relays an added-action result to whoever subscribed to ResultReturned. It holds
''' no unmanaged resources, so Dispose only records that it was called.
''' </summary>
Public Class TaskAddActionResult
    Implements System.IDisposable
    ''' <summary>
    ''' Handlers run synchronously on the thread that calls RaiseResult, in the order they were
    ''' added. If nothing is subscribed, raising the event does nothing.
    ''' </summary>
    Public Event ResultReturned(oResult As TaskAddActionData)

    ''' <summary>
    ''' RaiseEvent can only be used inside the declaring class, so other code goes through this
    ''' method. An exception thrown by a handler propagates to the caller, and the handlers
    ''' after it do not run.
    ''' </summary>
    Public Sub RaiseResult(oResult As TaskAddActionData)
        RaiseEvent ResultReturned(oResult)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        ' The flag is set on every call, so disposing twice is harmless.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' This class declares no finalizer, so this call only matters if a derived class adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub
End Class
''' <summary>
''' This class carries the outcome of the add-action dialog in plain public fields. Any field
''' the sender does not set keeps its default: Nothing for strings, False for Booleans and 0 for
''' integers.
''' </summary>
Public Class TaskAddActionData
    Implements System.IDisposable
    ''' <summary>
    ''' This is a back-reference to the object that raised the result. Dispose clears it, so
    ''' read it before disposing the data.
    ''' </summary>
    Public oTaskAddActionResult As TaskAddActionResult
    Public FromAction As String
    ''' <summary>
    ''' This field is separate from Window.DialogResult. It is a plain Boolean rather than
    ''' Nullable(Of Boolean), so "not set" and "cancelled" both read as False.
    ''' </summary>
    Public DialogResult As Boolean
    ''' <summary>
    ''' When this is not set it reads 0, so a receiver cannot tell "no original action" apart
    ''' from an action whose ID is 0.
    ''' </summary>
    Public OriginalActionID As Integer
    Public Subject As String
    Public Text1 As String

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing False path would only come from a finalizer, and none is declared
        ' here.
        If Not Me.disposedValue Then
            If disposing Then
                ' This only drops the reference. The TaskAddActionResult is not disposed here
                ' and stays usable by any other holder.
                oTaskAddActionResult = Nothing
            End If
        End If
        ' The flag is set on every call, so calling Dispose twice does not repeat the cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
