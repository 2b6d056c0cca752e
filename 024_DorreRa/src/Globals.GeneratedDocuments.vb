' Turns generated documents into document items for the shared document processor, and maps
' drive-letter paths to UNC paths. LaunchGeneratedDocuments keeps each generated document whose
' file NetworkSecurity reports present, copies its details into an NSDocItem, and hands the
' collection to a DocumentProcessor held in a shared field and created on first use. DocGenExists
' and DocGenMissing let callers check for a document generator and warn when none is found, and
' DocGenExists builds its executable path through GetUNCPath. GetUNCPath tries a shared per-drive
' cache, then the database call KY_NETGetUNCAliasPath, then the Windows connection for a network
' drive, and adds what it finds to the cache. IsFolderSpecial reports whether an existing folder
' equals one of the system special folders.
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports KHNetworkSecurity
Imports KHNetworkSecurity.NetworkSecurity
Imports KHSkins.KHSkin

Partial Public Class Globals

    ''' <summary>
    ''' Cache for GetUNCPath, keyed by the lowercased drive root such as "h:\" and holding the UNC
    ''' prefix ending in a backslash, such as "\\srv\share\". It must hold a dictionary before
    ''' GetUNCPath is called on a drive-letter path, and the code here only ever adds entries to it.
    ''' </summary>
    Private Shared moUNCDrives As Dictionary(Of String, String)

    ''' <summary>
    ''' Created by the first LaunchGeneratedDocuments call and reused by every later call, so its
    ''' owner window and temp folder come from that first call.
    ''' </summary>
    Private Shared moDocumentProcessor As DocumentProcessor

#Region "DOC GEN"

    ''' <summary>
    ''' Builds one NSDocItem per generated document whose file is found, then passes the whole
    ''' collection to the shared processor to open. Documents that fail the existence check or throw
    ''' while being read are skipped without any message, so the processor may receive fewer items
    ''' than oList holds, or none.
    ''' </summary>
    Public Shared Sub LaunchGeneratedDocuments(ByVal oList As List(Of TelleVia.DocumentToGenerate), ByVal oOwnerWindow As Object)
        Dim oColl As List(Of NSDocItem) = Nothing
        oColl = New List(Of NSDocItem)()
        For Each oDoc As TelleVia.DocumentToGenerate In oList
            Dim bOK As Boolean = False
            Dim oTaskObj As Object = Nothing
            Try
                ' A document is taken only when NetworkSecurity.FileExists reports its generated
                ' track reference present at the target UNC; any exception here or in the lookup
                ' below lands in the empty Catch and skips this document.
                bOK = NetworkSecurity.FileExists(oDoc.GeneratedTrackReference, 1, oDoc.TargetUNC)
                If bOK = True Then
                    Dim oItem As DocumentListItem = Nothing
                    ' The document list entry is fetched by the same track reference, and its ID,
                    ' path, file type, name and matter code are copied onto the new item; a
                    ' Nothing result makes the next lines throw, which also skips the document.
                    oItem = DocumentListItem.GetDocument(oDoc.GeneratedTrackReference)
                    Dim oDocItem As New NSDocItem
                    oDocItem.IMDocID = oItem.RowIMDocID
                    oDocItem.FilePath = oItem.FilePath
                    oDocItem.Type = oItem.RowFileType
                    oDocItem.DocumentName = oItem.DocumentName
                    oDocItem.TrackReference = oDoc.GeneratedTrackReference
                    oDocItem.MatterCode = oItem.MatterCode
                    ' Every item is built as version 1, whatever version the document list entry
                    ' carries.
                    oDocItem.Version = 1
                    oColl.Add(oDocItem)
                End If
                bOK = False
            Catch ex As Exception

            End Try

            If bOK = True Then
                'launch the doc to the doc gen action
                Try
                    LaunchDocument(oDoc.TargetUNC, oMainWindow.moCurrentMatter.MatterCode, CType(oOwnerWindow, Window), True, True)
                Catch

                End Try

                'Launch macro and save document
                If oTaskObj IsNot Nothing Then
                    Dim sMacro As String = String.Empty
                    Dim bSuccess As Boolean = False
                    Dim oWordApplication As Microsoft.Office.Interop.Word.Window = Nothing
                    oWordApplication = TryCast(oTaskObj, Microsoft.Office.Interop.Word.Window)
                    Dim oExcelApplication As Microsoft.Office.Interop.Excel.Window = Nothing
                    oExcelApplication = TryCast(oTaskObj, Microsoft.Office.Interop.Excel.Window)

                    If oDoc.Fields IsNot Nothing Then
                        For Each oMacro As XmlNode In oList(0).Fields.SelectNodes("Fields/Field[contains(@id, ""sys:playmacro"")]")
                            sMacro = CType(DirectCast(oMacro, Xml.XmlElement).Attributes.GetNamedItem("id"), XmlAttribute).Value

                            'cleanse the macro
                            sMacro = sMacro.Replace("'", "")
                            sMacro = sMacro.Replace("""", "")
                            sMacro = sMacro.Replace("‘", "")
                            sMacro = sMacro.Replace("’", "")
                            sMacro = sMacro.Replace("“", "")
                            sMacro = sMacro.Replace("”", "")

                            If sMacro.IndexOf("(") > -1 Then
                                sMacro = sMacro.Substring(sMacro.IndexOf("(") + 1)
                            End If

                            If sMacro.IndexOf(")") > -1 Then
                                sMacro = sMacro.Substring(0, sMacro.IndexOf(")"))
                            End If

                            If oWordApplication IsNot Nothing Then
                                Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
                                Try
                                    oDocument = oWordApplication.Document
                                Catch
                                End Try
                                If oDocument IsNot Nothing Then
                                    Dim oApp As Microsoft.Office.Interop.Word.Application = Nothing
                                    Try
                                        Try
                                            oApp = oWordApplication.Application
                                        Catch
                                        End Try
                                        If oApp IsNot Nothing Then
                                            With oApp
                                                .Run(sMacro)
                                            End With
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                                            Catch
                                            End Try
                                            oApp = Nothing
                                        End If
                                        bSuccess = True
                                    Catch ex As Exception
                                        If oApp IsNot Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                                            Catch
                                            End Try
                                            oApp = Nothing
                                        End If

                                        Dim aButtons As New List(Of String) From {
                                            GetResourceString("OkButton")
                                        }
                                        ShowMessage(CType(oOwnerWindow, Window), ResCode.GetResourceString("MacroProblem", {sMacro, ex.Message}), ResCode.GetResourceString("MacroProblemHeader"), MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
                                    End Try

                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                                    Catch
                                    End Try
                                    oDocument = Nothing
                                End If
                            End If

                            If oExcelApplication IsNot Nothing Then
                                Dim oSheet As Object = Nothing
                                Try
                                    oSheet = oExcelApplication.ActiveSheet
                                Catch
                                End Try
                                If oSheet IsNot Nothing Then
                                    Dim oApp As Microsoft.Office.Interop.Excel.Application = Nothing
                                    Try
                                        Try
                                            oApp = oExcelApplication.Application
                                        Catch
                                        End Try
                                        If oApp IsNot Nothing Then
                                            With oApp
                                                .Run(sMacro)
                                            End With
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                                            Catch
                                            End Try
                                            oApp = Nothing
                                        End If
                                        bSuccess = True
                                    Catch ex As Exception
                                        If oApp IsNot Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                                            Catch
                                            End Try
                                            oApp = Nothing
                                        End If

                                        Dim aButtons As New List(Of String) From {
                                            GetResourceString("OkButton")
                                        }
                                        ShowMessage(CType(oOwnerWindow, Window), ResCode.GetResourceString("MacroProblem", {sMacro, ex.Message}), ResCode.GetResourceString("MacroProblemHeader"), MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
                                    End Try
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
                                    Catch
                                    End Try
                                    oSheet = Nothing
                                End If
                            End If
                        Next
                    End If

                    If oWordApplication IsNot Nothing Then
                        If bSuccess = True Then
                            Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
                            Try
                                oDocument = oWordApplication.Document
                            Catch
                            End Try
                            If oDocument IsNot Nothing Then
                                oDocument.Save()
                            End If
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                            Catch
                            End Try
                            oDocument = Nothing
                        End If
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordApplication)
                        Catch
                        End Try
                        oWordApplication = Nothing
                    End If
                    If oExcelApplication IsNot Nothing Then
                        If bSuccess = True Then
                            Dim Xcel As Microsoft.Office.Interop.Excel.Application = Nothing
                            Dim wkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
                            Try
                                Xcel = oExcelApplication.Application
                            Catch
                            End Try
                            If Xcel IsNot Nothing Then
                                Try
                                    wkbook = Xcel.ActiveWorkbook
                                Catch
                                End Try
                                If wkbook IsNot Nothing Then
                                    wkbook.Save()
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(wkbook)
                                    Catch
                                    End Try
                                    wkbook = Nothing
                                End If
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(Xcel)
                                Catch
                                End Try
                                Xcel = Nothing
                            End If
                        End If

                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelApplication)
                        Catch
                        End Try
                        oExcelApplication = Nothing
                    End If
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oTaskObj)
                    Catch
                    End Try
                    oTaskObj = Nothing
                    GC.Collect()
                End If
            End If
        Next
        ' OwnerWindow and the temp folder from CreateATempFolder(False) are set only on creation,
        ' so a later call with a different owner window still uses the first one.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = CType(oOwnerWindow, Window)
            moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        End If
        ' The Documents list is replaced, not appended to, on each call, and DocumentOpen runs
        ' even when the list is empty.
        moDocumentProcessor.Documents = oColl
        moDocumentProcessor.DocumentOpen()
    End Sub

    ''' <summary>
    ''' Shows the "DOCGenMissing" resource message under the "Tasks" header with a single OK button;
    ''' oOwnerWindow must be a WPF Window or Nothing, or the CType cast throws.
    ''' </summary>
    Public Shared Sub DocGenMissing(ByVal oOwnerWindow As Object)
        Dim aButtons As New List(Of String)
        aButtons.Add(GetResourceString("OkButton"))
        ShowMessage(CType(oOwnerWindow, Window), ResCode.GetResourceString("DOCGenMissing"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
    End Sub

    ''' <summary>
    ''' Returns True at once when the .NET generator flag is set, otherwise whether KHDocGen.exe is
    ''' found beside the running assembly. With no declared return type, callers receive the Boolean
    ''' as Object.
    ''' </summary>
    Public Shared Function DocGenExists()
        If DotNetDocumentGeneratorActive = True Then
            Return True
        Else
            Dim sPath As String
            Dim sFile As String
            Dim bOK As Boolean = False
            ' The executable's folder depends on IsSAM4. Example: an assembly at H:\App\Main.exe
            ' that GetUNCPath maps to \\srv\share\App\Main.exe gives
            ' \\srv\share\App\32bit\ClarionComponentsSAM4 when IsSAM4 is set and
            ' \\srv\share\App\32bit otherwise.
            If IsSAM4 = True Then
                sPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location)), "32bit", "ClarionComponentsSAM4")
            Else
                sPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location)), "32bit")
            End If
            sFile = System.IO.Path.Combine(sPath, "KHDocGen.exe")
            ' A failing existence check counts as not found, so the function returns False instead
            ' of throwing.
            Try
                bOK = NetworkSecurity.FileExists(sFile)
            Catch
            End Try
            Return bOK
        End If
    End Function

