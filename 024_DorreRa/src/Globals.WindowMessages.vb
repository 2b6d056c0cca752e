' Shared helpers on the partial Globals class that the main window and its tools call. They turn
' mapped-drive paths into UNC names, show negative amounts in parentheses, and start or bring
' forward the BelnoRen helper process. They also open the destroy and case-import dialogs, answer
' the Oyez client's field requests, and keep the launcher's registry list of databases. WndProc is
' a window-message hook: other processes send it messages that ask for a jump to a diary entry or
' document, and it stores the target and a timer on oMainWindow. Several settings are cached in
' Shared Integer fields, where 0 means not read yet, 1 means on, and 2 or 3 means off.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Xaml
Imports DevExpress.Xpf.Ribbon, DevExpress.Xpf.Docking, DevExpress.Xpf.NavBar
Imports System.Reflection
Imports Ionic.Zip
Imports KHLitera
Imports KHAzureFunctions
Imports KHFileShare
Imports System.Security.Cryptography
Imports System.IO
Imports DevExpress.Xpf.Scheduler
Imports KHWPFMatSearch
Imports DevExpress.Xpf.Charts
Imports System.Web
Imports KHDocTextHandler
Imports System.ComponentModel
Imports MsgReaderKH.Win32
Imports System.Net.Mail
Imports DevExpress.Printing.Core
Imports KHDestroyMatter

Partial Public Class Globals

#Region "GetUniversalName"

    ''' <summary>
    ''' Return code from WNetGetUniversalName that means the buffer was too small and the needed
    ''' size has been written to the size argument.
    ''' </summary>
    Private Const ERROR_MORE_DATA As Int32 = 234

    ''' <summary>
    ''' Returns the UNC form of a path on a network drive. For a path the API cannot map, it returns
    ''' the path unchanged if the file, the folder or the parent folder exists, and otherwise an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetUniversalName(sFilePath As String) As String

        Dim luniversalNameInfo As New UNIVERSAL_NAME_INFO()
        Dim dwNameSize As Integer = 0

        Dim lpBuffer As IntPtr = System.IntPtr.Zero
        Dim lpBufferAllocation As IntPtr = System.IntPtr.Zero
        Dim sUniversalName As String = String.Empty

        Try
            Dim noError As Integer
            ' first, find out the size of buffer requried (in bytes)
            ' files on remote disk drives have UNC names
            Dim sLocal As String = sFilePath
            ' Size probe: the size argument is 0, so a mapped network path returns ERROR_MORE_DATA
            ' and writes the needed byte count into dwNameSize. Level 1 asks for a
            ' UNIVERSAL_NAME_INFO block, which is a string pointer followed by the string.
            noError = WNetGetUniversalName(sLocal, 1, CType(System.IntPtr.Size, IntPtr), dwNameSize)
            ' Any other result, for example a local drive that has no UNC form, takes the
            ' existence-check fallback below.
            If (noError = ERROR_MORE_DATA) Then
                ' allocate memory for the buffer
                lpBuffer = Marshal.AllocCoTaskMem(dwNameSize)
                ' A copy of the start address is kept because lpBuffer is moved forward later.
                ' Without the copy, the Finally block would free the wrong address.
                lpBufferAllocation = lpBuffer
                ' now call again with the allocated memory pointer
                noError = WNetGetUniversalName(sLocal, 1, lpBuffer, dwNameSize)
                ' Parse the buffer (note, that the variable dwNameSize is never
                ' updated so you have to calculate the number of bytes used for the 
                ' UniversalNameInfo structure)
                If (noError = 0) Then
                    ' Skips the leading pointer field of UNIVERSAL_NAME_INFO so reading starts at
                    ' the string data stored after it.
                    lpBuffer = CType(System.IntPtr.Add(lpBuffer, System.IntPtr.Size), System.IntPtr)
                    ' Reads the rest of the buffer as UTF-16, at two bytes per character. Example:
                    ' on 64-bit with dwNameSize = 40, reading skips 8 bytes and takes (40 - 8) \ 2
                    ' = 16 characters.
                    sUniversalName = Marshal.PtrToStringUni(lpBuffer, (dwNameSize - System.IntPtr.Size) \ 2)
                    ' The read length covers the rest of the buffer, so the text can run past
                    ' the name's terminator. Everything from the first null character onward is
                    ' cut off.
                    If sUniversalName.IndexOf(ChrW(0)) > -1 Then
                        sUniversalName = sUniversalName.Substring(0, sUniversalName.IndexOf(ChrW(0)))
                    End If
                End If
            Else
                ' Fallback for paths the API does not map. The path is kept if it points at an
                ' existing file or folder, or at a new file inside an existing folder. Any
                ' exception from these checks is swallowed and leaves the result empty.
                Try
                    If System.IO.File.Exists(sFilePath) Then
                        sUniversalName = sFilePath
                    ElseIf System.IO.Directory.Exists(sFilePath) Then
                        sUniversalName = sFilePath
                    ElseIf System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sFilePath)) Then
                        sUniversalName = sFilePath
                    Else
                        sUniversalName = String.Empty
                    End If
                Catch
                End Try
            End If
        Catch ex As Exception
            ' Only exceptions with this particular HResult get the same existence fallback. Every
            ' other exception gives an empty string.
            If ex.HResult = -2147467259 Then
                Try
                    If System.IO.File.Exists(sFilePath) Then
                        sUniversalName = sFilePath
                    ElseIf System.IO.Directory.Exists(sFilePath) Then
                        sUniversalName = sFilePath
                    ElseIf System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sFilePath)) Then
                        sUniversalName = sFilePath
                    Else
                        sUniversalName = String.Empty
                    End If
                Catch
                End Try
            Else
                sUniversalName = String.Empty
            End If
        Finally
            ' cleanup the memeory allocated using API WNetGetUniversalName
            ' Because there is no destructor method called automatically
            If (lpBufferAllocation <> System.IntPtr.Zero) Then
                ' Frees the whole block from its original start address, whether or not the second
                ' call succeeded.
                Try
                    Marshal.FreeCoTaskMem(lpBufferAllocation)
                Catch
                End Try
            End If
        End Try
        ' Returns an empty string whenever neither the API nor the fallback produced a name.
        Return sUniversalName
    End Function

#End Region

#Region "123955"

    ''' <summary>
    ''' Puts a negative numeric string in parentheses and otherwise keeps the caller's text as it
    ''' is. Non-numeric, empty or Nothing input comes back unchanged; Nothing reaches the Catch
    ''' through the Length check.
    ''' </summary>
    Public Shared Function FormatFinancial(ByVal Value As String) As String
        Try
            Dim res As Decimal = 0

            ' The parsed value is not used for output. Only the sign matters, so thousands
            ' separators and decimal places stay as the caller typed them.
            If Decimal.TryParse(Value, res) And Value.Length > 0 Then
                If Convert.ToDecimal(Value) < 0 Then
                    ' Removes every minus sign in the text. Example: "-12.50" becomes "(12.50)",
                    ' while "12.50" is returned as it is.
                    Return "(" & Value.Replace("-", "") & ")"
                Else
                    Return Value
                End If
            Else
                Return Value
            End If
        Catch ex As Exception
            Return Value
        End Try
    End Function

    ''' <summary>
    ''' Decimal overload. It formats with the current culture's default ToString, so the decimal's
    ''' stored scale is kept. Example: -12.50D becomes "(12.50)".
    ''' </summary>
    Public Shared Function FormatFinancial(ByVal Value As Decimal) As String
        Try
            If Value < 0 Then
                Return "(" & Value.ToString.Replace("-", "") & ")"
            Else
                Return Value.ToString
            End If
        Catch ex As Exception
            Return Value
        End Try
    End Function

