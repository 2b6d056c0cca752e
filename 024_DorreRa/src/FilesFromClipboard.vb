' Saves files that another program places on the clipboard as file contents rather than as paths
' on disk. SaveClipboardFiles reads the ANSI "FileGroupDescriptor" block and unpacks one
' descriptor per item. It then asks the clipboard's COM data object for each item's "FileContents"
' by index. Items delivered as an IStorage are copied into an in-memory compound file, and those
' bytes are written below the given root. Other media are released without saving. IsWithinFolder
' keeps each written path inside its target folder, and the returned list holds only the paths
' actually written.
Imports System.Windows
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO
Imports KHNetworkSecurity

Public Class FilesFromClipboard
#Region "Windows interop"

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private NotInheritable Class FILEGROUPDESCRIPTORW
        Public cItems As UInt32
        Public fgd As FILEDESCRIPTORW
    End Class

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private NotInheritable Class FILEDESCRIPTORW
        Public dwFlags As UInt32
        Public clsid As Guid
        Public sizel As SIZEL
        Public point As POINTL
        Public dwFileAttributes As UInt32
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        Public nFileSizeHigh As UInt32
        Public nFileSizeLow As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
    End Class

    ''' <summary>
    ''' Only cItems is taken from this header. The block holds cItems descriptors back to back,
    ''' while this class embeds just one, so the descriptors are read one by one at increasing
    ''' offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class FILEGROUPDESCRIPTORA
        Public cItems As UInt32
        Public fgd As FILEDESCRIPTORA
    End Class

    ''' <summary>
    ''' No CharSet is given, so default ANSI marshalling applies and cFileName fills a fixed
    ''' 260-byte buffer. Marshal.SizeOf of this class is the stride used to step from one descriptor
    ''' to the next.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class FILEDESCRIPTORA
        Public dwFlags As UInt32
        Public clsid As Guid
        Public sizel As SIZEL
        Public point As POINTL
        Public dwFileAttributes As UInt32
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        Public nFileSizeHigh As UInt32
        Public nFileSizeLow As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
    End Class

    ''' <summary>
    ''' COM binds these methods by their position in the interface, so the declaration order must
    ''' not change. Only CopyTo and Commit are called: once on the clipboard's storage and once on
    ''' the in-memory copy.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0000000b-0000-0000-c000-000000000046")>
    Private Interface IStorage
        Sub CreateStream(pwcsName As String, grfMode As UInt32, reserved1 As UInt32, reserved2 As UInt32, ByRef ppstm As ComTypes.IStream)
        Sub OpenStream(pwcsName As String, reserved1 As IntPtr, grfMode As UInt32, reserved2 As UInt32, ByRef ppstm As ComTypes.IStream)
        Sub CreateStorage(pwcsName As String, grfMode As UInt32, reserved1 As UInt32, reserved2 As UInt32, ByRef ppstg As IStorage)
        Sub OpenStorage(pwcsName As String, pstgPriority As IStorage, grfMode As UInt32, snbExclude As IntPtr, reserved As UInt32, ByRef ppstg As IStorage)
        Sub CopyTo(ciidExclude As UInt32, rgiidExclude As Guid(), snbExclude As IntPtr, pstgDest As IStorage)
        Sub MoveElementTo(pwcsName As String, pstgDest As IStorage, pwcsNewName As String, grfFlags As UInt32)
        Sub Commit(grfCommitFlags As UInt32)
        Sub Revert()
        Sub EnumElements(reserved1 As UInt32, reserved2 As IntPtr, reserved3 As UInt32, ByRef ppenum As IEnumSTATSTG)
        Sub DestroyElement(pwcsName As String)
        Sub RenameElement(pwcsOldName As String, pwcsNewName As String)
        Sub SetElementTimes(pwcsName As String, pctime As ComTypes.FILETIME, patime As ComTypes.FILETIME, pmtime As ComTypes.FILETIME)
        Sub SetClass(clsid As Guid)
        Sub SetStateBits(grfStateBits As UInt32, grfMask As UInt32)
        Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As UInt32)
    End Interface

    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0000000d-0000-0000-C000-000000000046")>
    Private Interface IEnumSTATSTG
        ' The user needs to allocate an STATSTG array whose size is celt. 
        ' The Next method copies the index elements of the enumeration into the array and sets pceltFetched to the number of elements copied. 
        ' Return value is S_OK if the returned number of elements equals celt; otherwise, it is S_FALSE.
        <PreserveSig()>
        Function [Next](celt As UInt32, <Out(), MarshalAs(UnmanagedType.LPArray)> rgelt As ComTypes.STATSTG(), ByRef pceltFetched As UInt32) As UInt32

        Sub Skip(celt As UInt32)

        Sub Reset()

        Function Clone() As <MarshalAs(UnmanagedType.Interface)> IEnumSTATSTG

    End Interface

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FORMATETC
        Public cfFormat As UInt16
        Public dwAspect As ComTypes.DVASPECT
        Public lindex As Integer
        Public ptd As IntPtr
        Public tymed As ComTypes.TYMED
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINTL
        Public x As Integer
        Public y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SIZEL
        Public cx As Integer
        Public cy As Integer
    End Structure

    ''' <summary>
    ''' With PreserveSig False, a failing HRESULT from these ole32 calls surfaces as an exception
    ''' instead of a return code.
    ''' </summary>
    <DllImport("ole32.dll", CharSet:=CharSet.Auto, PreserveSig:=False)>
    Private Shared Function CreateILockBytesOnHGlobal(hGlobal As IntPtr, fDeleteOnRelease As Boolean) As ILockBytes
    End Function

    <DllImport("ole32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)>
    Private Shared Function StgCreateDocfileOnILockBytes(oILockBytes As ILockBytes, grfMode As UInt32, reserved As UInt32) As IStorage
    End Function

    ''' <summary>
    ''' Frees whatever GetData placed in the medium. It is used for each result that is not a
    ''' storage, so memory or stream contents do not stay allocated.
    ''' </summary>
    <DllImport("ole32.dll")>
    Private Shared Sub ReleaseStgMedium(ByRef pmedium As ComTypes.STGMEDIUM)
    End Sub

    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    <Guid("0000000C-0000-0000-C000-000000000046")>
    Private Interface IStream
        Sub Clone(<Out> ByRef ppstm As IStream)
        Sub Commit(grfCommitFlags As UInt32)
        Sub CopyTo(pstm As IStream, cb As Long, dwLockType As Integer)
        Sub Read(ByRef pv As Byte, cb As Integer, pcbRead As IntPtr)
        Sub Revert()
        Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr)
        Sub SetSize(libNewSize As Long)
        Sub Stat(<Out()> ByRef pstatstg As ComTypes.STATSTG, grfCommitFlags As Integer)
        Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
        Sub Write(ByRef pv As Byte, cb As Integer, pcbWritten As IntPtr)
    End Interface

    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0000000a-0000-0000-C000-000000000046")>
    Private Interface ILockBytes
        Sub ReadAt(ulOffset As Long, ByRef pv As Byte, cv As Integer, ByRef pcbRead As Integer)
        Sub WriteAt(ulOffset As Long, pv As IntPtr, cb As Integer, ByRef pcbWritten As Integer)
        Sub Flush()
        Sub SetSize(cb As Long)
        Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
        Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
        Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer)
    End Interface

