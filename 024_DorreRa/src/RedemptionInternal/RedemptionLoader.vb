' Loads a native COM library straight from the folder of the executing assembly and creates
' objects from it by class id, without needing registry registration. new_RDOSession passes a
' fixed class id to NewRedemptionObject. On first use, that method picks the 64 or 32 bit file,
' loads it, and turns its DllGetClassObject export into a delegate. It then asks that export for a
' class factory, which creates the instance. The module handle and delegate are shared state kept
' for later calls, and each creation runs under a shared mutex.
Imports System, System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Namespace RedemptionInternal
Partial Public NotInheritable Class RedemptionLoader

    ''' <summary>
    ''' Methods of a ComImport interface derived from IUnknown map to vtable slots in declaration
    ''' order, so CreateInstance must stay before LockServer.
    ''' </summary>
    <ComImport(), ComVisible(False), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
     Guid("00000001-0000-0000-C000-000000000046")>
    Private Interface IClassFactory
        Sub CreateInstance(<MarshalAs(UnmanagedType.Interface)> ByVal pUnkOuter As Object,
                           ByRef refiid As Guid,
                           <MarshalAs(UnmanagedType.Interface)> ByRef ppunk As Object)

        Sub LockServer(ByVal fLock As Boolean)
    End Interface

    ''' <summary>
    ''' The base COM interface, which every object the library creates supports.
    ''' </summary>
    <ComImport(), ComVisible(False), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
     Guid("00000000-0000-0000-C000-000000000046")>
    Private Interface IUnknown
    End Interface

    Private Class Win32NativeMethods
        <DllImport("kernel32.dll")> _
        Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function LoadLibraryW(ByVal lpFileName As String) As IntPtr
        End Function

        ''' <summary>
        ''' Exported function names are ANSI strings, so the name must be marshalled as Ansi even
        ''' though LoadLibraryW is Unicode.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Ansi)> _
        Public Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
        End Function
    End Class

    ''' <summary>
    ''' Must match the native export's signature; the Integer result is an HRESULT, where 0 means
    ''' success.
    ''' </summary>
    Private Delegate Function DllGetClassObject(ByRef ClassId As Guid,
                                                ByRef InterfaceId As Guid,
                                                <MarshalAs(UnmanagedType.Interface)> <Out()> ByRef ppunk As Object) _
                                             As Integer

    Private Delegate Function DllCanUnloadNow() As Integer