#End Region

#Region "105963, 104506"
    ''' <summary>
    ''' Re-entry guard: it is set while a start or activation is in progress so a second call does
    ''' nothing meanwhile.
    ''' </summary>
    Private Shared mbStartingDocAssist As Boolean

    ''' <summary>
    ''' Starts BelnoRen if no process with that name is running; otherwise it brings each running
    ''' instance forward. It does nothing when CanDoDocAssist is false.
    ''' </summary>
    Public Shared Sub StartDocAssist()
        Try
            If Not CanDoDocAssist Then Exit Sub
            If mbStartingDocAssist = False Then
                mbStartingDocAssist = True
                BusyOrNot.SetBusy()

                Dim sDoc As String = "BelnoRen.exe"
                Try
                    ' Looks for the executable next to this assembly, using that folder's UNC path
                    ' so a copy on a mapped drive still resolves.
                    sDoc = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly.Location)), "BelnoRen.exe")
                    ' When the file is not there, or the path lookup throws, the bare file name is
                    ' used, so Process.Start resolves it through the normal search rules.
                    If Not KHNetworkSecurity.NetworkSecurity.FileExists(sDoc) Then
                        sDoc = "BelnoRen.exe"
                    End If
                Catch
                End Try

                Dim DocAssistProcess As Process()
                Dim DocAssistProcessItem As Process
                ' Process names have no ".exe" suffix, so the name without an extension is matched
                ' here.
                DocAssistProcess = System.Diagnostics.Process.GetProcessesByName("BelnoRen")
                If DocAssistProcess.Length <= 0 Then
                    System.Diagnostics.Process.Start(sDoc)
                Else
                    ' Goes through all processes and compares names again, activating every
                    ' instance named BelnoRen.
                    DocAssistProcess = System.Diagnostics.Process.GetProcesses()

                    For Each DocAssistProcessItem In DocAssistProcess
                        If DocAssistProcessItem.ProcessName = "BelnoRen" Then
                            ' Activates by process id. The wait below blocks the caller until that
                            ' process is idle for input, unless it has exited.
                            AppActivate(DocAssistProcessItem.Id)
                            If Not DocAssistProcessItem.HasExited Then
                                DocAssistProcessItem.WaitForInputIdle()
                            End If
                        End If
                    Next
                End If
            End If
            ' Cleared on the normal path and also in the Catch, so an error cannot leave later
            ' calls blocked.
            mbStartingDocAssist = False
        Catch ex As Exception
            mbStartingDocAssist = False
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