#End Region

    ''' <summary>
    ''' Returns the full paths written. The list is empty when the clipboard holds no descriptor
    ''' block or reading it throws. A failure while writing one item is swallowed, and that item is
    ''' simply left out.
    ''' </summary>
    Public Shared Function SaveClipboardFiles(sOnRoot As String) As List(Of String)
        Dim oMS As MemoryStream = Nothing
        Dim oDict As New Dictionary(Of Int32, FILEDESCRIPTORA)

        Try
            ' A missing format, a result that is not a MemoryStream, or an exception all leave oMS
            ' as Nothing, which ends the call with an empty list.
            oMS = TryCast(Clipboard.GetData("FileGroupDescriptor"), MemoryStream)

        Catch : End Try

        If oMS Is Nothing Then Return New List(Of String)

        Dim oList As New List(Of String)
        Dim oData As Byte()
        ' Copies the whole block into a byte array sized to the stream length. It then goes into
        ' unmanaged memory so PtrToStructure can read it at byte offsets.
        ReDim oData(CInt(oMS.Length - 1))
        oMS.Read(oData, 0, oData.Length)

        oMS.Close()
        oMS.Dispose()

        Dim pFDG As IntPtr = Marshal.AllocHGlobal(oData.Length)
        Marshal.Copy(oData, 0, pFDG, oData.Length)

        Dim oFDG As New FILEGROUPDESCRIPTORA()
        Marshal.PtrToStructure(pFDG, oFDG)

        Dim ptr As New IntPtr

        Dim iCount As Integer = CInt(oFDG.cItems)
        Dim ix As Integer = 0
        ' Descriptors start right after the 4-byte UInt32 count. For example, the third descriptor
        ' begins at 4 + 2 × SizeOf(FILEDESCRIPTORA).
        ptr = IntPtr.Add(pFDG, Marshal.SizeOf(oFDG.cItems))

        Do While iCount > 0
            Dim oFD As New FILEDESCRIPTORA()
            Marshal.PtrToStructure(ptr, oFD)

            ' Keys 0..n-1 follow the descriptor order. The same key is later passed as lindex, so
            ' each contents request matches the name stored under it.
            oDict.Add(ix, oFD)
            ix += 1
            iCount -= 1
            ptr = IntPtr.Add(ptr, Marshal.SizeOf(oFD))
        Loop

        Marshal.FreeHGlobal(pFDG)

        Dim oDataObject As ComTypes.IDataObject = CType(Clipboard.GetDataObject(), ComTypes.IDataObject)
        iCount = oDict.Count
        ix = 0
        Do While ix < iCount
            Dim oFD As FILEDESCRIPTORA = oDict(ix)

            Dim oFE As ComTypes.FORMATETC
            oFE = New ComTypes.FORMATETC()
            ' Clipboard format ids are unsigned 16-bit, but cfFormat is Int16. For example, id
            ' 49317 becomes 49317 − 65536 = −16219, which keeps the same low 16 bits.
            Dim FileFormat As Integer = System.Windows.Forms.DataFormats.GetFormat("FileContents").Id
            If FileFormat > &H7FFF Then
                ' This FileFormat will Overflow the System.Int16. So lets reduce it into Negative number to fall back into range of System.Int16
                FileFormat -= &H10000
                oFE.cfFormat = CShort(FileFormat)
            Else
                oFE.cfFormat = CShort(FileFormat)
            End If
            oFE.dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT
            ' lindex picks which file's contents the source returns. The tymed mask lets the
            ' source answer with memory, a stream or a storage.
            oFE.lindex = ix
            oFE.ptd = IntPtr.Zero
            ' TYMED.TYMED_ISTREAM is for SharpCompress (Frequent Memory out of Exception Error)
            oFE.tymed = ComTypes.TYMED.TYMED_HGLOBAL Or ComTypes.TYMED.TYMED_ISTREAM Or ComTypes.TYMED.TYMED_ISTORAGE

            Dim oMedium As New ComTypes.STGMEDIUM()
            ' GetData reports the medium it chose in oMedium.tymed. Only the storage case below
            ' produces a file.
            oDataObject.GetData(oFE, oMedium)

            If oMedium.tymed = ComTypes.TYMED.TYMED_ISTORAGE Then
                ' This is for WinRar !

                Dim oIStorageRoot As IStorage = CType(Marshal.GetObjectForIUnknown(oMedium.unionmember), IStorage)
                ' GetObjectForIUnknown gave the wrapper its own reference, so this returns the raw
                ' reference GetData handed over. The wrapper itself is released after saving.
                Marshal.Release(oMedium.unionmember)

                ' Create ILockbytes on the stream.

                Dim pcbWritten As Integer

                Dim oLockBytes As ILockBytes = Nothing


                ' A zero handle makes COM allocate fresh growable memory. True ties that memory to
                ' the lock-bytes object, so releasing oLockBytes below frees the buffer.
                oLockBytes = CreateILockBytesOnHGlobal(IntPtr.Zero, True)


                ' A new compound file is built on that memory and CopyTo fills it with the whole
                ' source storage. Flush and Commit come before Stat so the reported size covers
                ' the complete copy.
                Dim oIStorage As IStorage = StgCreateDocfileOnILockBytes(oLockBytes, &H1012, 0)
                oIStorageRoot.CopyTo(CUInt(0), Nothing, IntPtr.Zero, oIStorage)
                oLockBytes.Flush()
                oIStorage.Commit(0)

                Dim oSTATSTG As New ComTypes.STATSTG()
                oLockBytes.Stat(oSTATSTG, 1)
                Dim iByteArrSize As Integer = CInt(oSTATSTG.cbSize)
                Dim oByteArr As Byte() = New Byte(iByteArrSize - 1) {}
                ' Passing the first element by reference gives the native side the array's start,
                ' so ReadAt fills all iByteArrSize bytes from offset 0 in one call.
                oLockBytes.ReadAt(CLng(0), oByteArr(0), iByteArrSize, pcbWritten)


                Try
                    ' The folder name comes from the tick count and is computed per item, so items
                    ' from one paste can land in separate folders.
                    Dim sBaseDir As String = Path.Combine(sOnRoot, Date.Now.Ticks.ToString())
                    Dim sPathOnDisk As String = Path.Combine(sBaseDir, oFD.cFileName)
                    ' Descriptor names can contain relative segments. A name such as "..\x.txt"
                    ' resolves outside sBaseDir and is skipped without an error.
                    If IsWithinFolder(sBaseDir, sPathOnDisk) Then
                        If NetworkSecurity.DirectoryExists(Path.GetDirectoryName(sPathOnDisk)) = False Then
                            NetworkSecurity.DirectoryCreate(Path.GetDirectoryName(sPathOnDisk))
                        End If
                        NetworkSecurity.FileWriteAllBytes(sPathOnDisk, oByteArr)
                        oList.Add(sPathOnDisk)
                    End If
                Catch : End Try

                ' Each release has its own guard so one failure does not stop the rest. Setting
                ' each variable to Nothing drops the last managed reference.
                Try
                    Marshal.ReleaseComObject(oLockBytes)
                Catch : End Try
                oLockBytes = Nothing
                Try
                    Marshal.ReleaseComObject(oIStorage)
                Catch : End Try
                oIStorage = Nothing
                Try
                    Marshal.ReleaseComObject(oIStorageRoot)
                Catch : End Try
                oIStorageRoot = Nothing

            Else
                ReleaseStgMedium(oMedium)
            End If
            oMedium = New ComTypes.STGMEDIUM()

            ix += 1
        Loop

        oDataObject = Nothing

        GC.Collect()

        Return oList
    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." segments in both paths before they are compared. The folder gets
    ''' exactly one trailing separator, so for folder "C:\out\1" the path "C:\out\10\a.txt" fails
    ''' while "C:\out\1\a.txt" passes. Case is ignored in the comparison.
    ''' </summary>
    Private Shared Function IsWithinFolder(sFolder As String, sPath As String) As Boolean
        Dim sFullFolder As String = Path.GetFullPath(sFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim sFullPath As String = Path.GetFullPath(sPath)
        Return sFullPath.StartsWith(sFullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