#Region "Fields"

    Private Shared msDLLFolder As String
    Private Shared msDLLLocation64Bit As String
    Private Shared msDLLLocation32Bit As String

    ''' <summary>
    ''' An unnamed Mutex, so it serialises only the threads of this process.
    ''' </summary>
    Private Shared _mutex As Mutex = New Mutex()

    Private Shared ReadOnly Property DLLFolder As String
        Get
            ' The folder is cached only after a successful lookup; if an exception occurs,
            ' msDLLFolder stays unset and the next read tries again.
            If String.IsNullOrEmpty(msDLLFolder) Then
                Dim sDllName As String = ""
                Dim nIndex As Integer
                Dim sAppId As String = ""
                Try
                    sAppId = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

                    If String.IsNullOrEmpty(sAppId) Then
                        sAppId = ""
                    End If

                    If sAppId.IndexOf(",") >= 0 Then
                        sAppId = sAppId.Substring(0, sAppId.IndexOf(","))
                    End If

                    Dim oAssyUri As Uri = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
                    sDllName = oAssyUri.LocalPath
                    nIndex = sDllName.LastIndexOf("\")

                    If nIndex >= 0 Then
                        sDllName = sDllName.Substring(0, nIndex)
                    End If

                    msDLLFolder = sDllName
                Catch ex As Exception

                End Try

            End If
            Return msDLLFolder
        End Get
    End Property

    Private Shared IID_IClassFactory As New Guid("00000001-0000-0000-C000-000000000046")
    Private Shared IID_IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    Private Shared _dllGetClassObject As DllGetClassObject
    Private Shared _dllGetClassObjectPtr As IntPtr
    Private Shared _redemptionDllHandle As IntPtr = IntPtr.Zero

#End Region

    ''' <summary>
    ''' Path of the 64 bit library
    ''' </summary>
    Public Shared ReadOnly Property DllLocation64Bit As String
        Get
            ' If DLLFolder returned Nothing, Path.Combine raises an ArgumentNullException here and
            ' nothing is cached.
            If String.IsNullOrEmpty(msDLLLocation64Bit) Then
                msDLLLocation64Bit = Path.Combine(DLLFolder, "Redemption64.dll")
            End If
            Return msDLLLocation64Bit
        End Get
    End Property

    ''' <summary>
    ''' Path of the 32 bit library
    ''' </summary>
    Public Shared ReadOnly Property DllLocation32Bit As String
        Get
            If String.IsNullOrEmpty(msDLLLocation32Bit) Then
                msDLLLocation32Bit = Path.Combine(DLLFolder, "Redemption.dll")
            End If
            Return msDLLLocation32Bit
        End Get
    End Property

    ''' <summary>
    ''' Creates a new RDOSession object
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function new_RDOSession() As Object
        Return NewRedemptionObject(New Guid("29AB7A12-B531-450E-8F7A-EA94C2F3C05F"))
    End Function

    <DebuggerHidden()>
    Private Shared Function NewRedemptionObject(ByVal classId As Guid) As IUnknown
        Dim oResult As Object = Nothing
        _mutex.WaitOne()
        Try
            Dim oClassFactoryObj As Object
            If _redemptionDllHandle.Equals(IntPtr.Zero) Then
                Dim sDllPath As String
                ' IntPtr.Size is 8 in a 64 bit process, and a process can only load a native
                ' library of its own bitness.
                If IntPtr.Size = 8 Then
                    sDllPath = DllLocation64Bit
                Else
                    sDllPath = DllLocation32Bit
                End If
                ' Loaded once per process; the handle is kept so later calls skip straight to
                ' DllGetClassObject.
                _redemptionDllHandle = Win32NativeMethods.LoadLibraryW(sDllPath)
                If _redemptionDllHandle.Equals(IntPtr.Zero) Then
                    Throw New Exception(String.Format("Could not load '{0}'" & vbLf & "Make sure the dll exists.", sDllPath))
                End If
                _dllGetClassObjectPtr = Win32NativeMethods.GetProcAddress(_redemptionDllHandle, "DllGetClassObject")
                If _dllGetClassObjectPtr.Equals(IntPtr.Zero) Then
                    ' Freeing the module and clearing the handle makes the next call attempt a
                    ' full load again.
                    Win32NativeMethods.FreeLibrary(_redemptionDllHandle)
                    _redemptionDllHandle = IntPtr.Zero
                    Throw New Exception("Could not retrieve a pointer to the 'DllGetClassObject' function exported by the dll")
                End If
                _dllGetClassObject = CType(Marshal.GetDelegateForFunctionPointer(_dllGetClassObjectPtr, GetType(DllGetClassObject)), DllGetClassObject)
            End If
            oClassFactoryObj = Nothing
            ' The factory comes back as an untyped RCW and is cast to IClassFactory below.
            If _dllGetClassObject(classId, IID_IClassFactory, oClassFactoryObj) <> 0 Then
                Throw New Exception("DllGetClassObject failed")
            End If
            Dim oClassFactory As IClassFactory = CType(oClassFactoryObj, IClassFactory)
            ' Nothing as the outer object means no aggregation; asking for IUnknown works for any
            ' class the library exposes.
            oClassFactory.CreateInstance(Nothing, IID_IUnknown, oResult)
            ' Only the factory is released; the created instance holds its own reference.
            Marshal.ReleaseComObject(oClassFactoryObj)
        Finally
            ' Releasing in Finally stops a failed load from leaving the mutex held and blocking
            ' every later caller.
            _mutex.ReleaseMutex()
        End Try
        ' TryCast yields Nothing rather than throwing if the result cannot be treated as IUnknown.
        Return TryCast(oResult, IUnknown)
    End Function


End Class
End Namespace