#Region "Destroy Matter"

    ''' <summary>
    ''' Opens the destroy-matter window as a modal dialog for the current handler. It returns at
    ''' once without a window when CanDestroyMatter is false.
    ''' </summary>
    Public Shared Sub StartDestroyMatter()
        Try
            If Not CanDestroyMatter Then Exit Sub

            Dim loDtMatter As New DestroyMatterWindow
            loDtMatter.User = CurrentUser.msCurrentHandler
            loDtMatter.ShowDialog()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

#End Region

#Region "Case Import"

    ''' <summary>
    ''' Runs the case-import wizard modally. If the wizard reports a newly created matter, that
    ''' matter becomes current and the client/case menu entry is activated.
    ''' </summary>
    Public Shared Sub StartCaseImport()
        Dim sNewMatter As String = ""
        Dim loImporter As KHCaseImport.CaseImportWizard = Nothing

        Try
            loImporter = New KHCaseImport.CaseImportWizard

            loImporter.LoggedInUser = CurrentUser.msCurrentHandler
            Try
                ' LastMatterCreated is read only after the dialog closes. An empty value means
                ' nothing was imported and the follow-up below is skipped.
                loImporter.ShowDialog()
                sNewMatter = loImporter.LastMatterCreated
            Catch
                ' If the dialog itself throws, the wizard is disposed and the method leaves
                ' without logging and without changing the current matter.
                Try
                    loImporter.Dispose()
                Catch ex As Exception
                End Try
                loImporter = Nothing
                Exit Sub
            End Try

        Catch ex As Exception
            ' Construction or setup errors are logged after disposal. sNewMatter is still empty,
            ' so no matter is selected afterwards.
            Try
                If loImporter IsNot Nothing Then loImporter.Dispose()
            Catch
            End Try
            loImporter = Nothing
            Application.LogHandledError(ex)
        End Try

        Try
            ' Normal-path disposal; the wizard is always released before the main window is
            ' updated.
            If loImporter IsNot Nothing Then loImporter.Dispose()
        Catch
        End Try
        loImporter = Nothing

        'We have just imported a new Matter, so make it the Current Matter and highlight the
        ' Matter, Client and Custom Form links in the bottom menu.

        If Not String.IsNullOrEmpty(sNewMatter) Then
            ' The new matter is loaded first so the bottom menu entry activated next refers to it.
            SetCurrentMatterAndFormFields(sNewMatter)
            oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")

        End If
    End Sub

#End Region

#Region "Netdocgen-oyez.dll WindowsFormsHost hack"

#Region "Vars and Enums"

#End Region

#Region "Oyez Field Get Handler"

    ''' <summary>
    ''' Handler for the OyezClient GetField event: it returns the value for a field name on a given
    ''' page through the ByRef sValue.
    ''' </summary>
    Private Shared Sub moOyez_GetField(ByVal sFieldName As String, ByVal nPageNumber As Integer, ByRef sValue As String) Handles OyezClient.GetField
        ' The loop does not stop at the first hit, so with duplicate name/page pairs the last
        ' match wins. With no match, sValue keeps what the caller passed in.
        For Each ofield In moOyezFields
            If ofield.sOyezFieldName = sFieldName _
            AndAlso ofield.nOyezPageNumber = nPageNumber Then
                sValue = ofield.oOyezParseItem.sValue
            End If
        Next
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Returns the first three characters of the extension, upper-cased, or "" when there are fewer
    ''' than three.
    ''' </summary>
    Public Shared Function Get3CharFileType(ByVal sPath As String) As String
        Try
            ' GetExtension includes the dot, so reading starts at index 1. Example: "a.docx" gives
            ' "DOC". "a.7z" and a path with no extension make Substring throw, and "" is returned.
            Return Path.GetExtension(sPath).Substring(1, 3).ToUpper

        Catch : End Try
        Return ""
    End Function

