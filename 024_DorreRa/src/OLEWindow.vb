Imports System.Runtime.InteropServices

''' <summary>
''' COM Window class to focus on other office windows. 
''' </summary>
''' <remarks></remarks>
Public Class OLEWindow 

    '''<summary>
    ''' Constructs a new OLE wrapper that wraps the given COM object.
    '''</summary>
    '''<param name="oOriginal">The COM object.</param>
    public Sub New(ByVal oOriginal as Object)
        'Try to treat the original as an IOleWindow.
        Dim window As OLEWindow.IOleWindow = Nothing
        ' TryCast asks a COM object for IOleWindow and gives Nothing instead of throwing when the
        ' object lacks the interface.
        Try
            window = TryCast(oOriginal, OLEWindow.IOleWindow)
        Catch ex as Exception
            'It isn't.
        End Try

        If Not window Is Nothing Then
            'The original given is an IOleWindow. Get the window handle (hWnd)
            'from it.
            Try
                ' hWnd is a property, so VB passes a temporary ByRef and copies the value back
                ' after the call returns. If GetWindow throws, hWnd keeps zero.
                window.GetWindow(hWnd)
            Catch ex As Exception
                'Failed to get handle; hope for the best below.
            End Try

            'IOleWindow'ness implies COMness, so we can make this call safely.
            Try
                ' The release comes after GetWindow, so the handle has already been copied out. A
                ' failure here does not affect the result.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(window)
            Catch ex as Exception
                'Don't care; best effort only.
            End Try
        Else
            'The original is not an IOleWindow. Try to get the window hWnd from it.

            'This technique works with Win Forms systems:
            Try
                ' This is a late-bound call, so any object with an Hwnd member returning Integer
                ' or Long works. A missing member or a Nothing argument throws, and hWnd becomes
                ' zero.
                hWnd = New System.IntPtr(CLng(oOriginal.Hwnd))
            Catch
                hWnd = System.IntPtr.Zero
            End Try

            'If we were unsuccessful, try again as another control might work.
            If hWnd = System.IntPtr.Zero Then
                Try
                    ' DirectCast needs Handle to return a boxed IntPtr, as Windows Forms controls
                    ' do. Any other type leaves hWnd at zero.
                    hWnd = DirectCast(oOriginal.Handle, System.IntPtr)
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    '''Return a window's HWnd given an .Net Form object. If given an OLE IOleWindow compatible
    ''' object then return that instead
    '''</summary>
    '''<param name="oOriginal">The COM object.</param>
    public Shared Function GetHwnd(ByVal oOriginal as Object) as System.IntPtr
        Dim hWnd as System.IntPtr= System.IntPtr.Zero

        'Try to treat the original as an IOleWindow.
        Dim window As OLEWindow = Nothing
        Try
            ' The constructor catches its own errors, so this normally yields an instance. Its
            ' hWnd may still be zero.
            window = New OLEWindow(oOriginal)
        Catch ex as Exception
            'It isn't.
        End Try

        If Not window Is Nothing Then
            'The original given is an IOleWindow. Get the window handle (hWnd)
            'from it.
            hWnd=window.hWnd
        End If
        ' For an IOleWindow whose GetWindow gave no handle, the constructor never tries Hwnd or
        ' Handle. This repeats those attempts for that case.
        If hWnd = System.IntPtr.Zero Then
            'The original is not an IOleWindow. Try to get the window hWnd from it.

            'This technique works with Win Forms systems:
            Try
                hWnd = New System.IntPtr(CLng(oOriginal.Hwnd))
            Catch
                hWnd = System.IntPtr.Zero
            End Try

            'If we were unsuccessful, try again as another control might work.
            If hWnd = System.IntPtr.Zero Then
                Try
                    hWnd = DirectCast(oOriginal.Handle, System.IntPtr)
                Catch
                End Try
            End If
        End If
        window = Nothing
        Return hWnd
    End Function

