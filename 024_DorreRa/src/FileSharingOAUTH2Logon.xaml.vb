' Runs an OAuth2 sign-in inside a hidden WPF WebBrowser and captures the authorization code that
' the provider returns in the redirect address. The constructor sets a WinINet option, adds a
' zero-sized browser to the grid and navigates to the given URL. LoadCompleted handlers are then
' swapped in sequence: the first fills and submits the login form, the second triggers the page's
' allow action, and the third reads the code from the query string and closes the window. When a
' step fails, the browser is stretched into view so the user can finish by hand and press OK,
' which reruns the code extraction. Callers read the result from Code after the window closes, and
' a shared helper can purge the WinINet URL cache.
Imports System.ComponentModel
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows

Partial Public Class OAuth2LogonWindow

    ''' <summary>
    ''' Called with a zero handle both in the constructor and on closing, so the option is set
    ''' globally rather than on one connection handle.
    ''' </summary>
    <DllImport("wininet.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Private Shared Function InternetSetOption(hInternet As IntPtr, dwOption As Integer, lpBuffer As IntPtr, lpdwBufferLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Created in code rather than XAML. Its LoadCompleted event is rewired at each login stage, so
    ''' each page load is handled by whichever stage is attached at that moment.
    ''' </summary>
    Private WithEvents wbLogin As WebBrowser
    ''' <summary>
    ''' The credentials typed into the login form. If either one is empty, the automatic fill is
    ''' skipped and the browser is shown for manual sign-in.
    ''' </summary>
    Private msUserName As String = String.Empty
    Private msPassword As String = String.Empty
    ''' <summary>
    ''' Holds the authorization code taken from the redirect. It stays empty unless
    ''' wbLogin_AllowCompleted finds a code, and callers read it through Code.
    ''' </summary>
    Private msCode As String = String.Empty
#Region " Clear IE Cache - USE WITH CAUTION "

    ''' <summary>
    ''' These group enumeration and deletion imports serve ClearCache, which removes each enumerated
    ''' cache group before it walks the individual entries.
    ''' </summary>
    <DllImport("wininet", SetLastError:=True, CharSet:=CharSet.Auto,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        FindFirstUrlCacheGroup(ByVal dwFlags As Int32, ByVal dwFilter As Int32, ByVal lpSearchCondition As IntPtr, ByVal dwSearchCondition As Int32, ByRef lpGroupId As Int64, ByVal lpReserved As IntPtr) _
        As IntPtr
    End Function


    <DllImport("wininet", SetLastError:=True, CharSet:=CharSet.Auto,
                 CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        FindNextUrlCacheGroup(ByVal hFind As IntPtr, ByRef lpGroupId As Int64, ByVal lpReserved As IntPtr) _
        As Boolean
    End Function

    ''' <summary>
    ''' Both fields sit at offset 0, so they read and write the same four bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure ExemptDeltaOrReserverd
        <FieldOffset(0)> Public dwReserved As UInteger
        <FieldOffset(0)> Public dwExemptDelta As UInteger
    End Structure

    ''' <summary>
    ''' Sequential layout matching the ANSI entry record that Marshal.PtrToStructure reads from the
    ''' enumeration buffer. Strings stay as IntPtr pointers into that buffer, and ClearCache reads
    ''' only lpszSourceUrlName.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure INTERNET_CACHE_ENTRY_INFOA
        Public dwStructSize As UInteger
        Public lpszSourceUrlName As IntPtr
        Public lpszLocalFileName As IntPtr
        Public CacheEntryType As UInteger
        Public dwUseCount As UInteger
        Public dwHitRate As UInteger
        Public dwSizeLow As UInteger
        Public dwSizeHigh As UInteger
        Public LastModifiedTime As ComTypes.FILETIME
        Public ExpireTime As ComTypes.FILETIME
        Public LastAccessTime As ComTypes.FILETIME
        Public LastSyncTime As ComTypes.FILETIME
        Public lpHeaderInfo As IntPtr
        Public dwHeaderInfoSize As UInteger
        Public lpszFileExtension As IntPtr
        Public dwExemptDeltaOrReserved As ExemptDeltaOrReserverd
    End Structure

    <DllImport("wininet", SetLastError:=True, CharSet:=CharSet.Auto,
                 CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        DeleteUrlCacheGroup(ByVal GroupId As Int64, ByVal dwFlags As Int32, ByVal lpReserved As IntPtr) _
        As Boolean
    End Function

    ''' <summary>
    ''' A Nothing pattern enumerates all entries. A zero buffer makes the call fail and report the
    ''' needed size through the ByRef length.
    ''' </summary>
    <DllImport("wininet", EntryPoint:="FindFirstUrlCacheEntryA", SetLastError:=True,
         CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        FindFirstUrlCacheEntry(<MarshalAs(UnmanagedType.LPTStr)>
        ByVal lpszUrlSearchPattern As [String], ByVal lpFirstCacheEntryInfo As IntPtr,
        ByRef lpdwFirstCacheEntryInfoBufferSize As Int32) _
    As IntPtr
    End Function

    <DllImport("wininet", EntryPoint:="FindNextUrlCacheEntryA", SetLastError:=True,
         CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        FindNextUrlCacheEntry(ByVal hFind As IntPtr, ByVal lpNextCacheEntryInfo As IntPtr,
        ByRef lpdwNextCacheEntryInfoBufferSize As Int32) _
    As Boolean
    End Function

    ''' <summary>
    ''' Takes the URL as a raw pointer, so the string pointer read from the entry buffer can be
    ''' passed back unchanged.
    ''' </summary>
    <DllImport("wininet", EntryPoint:="DeleteUrlCacheEntryA", SetLastError:=True,
         CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function _
        DeleteUrlCacheEntry(ByVal lpszUrlName As IntPtr) _
    As Boolean
    End Function

    ''' <summary>
    ''' Closes both the group handle and the entry handle used in ClearCache.
    ''' </summary>
    <DllImport("wininet", SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function FindCloseUrlCache(ByVal hEnumHandle As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Deletes WinINet cache data in two passes: first each cache group found by enumeration, then
    ''' each URL entry. It affects more than just the pages loaded in this window.
    ''' </summary>
    Public Shared Sub ClearCache()
        Dim dwEntrySize As Integer = 0
        Dim hGroupEnum As IntPtr = IntPtr.Zero
        Dim dwGroupId As Long = 0

        ' A zero return means no group was found or the call failed; either way the group pass is
        ' skipped.
        hGroupEnum = FindFirstUrlCacheGroup(0, 0, IntPtr.Zero, 0, dwGroupId, IntPtr.Zero)

        Dim bResult As Boolean = False
        If Not hGroupEnum = IntPtr.Zero Then
            Do
                ' The first group id comes from FindFirstUrlCacheGroup, so each id is deleted
                ' before the enumeration advances.
                DeleteUrlCacheGroup(dwGroupId, 2, IntPtr.Zero)
                bResult = FindNextUrlCacheGroup(hGroupEnum, dwGroupId, IntPtr.Zero)
            Loop Until bResult = False
            FindCloseUrlCache(hGroupEnum)
        End If

        ' Size probe: with no buffer, the call fails and writes the required byte count into
        ' dwEntrySize.
        dwEntrySize = 0

        FindFirstUrlCacheEntry(Nothing, IntPtr.Zero, dwEntrySize)

        ' 122 is the Win32 insufficient-buffer error, which is the expected result of the probe.
        ' Any other outcome skips the entry pass.
        If Marshal.GetLastWin32Error() = 122 Then
            Dim cei As INTERNET_CACHE_ENTRY_INFOA
            Dim pEntry As IntPtr
            ' dwSize tracks the real capacity of pEntry, because each call overwrites dwEntrySize
            ' with the size it needed.
            Dim dwSize As Integer = dwEntrySize
            pEntry = Marshal.AllocHGlobal(dwEntrySize)
            hGroupEnum = FindFirstUrlCacheEntry(Nothing, pEntry, dwEntrySize)
            If Not hGroupEnum = IntPtr.Zero Then
                Dim bFound As Boolean
                Do
                    ' Copies the record out of the buffer before the next call reuses the same
                    ' memory.
                    cei = CType(Marshal.PtrToStructure(pEntry,
                    GetType(INTERNET_CACHE_ENTRY_INFOA)),
                    INTERNET_CACHE_ENTRY_INFOA)
                    ' Resets the in/out length to the buffer's full capacity. For example, after a
                    ' 400-byte entry in a 600-byte buffer, the next call must still be offered 600
                    ' bytes, not 400.
                    dwEntrySize = dwSize
                    DeleteUrlCacheEntry(cei.lpszSourceUrlName)
                    bFound = FindNextUrlCacheEntry(hGroupEnum, pEntry, dwEntrySize)
                    ' An entry larger than the buffer fails with 122 and reports its size. The
                    ' buffer is grown to that size and the read is retried once.
                    If Not bFound AndAlso Marshal.GetLastWin32Error() = 122 Then
                        dwSize = dwEntrySize
                        pEntry = Marshal.ReAllocHGlobal(pEntry, CType(dwSize, IntPtr))
                        bFound = FindNextUrlCacheEntry(hGroupEnum, pEntry, dwEntrySize)
                    End If
                Loop Until bFound = False
                FindCloseUrlCache(hGroupEnum)
            End If

            ' Frees the most recent block, since ReAllocHGlobal may have moved pEntry to a new
            ' address.
            Marshal.FreeHGlobal(pEntry)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The credentials may be empty; in that case the login form is not auto-filled and the user
    ''' signs in by hand.
    ''' </summary>
    Public Sub New(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String)
        InitializeComponent()
        msUserName = sUserName
        msPassword = sPassword

        Dim dwBufLen As Integer = 0
        Const Init_Trident As Integer = &H3
        Const INTERNET_OPTION_SUPPRESS_BEHAVIOR As Integer = 81

        ' Len of an Integer variable is 4, so the buffer holds one 32-bit value.
        dwBufLen = Len(dwBufLen)

        Dim lpBuffer As IntPtr = Marshal.AllocCoTaskMem(dwBufLen)
        ' InternetSetOption takes a pointer, so the value is written into unmanaged memory first.
        Marshal.WriteInt32(lpBuffer, Init_Trident)

        InternetSetOption(System.IntPtr.Zero, INTERNET_OPTION_SUPPRESS_BEHAVIOR, lpBuffer, dwBufLen)
        Marshal.FreeCoTaskMem(lpBuffer)

        ' The zero size keeps the page invisible while the automatic steps run. ShowBrowser and
        ' ShowBrowser2 undo this by stretching the browser.
        wbLogin = New WebBrowser()
        wbLogin.Height = 0
        wbLogin.Width = 0
        wbLogin.HorizontalAlignment = HorizontalAlignment.Left
        wbLogin.VerticalAlignment = VerticalAlignment.Top
        gLogin.Children.Add(wbLogin)

        ' First stage: the next completed load is expected to be the login page.
        AddHandler wbLogin.LoadCompleted, AddressOf wbLogin_LoadCompleted
        wbLogin.Navigate(sURL)
    End Sub

    ''' <summary>
    ''' Detaches the login stage, releases the page's COM document and the browser, and then calls
    ''' InternetSetOption again with option &amp;H2A and no buffer.
    ''' </summary>
    Private Sub FileSharingOAUTH2Logon_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_LoadCompleted

        gBody.Children.Remove(wbLogin)
        ' FinalReleaseComObject drops every runtime-callable-wrapper reference to the document
        ' before the browser is disposed.
        If wbLogin.Document IsNot Nothing Then
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(wbLogin.Document)
        End If
        wbLogin.Dispose()

        Dim dwBufLen As Integer = 0
        Const Restore_Trident As Integer = &H2A

        InternetSetOption(System.IntPtr.Zero, Restore_Trident, IntPtr.Zero, dwBufLen)

    End Sub

    ''' <summary>
    ''' Stage one: looks up the LoginEmail and LoginPassword inputs by id through late-bound
    ''' reflection on the COM document, fills them, and submits the element with id Login. A missing
    ''' element or an empty credential falls back to manual mode through ShowBrowser2.
    ''' </summary>
    Private Sub wbLogin_LoadCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        Dim bOK As Boolean = False
        If Me.wbLogin IsNot Nothing Then
            If wbLogin.Document Is Nothing Then
                ShowBrowser2()
                Return
            End If

            If wbLogin.Document Is Nothing Then
                ShowBrowser2()
                Return
            End If
            ' Pumps pending Windows messages before the document's elements are queried.
            System.Windows.Forms.Application.DoEvents()

            Dim oLoginName As Object = Nothing
            Dim oLoginPassword As Object = Nothing
            ' The nested Try blocks mean a failure in either GetType or InvokeMember leaves the
            ' element as Nothing instead of throwing.
            Try
                Dim oInternetExplorer As Type = wbLogin.Document.GetType()
                Try
                    oLoginName = oInternetExplorer.InvokeMember("getElementById", System.Reflection.BindingFlags.InvokeMethod, Nothing, wbLogin.Document, New Object() {"LoginEmail"})
                Catch
                End Try
            Catch
                oLoginName = Nothing
            End Try
            Try
                Dim oInternetExplorer As Type = wbLogin.Document.GetType()
                Try
                    oLoginPassword = oInternetExplorer.InvokeMember("getElementById", System.Reflection.BindingFlags.InvokeMethod, Nothing, wbLogin.Document, New Object() {"LoginPassword"})
                Catch
                End Try
            Catch
                oLoginPassword = Nothing
            End Try

            ' bOK becomes False if either element is missing or either credential is empty, and
            ' the password is filled only after the name succeeds. Setting value is late-bound, so
            ' a COM error there also lands in the Catch.
            Try
                bOK = True
                If oLoginName Is Nothing Then
                    bOK = False
                Else
                    If String.IsNullOrEmpty(msUserName) Then
                        bOK = False
                    Else
                        oLoginName.value = msUserName
                    End If
                End If
                If bOK = True Then
                    If oLoginPassword Is Nothing Then
                        bOK = False
                    Else
                        If String.IsNullOrEmpty(msPassword) Then
                            bOK = False
                        Else
                            oLoginPassword.value = msPassword
                        End If
                    End If
                End If
            Catch ex As Exception
                bOK = False
            End Try

            ' The element wrappers are released whether or not filling succeeded.
            If oLoginName IsNot Nothing Then
                Marshal.ReleaseComObject(oLoginName)
            End If
            If oLoginPassword IsNot Nothing Then
                Marshal.ReleaseComObject(oLoginPassword)
            End If

            ' Detached before submitting, so this stage does not run again for the pages that
            ' follow.
            RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_LoadCompleted

            If bOK = False Then
                ShowBrowser2()
                Return
            End If

            Dim oLoginBtn As Object = Nothing
            Try
                Dim oInternetExplorer As Type = wbLogin.Document.GetType()
                Try
                    oLoginBtn = oInternetExplorer.InvokeMember("getElementById", System.Reflection.BindingFlags.InvokeMethod, Nothing, wbLogin.Document, New Object() {"Login"})
                Catch
                End Try
            Catch
                oLoginBtn = Nothing
            End Try

            ' The next stage is attached before submit, so the load triggered by the submit goes
            ' to wbLogin_AuthenticationCompleted. If submit throws, that stage is detached again.
            If Not oLoginBtn Is Nothing Then
                AddHandler wbLogin.LoadCompleted, AddressOf wbLogin_AuthenticationCompleted
                Try
                    oLoginBtn.GetType().InvokeMember("submit", System.Reflection.BindingFlags.InvokeMethod, Nothing, oLoginBtn, New Object() {})
                Catch
                    RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_AuthenticationCompleted
                    ShowBrowser2()
                End Try

                Marshal.ReleaseComObject(oLoginBtn)
                Return
            End If

            ' No Login element was found, so the user must sign in manually.
            ShowBrowser2()
        End If
    End Sub

    ''' <summary>
    ''' Stage two, run on the page after login: attaches wbLogin_AllowCompleted for the next load,
    ''' then tries to trigger the consent page's allow action. It first tries a page script
    ''' function, then the document's InvokeScript, and finally an allow method on the document's
    ''' first form.
    ''' </summary>
    Private Sub wbLogin_AuthenticationCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_AuthenticationCompleted
        AddHandler wbLogin.LoadCompleted, AddressOf wbLogin_AllowCompleted

        Dim b As Boolean = True
        Try
            wbLogin.InvokeScript("allow")
        Catch
            b = False
        End Try
        If b = False Then
            b = True
            Try
                wbLogin.Document.InvokeScript("allow")
            Catch
                b = False
            End Try
            If b = False Then
                b = True
                Try
                    wbLogin.Document.invokescript("allow")
                Catch
                    b = False
                End Try
                If b = False Then
                    Dim oAllowBtn As Object = Nothing
                    Try
                        ' Takes the document's first form as the object expected to expose allow.
                        If Not wbLogin.Document Is Nothing Then
                            If Not wbLogin.Document.Forms Is Nothing Then
                                If wbLogin.Document.Forms.length > 0 Then
                                    oAllowBtn = wbLogin.Document.Forms.item(0)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                    If oAllowBtn Is Nothing Then
                        Try
                            If Not wbLogin.Document Is Nothing Then
                                If Not wbLogin.Document.forms Is Nothing Then
                                    If wbLogin.Document.forms.length > 0 Then
                                        oAllowBtn = wbLogin.Document.forms.item(0)
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    End If
                    ' If allow cannot be invoked, the browser is shown without the manual panel
                    ' and the final stage is detached. If no form was found, the manual panel is
                    ' shown as well.
                    If Not oAllowBtn Is Nothing Then
                        Try
                            oAllowBtn.allow()
                        Catch
                            Try
                                oAllowBtn.InvokeMember("allow")
                            Catch
                                ShowBrowser()
                                RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_AllowCompleted
                            End Try
                        End Try
                    Else
                        ShowBrowser2()
                        RemoveHandler wbLogin.LoadCompleted, AddressOf wbLogin_AllowCompleted
                    End If
                    Try
                        If Not oAllowBtn Is Nothing Then
                            Marshal.ReleaseComObject(oAllowBtn)
                        End If
                    Catch
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Final stage: takes the text after ?code= up to the next &amp; in the current address's
    ''' query. The query keeps its leading ?, so only a code that is the first parameter matches.
    ''' Example: ?code=ab12&amp;state=x gives index 0; Substring from 6 yields ab12&amp;state=x, and
    ''' the cut at &amp; leaves ab12.
    ''' </summary>
    Private Sub wbLogin_AllowCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        Dim sCode As String = String.Empty
        Try
            ' If Source is Nothing, reading Query throws, and the empty Catch leaves sCode empty.
            sCode = wbLogin.Source.Query
        Catch
        End Try
        If Not String.IsNullOrEmpty(sCode) Then
            If sCode.IndexOf("?code=") > -1 Then
                sCode = sCode.Substring(sCode.IndexOf("?code=") + 6)
            Else
                sCode = String.Empty
            End If
        End If
        If Not String.IsNullOrEmpty(sCode) Then
            If sCode.IndexOf("&") > -1 Then
                sCode = sCode.Substring(0, sCode.IndexOf("&"))
            End If
        End If
        ' A found code is stored and the window closes. Otherwise the browser is shown so the user
        ' can continue.
        If Not String.IsNullOrEmpty(sCode) Then
            msCode = sCode
            Me.Close()
        Else
            ShowBrowser()
        End If
    End Sub

    ''' <summary>
    ''' Stretches the browser to fill its cell and hides both progress panels, but does not show the
    ''' manual panel.
    ''' </summary>
    Private Sub ShowBrowser()
        wbLogin.Width = Double.NaN
        wbLogin.Height = Double.NaN
        wbLogin.HorizontalAlignment = HorizontalAlignment.Stretch
        wbLogin.VerticalAlignment = VerticalAlignment.Stretch

        gInProgress1.Visibility = Windows.Visibility.Collapsed
        gInProgress2.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Does the same as ShowBrowser and also shows gManual, so the user can sign in by hand and
    ''' press OK.
    ''' </summary>
    Private Sub ShowBrowser2()
        wbLogin.Width = Double.NaN
        wbLogin.Height = Double.NaN
        wbLogin.HorizontalAlignment = HorizontalAlignment.Stretch
        wbLogin.VerticalAlignment = VerticalAlignment.Stretch

        gInProgress1.Visibility = Windows.Visibility.Collapsed
        gInProgress2.Visibility = Windows.Visibility.Collapsed
        gManual.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Re-runs the final stage on whatever address the browser now shows, so a login finished by
    ''' hand can still yield the code.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        wbLogin_AllowCompleted(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Empty unless a code was extracted; callers should read it after the window has closed.
    ''' </summary>
    Public ReadOnly Property Code As String
        Get
            Return msCode
        End Get
    End Property

End Class