#Region "retrieve revenue clients"
    ''' <summary>
    ''' Cached list of revenue client codes, filled by GetRevenueClientCode. It stays Nothing until
    ''' that call succeeds.
    ''' </summary>
    Private Shared RevenueClient As DataTable
    Public Shared Sub GetRevenueClientCode()
        Try
            ' The stored procedure runs with no parameters. A failure is swallowed and leaves the
            ' previous table, or Nothing, in place.
            RevenueClient = DBCode.moKHD.FillDataTableWithoutTransaction("ky_NETGetRevenueClientCode")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when the current matter's client code appears in the cached revenue table. It gives
    ''' False if the table was never loaded, has no rows, or any lookup step throws.
    ''' </summary>
    Public Shared Function IsRevenueClient() As Boolean
        Dim revenueClientFlag = False
        Try
            If RevenueClient IsNot Nothing Then
                If RevenueClient.Rows.Count > 0 Then
                    ' Single quotes are doubled for the DataTable filter syntax. Example: O'Neil
                    ' becomes ClientCode='O''Neil'.
                    Dim strExpression = "ClientCode='" & Replace(oMainWindow.moCurrentMatter.ClientCode, "'", "''") & "'"
                    Dim selectedRows As DataRow() = RevenueClient.[Select](strExpression)
                    If selectedRows.Count() > 0 Then
                        revenueClientFlag = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return revenueClientFlag
    End Function