#Region "Manipulation After Creation"

    ''' <summary>
    ''' Brings a window or dialog to the front given a window handle.
    ''' </summary>
    ''' <param name="oOfficeWindow">The window to bring to the front.</param>
    Public Shared Sub BringToFore(ByVal oOfficeWindow As Object)
        Dim nHwnd As IntPtr = IntPtr.Zero
        nHwnd = OLEWindow.GetHwnd(oOfficeWindow)

        Try
            ' A zero handle makes the whole call a silent no-op.
            If Not nHwnd.ToInt32() = IntPtr.Zero.ToInt32() Then
                Try
                    Dim nCurApp As Integer = 0
                    Dim nProcId As Integer = 0
                    Try
                        ' If this lookup fails, nCurApp stays 0 and both AttachThreadInput calls
                        ' below are skipped.
                        nCurApp = GetWindowThreadProcessId(nHwnd, nProcId)
                    Catch
                        'ignore can't do anything about it
                    End Try
                    ' A minimised window is restored before the foreground call.
                    If IsIconic(nHwnd) Then
                        ShowWindow(nHwnd, SW_RESTORE)
                    End If
                    If nCurApp <> 0 Then AttachThreadInput(Convert.ToUInt32(nCurApp), GetCurrentThreadId(), True)
                    FWDoEvents() ' seems to assist with getting window Restored
                    SetForegroundWindow(nHwnd)
                    ' This detach uses the same pair of ids and the same nCurApp test as the
                    ' attach, so the two stay paired.
                    If nCurApp <> 0 Then AttachThreadInput(Convert.ToUInt32(nCurApp), GetCurrentThreadId(), False)
                Catch ex As Exception
                    'ignore can't do anything about it
                End Try
            End If
        Catch ex As Exception
            'ignore can't do anything about it
        End Try
    End Sub

#End Region

#Region "DLL Declarations"

    ''' <summary>
    ''' Used to bring a window to the front
    ''' </summary>
    ''' <param name="idAttach"></param>
    ''' <param name="idAttachTo"></param>
    ''' <param name="fAttach"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Declare Auto Function AttachThreadInput Lib "user32" (
        ByVal idAttach As UInt32, ByVal idAttachTo As UInt32, ByVal fAttach As Boolean) As Boolean

    ''' <summary>
    ''' Checks the state of a window
    ''' </summary>
    ''' <param name="hWnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Auto Function IsIconic Lib "user32" (ByVal hWnd As System.IntPtr) As Boolean

    ''' <summary>
    ''' Brings a Window to the forefront
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Auto Function SetForegroundWindow Lib "user32" (ByVal hwnd As System.IntPtr) As Long

    ''' <summary>
    ''' Shows a window
    ''' </summary>
    ''' <param name="hWnd"></param>
    ''' <param name="nCmdShow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As System.IntPtr, ByVal nCmdShow As Integer) As System.IntPtr

    ''' <summary>
    ''' For working out which appp receives the focus
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <param name="lpdwProcessId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As System.IntPtr, ByRef lpdwProcessId As Integer) As Integer

    ''' <summary>
    ''' Id of the calling thread
    ''' </summary>
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As UInt32
    ''' <summary>
    ''' restore window
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared SW_RESTORE As Integer = 9

#End Region

    '''<summary>
    '''Defines the Win32 IOleWindow interface.
    '''</summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000114-0000-0000-C000-000000000046")> _
    Public Interface IOleWindow

        '''<summary>
        '''Retrieves the window handle (HWnd) of an OLE window.
        '''</summary>
        '''<param name="phwnd">Receives the HWnd of the window.</param>
        Sub GetWindow(<System.Runtime.InteropServices.Out()>  ByRef phwnd As System.IntPtr)

        '''<summary>
        '''Controls context-sensitive Help mode.
        '''</summary>
        '''<param name="fEnterMode">True indicates that context-sensitive
        ''' Help mode should be entered. False indicates that help mode should be exited.</param>
        Sub ContextSensitiveHelp(<[In]>  <MarshalAs(UnmanagedType.Bool)>  Byval fEnterMode As Boolean)

    End Interface

    ''' <summary>
    ''' Handle of the wrapped window
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property hWnd As System.IntPtr = System.IntPtr.Zero

End Class