#End Region

#Region "OPEN A FILE"

    ''' <summary>
    ''' Returns True only when sFolder names an existing directory whose path, after normalising,
    ''' equals one of the Environment.SpecialFolder paths on this machine. Null, empty and
    ''' non-existent folders return False, and an error from the directory check is treated as a
    ''' missing folder.
    ''' </summary>
    Public Shared Function IsFolderSpecial(ByVal sFolder As String) As Boolean
        If String.IsNullOrEmpty(sFolder) = True Then
            Return False
        End If
        Dim bExist As Boolean = False
        Try
            bExist = DirectoryExists(sFolder)
        Catch
        End Try
        If bExist = False Then
            Return False
        End If
        ' Both sides get a trailing backslash and lower case before comparing, so "C:\Windows" and
        ' "c:\windows\" match; the earlier empty check keeps this Substring from failing on a
        ' zero-length string.
        If sFolder.Substring(sFolder.Length - 1, 1) <> "\" Then
            sFolder += "\"
        End If
        sFolder = sFolder.ToLower

        ' The integers 0 to 62 are walked as Environment.SpecialFolder values, and the function
        ' returns at the first match.
        For iSpecialFolder As Integer = 0 To 62
            Dim sCompare As String = ""
            Dim bContinue As Boolean = True
            ' The skipped numbers have no Environment.SpecialFolder member, and GetFolderPath
            ' would raise an ArgumentException for them; the Try below also absorbs any other
            ' failure for the remaining values.
            Select Case iSpecialFolder
                Case 1
                    bContinue = False
                Case 3, 4
                    bContinue = False
                Case 10
                    bContinue = False
                Case 12
                    bContinue = False

                Case 15
                    bContinue = False
                Case 18
                    bContinue = False

                Case 29 To 31
                    bContinue = False

                Case 49 To 52
                    bContinue = False

                Case 60 To 62
                    bContinue = False

            End Select
            If bContinue = True Then
                Try
                    sCompare = Environment.GetFolderPath(iSpecialFolder)
                Catch
                End Try
                ' GetFolderPath returns an empty string for a folder that does not exist on this
                ' system, so such values are passed over rather than compared.
                If String.IsNullOrEmpty(sCompare) = False Then
                    If sCompare.Substring(sCompare.Length - 1, 1) <> "\" Then
                        sCompare += "\"
                    End If
                    sCompare = sCompare.ToLower
                    If sCompare = sFolder Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tries the moUNCDrives cache, then the database, then the Windows connection for a network
    ''' drive. A path already starting with \\ comes back untouched, as does any path on a local or
    ''' unknown drive. The first three characters are taken as the drive root, so a path shorter
    ''' than three characters throws.
    ''' </summary>
    Public Shared Function GetUNCPath(ByVal sFilePath As String) As String
        Dim iReturn As Integer
        Dim oDrives() As DriveInfo = DriveInfo.GetDrives()
        Dim oDrive As DriveInfo
        Dim iLength As Integer
        Dim oStrBuilder As New System.Text.StringBuilder
        If sFilePath.StartsWith("\\") = True Then
            Return sFilePath
        Else
            Dim sBuffer As String = Space(160)
            Dim sUNCPath As String = ""
            Dim sChar As Char
            ' The drive root, such as "H:\", lowercased, is the cache key used both for lookup and
            ' for the entries added below.
            Dim sDriveName As String = sFilePath.Substring(0, 3)

            'see if it already is in the dictionary
            If moUNCDrives.ContainsKey(sDriveName.ToLower) = True Then
                ' Cached prefixes end in a backslash, so they are joined to the path after its
                ' root: "\\srv\share\" plus "Docs\a.doc" from "H:\Docs\a.doc" gives
                ' "\\srv\share\Docs\a.doc".
                Return moUNCDrives(sDriveName.ToLower) & sFilePath.Substring(3)
            End If

            'look it up in the database
            If DBCode.moKHD IsNot Nothing Then
                ' When a database object exists but its server or database name is empty, the
                ' original path is returned at once, and the system lookup further down is not
                ' tried either.
                If String.IsNullOrEmpty(DBCode.moKHD.EvlavelServer) = True Then
                    Return sFilePath
                End If
                If String.IsNullOrEmpty(DBCode.moKHD.EvlavelDatabase) = True Then
                    Return sFilePath
                End If

                Dim sFile As String = String.Empty

                Try
                    Dim pCollection(0) As System.Data.OleDb.OleDbParameter
                    pCollection(0) = New System.Data.OleDb.OleDbParameter("@FILEPATH", sFilePath)

                    ' The full original path, not only the drive, is sent as @FILEPATH. The result
                    ' is used only when it is longer than two characters and starts with \\;
                    ' otherwise, or on any error, the cache is left unchanged and the system
                    ' lookup runs.
                    sFile = CStr(DBCode.moKHD.ExecuteScalar("KY_NETGetUNCAliasPath", pCollection, True))

                    If String.IsNullOrEmpty(sFile) = False Then
                        If sFile.Length > 2 Then
                            If sFile.Substring(0, 2) = "\\" Then
                                ' The prefix is the result minus the input's tail after its root,
                                ' which relies on both paths ending the same way. Example: input
                                ' "H:\Docs\a.doc" (13 chars) and result "\\srv\share\Docs\a.doc"
                                ' (22 chars) keep the first 22 - 13 + 3 = 12 characters,
                                ' "\\srv\share\", cached under "h:\".
                                moUNCDrives.Add(sDriveName.ToLower, sFile.Substring(0, sFile.Length - sFilePath.Length + 3))
                                Return moUNCDrives(sDriveName.ToLower) & sFilePath.Substring(3)
                            End If
                        End If
                    End If

                Catch
                End Try

            End If

            'get from system
            For Each oDrive In oDrives
                ' The drive is matched by root name ignoring case; if none matches, iReturn stays
                ' 0 and the path is returned as it came.
                If String.Equals(oDrive.Name, sDriveName, StringComparison.OrdinalIgnoreCase) Then
                    ' iReturn holds the DriveType value here, and 4 is DriveType.Network, the only
                    ' type that goes on to WNetGetConnection.
                    iReturn = CInt(oDrive.DriveType)
                    Exit For
                End If
            Next
            'Check to see if the type of drive requested is a network drive.
            If iReturn = 4 Then
                'If it is a network drive, try to find the UNC path using WNetGetConnection.
                Dim sFilePath1 As String = sFilePath.Substring(0, 2)
                ' The 160-space buffer's length is passed as its capacity, and only the
                ' two-character device name, such as "H:", is sent.
                iLength = sBuffer.Length
                iReturn = WNetGetConnection(sFilePath1, sBuffer, iLength)
                ' A return of 0 means success; any other code returns the path unchanged.
                If iReturn = 0 Then
                    ' First, trim the return string, then remove the null terminator.
                    sBuffer = sBuffer.Trim
                    ' Characters are copied up to the first null, dropping whatever follows the
                    ' terminator in the buffer; iReturn is reused as the index.
                    iLength = sBuffer.Length - 1
                    iReturn = 0
                    While iReturn <= iLength
                        sChar = sBuffer.Chars(iReturn)
                        If Asc(sChar) <= 0 Then Exit While
                        oStrBuilder.Append(sChar)
                        iReturn = iReturn + 1
                    End While
                    ' The remote name is cached with an added backslash only when the database
                    ' object exists, giving the "\\srv\share\" form the cache lookup above joins
                    ' to the rest of the path.
                    If DBCode.moKHD IsNot Nothing Then
                        moUNCDrives.Add(sDriveName.ToLower, oStrBuilder.ToString & "\")
                    End If
                    ' The path from its third character, such as "\Docs\a.doc", is appended
                    ' directly to the remote name "\\srv\share", giving "\\srv\share\Docs\a.doc",
                    ' the same result a later cache hit produces.
                    oStrBuilder.Append(sFilePath.Substring(2))
                    sUNCPath = oStrBuilder.ToString
                    oStrBuilder = Nothing
                    Return sUNCPath
                Else
                    Return sFilePath
                End If
            Else
                Return sFilePath
            End If
        End If
    End Function

    ''' <summary>
    ''' True runs the cache, database and drive lookup above; False hands the path to
    ''' GetUniversalName instead.
    ''' </summary>
    Public Shared Function GetUNCPath(ByVal sFilePath As String,
                                      ByVal bThroughDatabase As Boolean) As String
        If bThroughDatabase = True Then
            Return GetUNCPath(sFilePath)
        Else
            Return GetUniversalName(sFilePath)
        End If
    End Function

#End Region

End Class