#End Region

    ''' <summary>
    ''' Marks the database this session is connected to as the only default entry in the launcher's
    ''' registry list, adding an entry for it if none exists.
    ''' </summary>
    Public Shared Sub SetDefaultLauncherDatabase()
        Dim loKey = RegCode.GetLauncherRegistryKey()
        ' The list is stored as XML text. A missing value starts from an empty <Databases/> root.
        Dim sDatabaseListString As String = CStr(loKey.GetValue("DatabaseList", "<Databases/>"))
        Dim sNewDatabaseName As String
        Dim sKHDServer = DBCode.moKHD.EvlavelServer
        Dim sKHDData = DBCode.moKHD.EvlavelDatabase

        ' The display name for a new entry comes from NewDatabaseName. A missing or blank value
        ' falls back to the database name.
        sNewDatabaseName = CStr(loKey.GetValue("NewDatabaseName", sKHDData))
        If String.IsNullOrEmpty(sNewDatabaseName.Trim) Then sNewDatabaseName = sKHDData

        Dim loXMl As New System.Xml.XmlDocument
        Try
            ' Invalid XML is ignored here. The document then has no content, which the next check
            ' replaces with an empty root.
            loXMl.LoadXml(sDatabaseListString)
        Catch
        End Try
        If String.IsNullOrEmpty(loXMl.OuterXml) Then
            loXMl.LoadXml("<Databases/>")
        End If

        Dim loAttrib As System.Xml.XmlAttribute
        Dim loEle As System.Xml.XmlElement

        ' Every current default is cleared first, so after the save only the matching or added
        ' entry carries default="True".
        For Each loEle In loXMl.SelectNodes("Databases/database[@default=""True""]")
            loAttrib = loEle.Attributes.GetNamedItem("default")
            loAttrib.Value = "False"
        Next

        'Now get the data for our current Server and Database
        loEle = DirectCast(loXMl.SelectSingleNode("Databases/database[@server=""" & sKHDServer & """][@database=""" & sKHDData & """]"), System.Xml.XmlElement)

        'Add a new element if needed
        If loEle Is Nothing Then
            'Data not found, add it!
            loEle = loXMl.CreateElement("database")
            ' New entry result, for example: <database server="S" database="D" displayname="D"
            ' default="True"/>.
            loXMl.SelectSingleNode("Databases").AppendChild(loEle)

            'Add Server attribute
            loAttrib = loXMl.CreateAttribute("server")
            loAttrib.Value = sKHDServer
            loEle.Attributes.SetNamedItem(loAttrib)

            'Add Database attribute
            loAttrib = loXMl.CreateAttribute("database")
            loAttrib.Value = sKHDData
            loEle.Attributes.SetNamedItem(loAttrib)

            'Add Display Name attribute
            loAttrib = loXMl.CreateAttribute("displayname")
            loAttrib.Value = sNewDatabaseName
            loEle.Attributes.SetNamedItem(loAttrib)

            'Add Default attribute
            loAttrib = loXMl.CreateAttribute("default")
            loAttrib.Value = "True"
            loEle.Attributes.SetNamedItem(loAttrib)
        Else
            'Make sure we don't flip the default back to false
            loAttrib = DirectCast(loEle.Attributes.GetNamedItem("default"), System.Xml.XmlAttribute)
            loAttrib.Value = "True"
        End If

        'save!!
        loKey.SetValue("DatabaseList", loXMl.OuterXml)
    End Sub

    ''' <summary>
    ''' Message hook with the WPF HwndSource hook signature. It always returns IntPtr.Zero and tells
    ''' WPF whether the message was consumed through bHandled.
    ''' </summary>
    Public Shared Function WndProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef bHandled As Boolean) As IntPtr
        ' An earlier hook has already consumed this message, so it is left alone.
        If bHandled Then
            Return IntPtr.Zero
        End If

        ' Only these three private message numbers are acted on; all other messages fall through
        ' as unhandled.
        If msg = 4097 Then
            'Sent by a form that wants to bring focus to Netdocs and then go to a specific Diary entry
            'wParam is handed as the Diary ID. There is not Document type information at all
            'lParam is unused

            If oMainWindow.WindowState = Windows.WindowState.Minimized Then oMainWindow.WindowState = Windows.WindowState.Normal

            ' Navigation needs a logged-in handler. With no handler, the message is restored but
            ' otherwise ignored.
            If CurrentUser.msCurrentHandler <> "" Then
                Dim apps As New List(Of Windows.Window)
                If Windows.Application.Current IsNot Nothing _
                    Then
                    ' Collects visible windows, plus the main window even when it is hidden, as
                    ' candidates that could block navigation.
                    For Each w As Windows.Window In Windows.Application.Current.Windows
                        If w.Visibility = Windows.Visibility.Visible Then
                            apps.Add(w)
                        Else
                            If w Is oMainWindow Then
                                apps.Add(w)
                            Else
                                If w.Name = "MainWindow" Then
                                End If
                            End If
                        End If
                    Next
                End If

                'Now we have all open windows, remove the ones that own other windows!
                Dim i As Integer = 0
                ' Drops every window that owns another listed window, leaving the innermost window
                ' of each owner chain. Example: main window owning a visible dialog D gives [D].
                Do While i < apps.Count
                    Dim w As System.Windows.Window = apps(i)
                    Dim bMadeChanges As Boolean = False

                    'Find windows owned by this one
                    For Each ow As System.Windows.Window In apps
                        ' The loop does not exit early; one owned window is enough for removal.
                        ' The index only advances when nothing is removed, so the next item is not
                        ' skipped.
                        If ow.Owner Is w Then
                            'Found it!
                            bMadeChanges = True
                        End If
                    Next

                    If bMadeChanges Then
                        apps.RemoveAt(i)
                    Else
                        i += 1
                    End If
                Loop

                'finally, just keep the main window
                i = 0
                ' Keeps only windows named "MainWindow". In the example above D is removed,
                ' leaving an empty list.
                Do While i < apps.Count
                    Dim w As System.Windows.Window = apps(i)
                    If w.Name <> "MainWindow" Then
                        'Not the main window, so remove it!
                        apps.RemoveAt(i)
                    Else
                        i += 1
                    End If
                Loop

                ' With an empty list, no message is shown and the code goes on to start the diary
                ' navigation timer below.
                If apps.Count = 0 Then
                    'No Main window! Got a message box?
                ElseIf apps.Count = 1 Then
                    'Just one window, so make sure it's the main window
                    If apps.Item(0) IsNot oMainWindow Then
                        'Not the main window, display a message, bring em back
                        Dim msgbuttons As New List(Of String)
                        msgbuttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                        Dim nResult As Integer = ShowMessage(apps.Item(0), ResCode.GetResourceString("CannotNavigateToDiary"), ResCode.GetResourceString("CannotNavigateHeader"), MessageDialog.IconType.Information, msgbuttons, Nothing, 1)
                        ' The refusal is reported as handled, so later hooks do not act on it.
                        bHandled = True
                        Return IntPtr.Zero
                    End If
                Else
                    'Multiple windows! Either the main one plus a few KeyAssist thingies or worse some kind of modals open
                    'Display a message, bring
                    Dim msgbuttons As New List(Of String)
                    msgbuttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    Dim nResult As Integer = ShowMessage(apps.Item(0), ResCode.GetResourceString("CannotNavigateToDiary"), ResCode.GetResourceString("CannotNavigateHeader"), MessageDialog.IconType.Information, msgbuttons, Nothing, 1)
                    bHandled = True
                    Return IntPtr.Zero
                End If

                ' Any pending go-to-case timer is stopped and dropped first, so only one
                ' navigation request is waiting at a time.
                If oMainWindow.dtGoToCase IsNot Nothing Then
                    oMainWindow.dtGoToCase.Stop()
                    oMainWindow.dtGoToCase.Enabled = False
                    oMainWindow.dtGoToCase = Nothing
                End If
                'Save the Doc info and start the timer!
                oMainWindow.mnGoToDiaryID = CInt(wParam)
                ' Track reference 0 marks this as a diary-only request, unlike message 4098, which
                ' also stores a document reference.
                oMainWindow.mnGoToTrackReference = 0
                ' A new 500 ms WinForms timer is stored on the main window along with the diary ID
                ' set just above.
                oMainWindow.dtGoToCase = New System.Windows.Forms.Timer
                oMainWindow.dtGoToCase.Interval = 500
                oMainWindow.dtGoToCase.Enabled = True

                ' Bypasses the load screen's timers so the navigation is not held up behind them.
                DorreRa.LoadScreen.BypassLoadTimers()
            End If
        ElseIf msg = 4098 Then
            'Sent by a form that wants to bring focus to Netdocs and then launch a specific InSight document viewer
            'wParam is the DocumentListItem track reference
            'lParam is unused

            If oMainWindow.WindowState = Windows.WindowState.Minimized Then oMainWindow.WindowState = Windows.WindowState.Normal
            ' Message 4098 resolves the document before any window checks. An unknown track
            ' reference ends handling at once.
            Dim oInSightDoc As DocumentListItem = Nothing
            Dim nTaskID As Integer
            Dim nTrackRef As Integer = CInt(wParam)

            'First use the track reference to get a document item, by getting a list of documents of one!
            Try
                oInSightDoc = DocumentListItem.GetDocument(nTrackRef)
            Catch
            End Try
            If oInSightDoc Is Nothing Then
                bHandled = True
                Return IntPtr.Zero
            End If
            ' Only the document's ActionID is kept. It is stored below as the diary ID next to the
            ' track reference.
            nTaskID = oInSightDoc.ActionID
            oInSightDoc = Nothing

            If CurrentUser.msCurrentHandler <> "" Then
                Dim apps As New List(Of Windows.Window)
                Try
                    If Windows.Application.Current IsNot Nothing _
                        AndAlso Windows.Application.Current.Windows IsNot Nothing Then
                        ' Unlike message 4097, only visible windows are collected here, so a
                        ' hidden main window is not a candidate.
                        For Each w As Windows.Window In Windows.Application.Current.Windows
                            If w.Visibility = Windows.Visibility.Visible Then
                                apps.Add(w)
                            End If
                        Next
                    End If

                    'Now we have all open windows, remove the ones that own other windows
                    Dim i As Integer = 0
                    Do While i < apps.Count
                        Dim w As System.Windows.Window = apps(i)
                        Dim bMadeChanges As Boolean = False

                        'Find windows owned by this one
                        For Each ow As System.Windows.Window In apps
                            If ow.Owner Is w Then
                                'Found it!
                                bMadeChanges = True
                            End If
                        Next

                        If bMadeChanges Then
                            apps.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Loop

                    'finally, just keep the main window
                    i = 0
                    Do While i < apps.Count
                        Dim w As System.Windows.Window = apps(i)
                        If w.Name <> "MainWindow" Then
                            'Not the main window, so remove it!
                            apps.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Loop

                Catch ex As Exception
                    'Got a messege box?
                    Dim msgbuttons As New List(Of String)
                    msgbuttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    ' If window filtering throws, the refusal message is shown owned by the first
                    ' collected window and the message is marked handled.
                    Dim nResult As Integer = ShowMessage(apps.Item(0), ResCode.GetResourceString("CannotNavigateToDiary"), ResCode.GetResourceString("CannotNavigateHeader"), MessageDialog.IconType.Information, msgbuttons, Nothing, 1)
                    bHandled = True
                    Return IntPtr.Zero
                End Try

                ' Here an empty list refuses navigation silently, where message 4097 goes on to
                ' navigate.
                If apps.Count = 0 Then
                    'No Main window! Got a message box?
                    bHandled = True
                    Return IntPtr.Zero
                ElseIf apps.Count = 1 Then
                    'Just one window, so make sure it's the main window
                    Try
                        If apps.Item(0) IsNot oMainWindow Then
                            'Not the main window, display a message, bring em back
                            Dim msgbuttons As New List(Of String)
                            msgbuttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                            Dim nResult As Integer = ShowMessage(apps.Item(0), ResCode.GetResourceString("CannotNavigateToDiary"), ResCode.GetResourceString("CannotNavigateHeader"), MessageDialog.IconType.Information, msgbuttons, Nothing, 1)
                            bHandled = True
                            Return IntPtr.Zero
                        End If
                    Catch
                        bHandled = True
                        Return IntPtr.Zero
                    End Try
                Else
                    'Multiple windows! Either the main one plus a few KeyAssist thingies or worse some kind of modals open
                    'Display a message, bring
                    Try
                        Dim msgbuttons As New List(Of String)
                        msgbuttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                        Dim nResult As Integer = ShowMessage(apps.Item(0), ResCode.GetResourceString("CannotNavigateToDiary"), ResCode.GetResourceString("CannotNavigateHeader"), MessageDialog.IconType.Information, msgbuttons, Nothing, 1)
                        bHandled = True
                        Return IntPtr.Zero
                    Catch
                        bHandled = True
                        Return IntPtr.Zero
                    End Try
                End If

                ' Marked handled without navigating when there is no main window to store the
                ' request on.
                If oMainWindow Is Nothing Then
                    bHandled = True
                    Return IntPtr.Zero
                End If

                Try
                    ' A pending document timer is stopped and cleared so the new request replaces
                    ' it.
                    If oMainWindow.dtGoToDoc IsNot Nothing Then
                        oMainWindow.dtGoToDoc.Stop()
                        oMainWindow.dtGoToDoc.Enabled = False
                        oMainWindow.dtGoToDoc = Nothing
                    End If
                Catch
                    bHandled = True
                    Return IntPtr.Zero
                End Try

                Try
                    'Save the Doc info and start the timer!
                    oMainWindow.mnGoToDiaryID = nTaskID
                    ' Both IDs are stored so the timer's handling can find the task and the
                    ' document.
                    oMainWindow.mnGoToTrackReference = nTrackRef
                    oMainWindow.dtGoToDoc = New System.Windows.Forms.Timer
                    oMainWindow.dtGoToDoc.Interval = 500
                    oMainWindow.dtGoToDoc.Enabled = True

                    DorreRa.LoadScreen.BypassLoadTimers()

                    ' Minimizing and then restoring with Topmost set brings the main window in
                    ' front of other applications' windows.
                    oMainWindow.WindowState = Windows.WindowState.Minimized
                    oMainWindow.Topmost = True
                    oMainWindow.WindowState = Windows.WindowState.Normal

                Catch
                    bHandled = True
                    Return IntPtr.Zero
                End Try
            End If

        ElseIf msg = 4099 Then
            'Sent by DocAssist when it needs a KeyAssist window to paste in the current contents of it's clipboard
            'This works even if THIS is a netdocs backup! 
            'I don't seem to need wParam
            'lParam is unused

            If Windows.Application.Current IsNot Nothing _
                       AndAlso Windows.Application.Current.Windows IsNot Nothing Then
                ' Only the window the user worked in last pastes (Document Assist is the active one now).
                For Each w As Windows.Window In Windows.Application.Current.Windows
                    ' Message 4099 pastes only into a DocAssistHost that is also the last active
                    ' database window. Other windows are skipped.
                    Dim app As DocAssistHost = Nothing
                    Try
                        app = TryCast(w, DocAssistHost)
                    Catch ex As Exception
                    End Try
                    If app IsNot Nothing AndAlso w Is DatabaseWindow.moLastActiveWindow Then
                        app.PasteDocAssistCode()
                    End If

                Next
            End If

        End If


        ' Reached after a successful navigation setup, a paste, or an unrecognised message. These
        ' are all reported as unhandled, so other hooks still see them.
        bHandled = False
        Return IntPtr.Zero
    End Function

#Region "114129"

    ''' <summary>
    ''' Cache for the setting: 0 means not read yet, 1 means "Y", and 2 means anything else.
    ''' </summary>
    Private Shared mnUseLogRegisteredPost As Integer
    Public Shared Property UseLogRegisteredPost() As Boolean
        Get
            ' The configuration store is read only on first access. Later reads use the cached
            ' value.
            If mnUseLogRegisteredPost = 0 Then
                If KHCommonControls.SharedProc.GetConfigurationSetting("UseLogRegisteredPost") = "Y" Then
                    mnUseLogRegisteredPost = 1
                Else
                    mnUseLogRegisteredPost = 2
                End If
            End If

            If mnUseLogRegisteredPost = 2 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes "Y" or "N" to configuration and updates the cache, so the getter
            ' does not read the store again.
            If value Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseLogRegisteredPost", "Y")
                mnUseLogRegisteredPost = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseLogRegisteredPost", "N")
                mnUseLogRegisteredPost = 2
            End If
        End Set
    End Property

#End Region

#Region "90736/206319"
    ''' <summary>
    ''' Cache for the generator mode: 0 not read, 1 "Y", 2 "U" (user chooses), 3 anything else. The
    ''' user-preference cache uses 0 not read, 1 True, 2 False.
    ''' </summary>
    Private Shared mnUseDotNetDocumentGenerator As Integer
    Private Shared mnUseDotNetDocumentGeneratorUserPreference As Integer

    ''' <summary>
    ''' Mode 1 forces the generator on and mode 3 forces it off. Mode 2 defers to the current
    ''' handler's saved preference.
    ''' </summary>
    Public Shared ReadOnly Property DotNetDocumentGeneratorActive As Boolean
        Get
            Select Case UseDotNetDocumentGenerator
                Case 1
                    Return True
                Case 3
                    Return False
                Case Else
                    Return UseDotNetDocumentGeneratorUserPreference
            End Select
        End Get
    End Property

    Public Shared Property UseDotNetDocumentGenerator() As Integer
        Get
            ' Reads configuration once. Any value other than "Y" or "U", including a missing one,
            ' becomes mode 3.
            If mnUseDotNetDocumentGenerator = 0 Then
                Dim sconfig As String
                sconfig = KHCommonControls.SharedProc.GetConfigurationSetting("UseDotNetDocumentGenerator")
                If sconfig = "Y" Then
                    mnUseDotNetDocumentGenerator = 1
                ElseIf sconfig = "U" Then
                    mnUseDotNetDocumentGenerator = 2
                Else
                    mnUseDotNetDocumentGenerator = 3
                End If
            End If

            Return mnUseDotNetDocumentGenerator
        End Get
        Set(ByVal Value As Integer)
            ' Any value outside 1 and 2 is saved as "N" and cached as 3.
            If Value = 1 Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetDocumentGenerator", "Y")
                mnUseDotNetDocumentGenerator = 1
            ElseIf Value = 2 Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetDocumentGenerator", "U")
                mnUseDotNetDocumentGenerator = 2
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetDocumentGenerator", "N")
                mnUseDotNetDocumentGenerator = 3
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-handler preference kept in the user settings table. Only the stored text "True" counts
    ''' as on.
    ''' </summary>
    Public Shared Property UseDotNetDocumentGeneratorUserPreference() As Boolean
        Get
            If mnUseDotNetDocumentGeneratorUserPreference = 0 Then
                ' The cache is set to off before the query. If the query throws, later reads
                ' return False without querying again.
                mnUseDotNetDocumentGeneratorUserPreference = 2
                Dim loTable As DataTable
                Dim paramLogin As OleDb.OleDbParameter()
                paramLogin = New OleDb.OleDbParameter() { _
                    New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
                    New OleDb.OleDbParameter("@key", "UseDotNetDocumentGeneratorUserPreference")}
                ' The GetUserSettings statement is given the handler and key. The first column of
                ' the first row holds the value, and no row means off.
                loTable = DBCode.moKHD.FillDataTableWithoutTransaction( _
                    ResCode.GetSQLStatement("GetUserSettings"), paramLogin)

                If loTable.Rows.Count > 0 Then
                    If loTable.Rows(0)(0) = "True" Then
                        mnUseDotNetDocumentGeneratorUserPreference = 1
                    Else
                        mnUseDotNetDocumentGeneratorUserPreference = 2
                    End If
                End If
            End If

            If mnUseDotNetDocumentGeneratorUserPreference = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes the preference through the SetUserSettings procedure and updates the cache to
            ' match, so the next read skips the database.
            If Value Then
                DBCode.ExecuteNonQueryStayConnected( _
                    "SetUserSettings", CurrentUser.msCurrentHandler, "UseDotNetDocumentGeneratorUserPreference", "True")
                mnUseDotNetDocumentGeneratorUserPreference = 1
            Else
                DBCode.ExecuteNonQueryStayConnected( _
                    "SetUserSettings", CurrentUser.msCurrentHandler, "UseDotNetDocumentGeneratorUserPreference", "False")
                mnUseDotNetDocumentGeneratorUserPreference = 2
            End If
        End Set
    End Property

    Private Shared mnCanPickClassicBriefGen As Integer
    ''' <summary>
    ''' Per-handler flag with the same caching as the preference above: 0 not read, 1 True, 2 False.
    ''' The cache is set to off before the query, and only the stored text "True" turns it on.
    ''' </summary>
    Public Shared Property CanPickClassicBriefGen() As Boolean
        Get
            If mnCanPickClassicBriefGen = 0 Then
                mnCanPickClassicBriefGen = 2
                Dim loTable As DataTable
                Dim paramLogin As OleDb.OleDbParameter()
                paramLogin = New OleDb.OleDbParameter() { _
                    New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
                    New OleDb.OleDbParameter("@key", "CanPickClassicBriefGen")}
                loTable = DBCode.moKHD.FillDataTableWithoutTransaction( _
                    ResCode.GetSQLStatement("GetUserSettings"), paramLogin)

                If loTable.Rows.Count > 0 Then
                    If loTable.Rows(0)(0) = "True" Then
                        mnCanPickClassicBriefGen = 1
                    Else
                        mnCanPickClassicBriefGen = 2
                    End If
                End If
            End If

            If mnCanPickClassicBriefGen = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                DBCode.ExecuteNonQueryStayConnected( _
                    "SetUserSettings", CurrentUser.msCurrentHandler, "CanPickClassicBriefGen", "True")
                mnCanPickClassicBriefGen = 1
            Else
                DBCode.ExecuteNonQueryStayConnected( _
                    "SetUserSettings", CurrentUser.msCurrentHandler, "CanPickClassicBriefGen", "False")
                mnCanPickClassicBriefGen = 2
            End If
        End Set
    End Property
#End Region

#Region "155305 New Billing 20131025"

    ''' <summary>
    ''' Uses the same rule as DotNetDocumentGeneratorActive: mode 1 is on, mode 3 is off, and any
    ''' other mode uses the handler's billing preference.
    ''' </summary>
    Public Shared ReadOnly Property DotNetSAM4BillingActive As Boolean
        Get
            Select Case UseDotNetSAM4Billing
                Case 1
                    Return True
                Case 3
                    Return False
                Case Else
                    Return UseDotNetSAM4BillingUserPreference
            End Select
        End Get
    End Property


#End Region

End Class
