Imports System.Windows

Public Class Win32Wrapper
    Implements System.Windows.Forms.IWin32Window

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return mnHandle
        End Get
    End Property
    Private mnHandle As IntPtr

    ''' <summary>
    ''' The handle is read once here. It is IntPtr.Zero if the window's native handle does not exist
    ''' yet.
    ''' </summary>
    Public Sub New(ByVal oWin As Window)
        Dim oHelper As New System.Windows.Interop.WindowInteropHelper(oWin)
        mnHandle = oHelper.Handle
    End Sub
End Class
