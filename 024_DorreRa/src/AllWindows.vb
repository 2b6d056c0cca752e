''' <summary>
''' Collects the handles of a parent window's child windows through the Win32 EnumChildWindows call.
''' GetChildWindows wraps a list in a GCHandle and passes that handle as the lParam value. The
''' shared EnumWindow callback turns the lParam back into the list and appends each handle it
''' receives.
''' </summary>
Public Class AllWindows

    Public Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean

    Private Declare Auto Function EnumChildWindows Lib "User32.dll" (ByVal WindowHandle As IntPtr, ByVal Callback As EnumWindowProcess, ByVal lParam As IntPtr) As Boolean

    Private Declare Ansi Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    Private Shared Function EnumWindow(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean

        Dim Channels As List(Of IntPtr) = CType(Runtime.InteropServices.GCHandle.FromIntPtr(Parameter).Target, List(Of IntPtr))

        If Channels Is Nothing Then
            Throw New Exception("GCHandle Target could not be cast as List(Of IntPtr)")
        End If

        Channels.Add(Handle)

        ' Returning True tells EnumChildWindows to keep enumerating; returning False would stop
        ' after the first child.
        Return True

    End Function

    Public Shared Function GetChildWindows(ByVal ParentHandle As IntPtr) As IntPtr()

        Dim Channels As New List(Of IntPtr)

        ' The GCHandle lets a managed list travel through the native IntPtr parameter and be
        ' recovered inside the callback.
        Dim ListHandle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(Channels)

        Try
            EnumChildWindows(ParentHandle, AddressOf EnumWindow, Runtime.InteropServices.GCHandle.ToIntPtr(ListHandle))

        Finally

            ' Freeing in Finally releases the handle even if the callback throws.
            If (ListHandle.IsAllocated) Then ListHandle.Free()

        End Try

        ' A parent with no children yields an empty array.
        Return Channels.ToArray

    End Function
End Class
