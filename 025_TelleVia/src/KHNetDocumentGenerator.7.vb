Imports System.IO
Imports System.Xml
Imports System.Windows
Imports EvlavelData
Imports ComponentLogon
Imports KHDocManager
Imports KHPreviewControl
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class KHNetDocumentGenerator

#Region "Members and Constants"
#End Region

#Region "Events"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Call this when you wish to display a dialog that allows a user to maintain the popup paragraphs for a given partner and precedent type
    ''' </summary>
    ''' <param name="oOwner"></param>
    ''' <remarks></remarks>
    Friend Shared Sub RaiseMaintainPopupParagraphs(ByVal oOwner As System.Windows.Window)
        ' Raising the event with no handler attached does nothing.
        RaiseEvent MaintainPopupParagraphs(oOwner)
    End Sub
    ''' <summary>
    ''' Call this if you want this method to let you know when you should open up a dialog that allows the user to add a popup paragraph
    ''' </summary>
    ''' <param name="sFile">The name of the recently generated precedent to open. If user is the author then they will be able to add any popup paragraphs</param>
    ''' <remarks>Works in conjunction with the main framework class</remarks>
    Friend Shared Sub RaiseLaunchDocument(ByVal sFile As String)
        RaiseEvent LaunchPrecedent(sFile)
    End Sub

    ''' <summary>
    ''' If you wish to launch the document assist module then simply call this method
    ''' </summary>
    ''' <remarks>Only raises the event if the user has privileges</remarks>
    Friend Shared Sub RaiseStartDocAssist()
        ' If MyAuthorisations is Nothing the condition evaluates to Nothing, which If treats as
        ' False, so the event is not raised.
        If MyAuthorisations?.CanDocumentAssists Then
            RaiseEvent StartDocAssist()
        End If
    End Sub
    ''' <summary>
    ''' Returns the name of the process that is currently being executed
    ''' </summary>
    ''' <returns>String containing the name of the process</returns>
    ''' <remarks>Used extensively when looking at the registry and setting up folders</remarks>
    Public Shared Function GetMyRunName() As String
        Dim myProcess As Process = Process.GetCurrentProcess
        Dim sName As String = myProcess.ProcessName
        Dim nPos As Integer
        nPos = sName.IndexOf(".")
        ' Everything from the first dot is dropped, so "Gen.Host" becomes "Gen". This name becomes
        ' a folder level under Evlavel.
        If nPos > -1 Then
            sName = sName.Substring(0, nPos)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' Returns the location of the Evlavel temp folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>This folder is where the Evlavel data and preview folders are located</remarks>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            ' Only a successful path is cached. Every failure returns "" without caching, so the
            ' next call tries again.
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If
            Try
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    ' This is the fallback when the local application data folder is unavailable.
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                ' The trailing separator is removed before the existence check.
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            ' The layout is <local app data>\Evlavel\<run name>\Temp. Each level is created in
            ' turn and any failure returns "".
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            sPath = Path.Combine(sPath, GetMyRunName)

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            sPath = Path.Combine(sPath, "Temp")

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelTempFolderPath = sPath
            Return sPath

        End Get
    End Property

    ''' <summary>
    ''' Returns root application folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property EvlavelApplicationFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            If Not String.IsNullOrEmpty(msEvlavelApplicationFolderPath) Then
                Return msEvlavelApplicationFolderPath
            End If
            Try
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' The layout is <local app data>\Evlavel\<run name>, so the temp folder sits inside
            ' this one.
            sPath = Path.Combine(sPath, GetMyRunName)

            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelApplicationFolderPath = sPath
            Return sPath

        End Get
    End Property

    ''' <summary>
    ''' Returns the location of the Evlavel document generation folder
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>In this folder the various partners and precedents are stored, thus cutting down on download time. It also allows for user generated and inserted text etc</remarks>
    Public Shared ReadOnly Property EvlavelDocGenFolderPath() As String
        Get
            Dim sPath As String = ""
            Dim bGotPath As Boolean
            If Not String.IsNullOrEmpty(msEvlavelDocGenFolderPath) Then
                Return msEvlavelDocGenFolderPath
            End If
            Try
                sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
                'do nothing
            End Try
            If sPath = "" Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            bGotPath = False
            If sPath = "" Then
                Return ""
            End If
            Try
                If Right(sPath, 1) = "\" Then
                    sPath = sPath.Substring(0, sPath.Length - 1)
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                bGotPath = Directory.Exists(sPath)
            Catch ex As Exception
                'do nothing
            End Try
            If Not bGotPath Then
                Return ""
            End If
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Unlike the other two folders this one has no run-name level, so every process shares
            ' it.
            sPath = Path.Combine(sPath, "AzurePrecedents")
            Try
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelDocGenFolderPath = sPath
            Return sPath

        End Get
    End Property
    ''' <summary>
    ''' Creates a Guid based folder for temporary work.
    ''' Hence - we *never* use the same directory
    ''' </summary>
    ''' <param name="bClear">if true, the existing temp folders are cleared as well</param>
    ''' <returns>String containing the newly generated folder path</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        Dim sPathRet As String
        Dim sBase As String
        Dim sUseme As String
        Dim sXPathProfiles As String
        Dim asDirs() As String
        Dim sDir As String
        Dim nCount As Integer

        sBase = EvlavelTempFolderPath


        sXPathProfiles = sBase
        Dim nFoundIt As Integer = sXPathProfiles.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase)

        If nFoundIt > -1 Then
            Dim sCurrentSection As String
            sCurrentSection = sXPathProfiles.Substring(nFoundIt, 7)
            sXPathProfiles = sXPathProfiles.Replace(sCurrentSection, "\Roaming\")
            Try
                ' Every subfolder of the roaming counterpart is cleared whatever bClear says.
                ' Files lying directly in it are left.
                asDirs = Directory.GetDirectories(sXPathProfiles)
                For nCount = 0 To asDirs.Count - 1
                    sDir = asDirs(nCount)
                    Try
                        ClearFolder(sDir.ToString, True)
                    Catch
                        'do nothing
                    End Try
                Next nCount
            Catch ex As Exception
                'do nothing we continue anyway
            End Try
        End If
        '
        If bClear Then
            Try
                ' Only subfolders are removed and loose files in the temp base stay. A folder that
                ' fails is skipped so the rest are still tried.
                asDirs = Directory.GetDirectories(sBase)
                For nCount = 0 To asDirs.Count - 1
                    sDir = asDirs(nCount)
                    Try
                        ClearFolder(sDir.ToString, True)
                    Catch
                        'do nothing
                    End Try
                Next nCount
            Catch ex As Exception
                'do nothing we continue anyway
            End Try
        End If
        ' With dashes removed the name is 32 hex characters. A new Guid on each call means two
        ' callers never share a folder.
        sUseme = System.Guid.NewGuid().ToString().Replace("-", "")

        sUseme = Path.Combine(sBase, sUseme)
        Try
            Directory.CreateDirectory(sUseme)
        Catch ex As Exception
            ' An empty string signals failure, so callers must check for it before combining paths
            ' with the result.
            Return ""
        End Try

        sPathRet = sUseme
        Return sPathRet

    End Function
    ''' <summary>
    ''' Deletes files and subfolders in a folder.
    ''' </summary>
    ''' <param name="sPath">folder to clear</param>
    ''' <param name="bDeleteFolderItself">if true the folder itself is also deleted</param>
    ''' <remarks></remarks>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        ' A path that does not exist does nothing.
        If Directory.Exists(sPath) Then
            Dim files = Directory.EnumerateFiles(sPath)
            Dim lstFiles As New List(Of String)
            Dim ii As Integer = 0
            ' The names are copied into a list before anything is deleted, so deletions do not
            ' disturb the enumeration.
            Do While ii < files.Count
                lstFiles.Add(files(ii))
                ii += 1
            Loop
            ii = 0
            Do While ii < lstFiles.Count
                Try
                    Try
                        ' Attributes are reset to Normal so read-only files can be deleted. If
                        ' this fails, the delete is still attempted.
                        KHNetworkSecurity.NetworkSecurity.FileSetAttributes(lstFiles(ii), FileAttributes.Normal)
                    Catch
                        'whatever
                    End Try
                    ' Failures are swallowed per file so one locked file does not stop the rest.
                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(lstFiles(ii))
                Catch
                    'whatever
                End Try
                ii += 1
            Loop
            Dim dirs = Directory.EnumerateDirectories(sPath)
            Dim lstDirs As New List(Of String)
            Dim jj As Integer = 0
            Do While jj < dirs.Count
                lstDirs.Add(dirs(jj))
                jj += 1
            Loop
            jj = 0
            Do While jj < lstDirs.Count
                Try
                    ' Subfolders are always deleted, so passing bDeleteFolderItself = False
                    ' empties the folder and keeps only the folder itself.
                    ClearFolder(lstDirs(jj), True)
                Catch ex As Exception
                    'do nothing
                End Try
                jj += 1
            Loop
            Try
                If bDeleteFolderItself Then
                    ' The recursive delete also removes anything the loops above left behind. Any
                    ' failure here is ignored.
                    Directory.Delete(sPath, True)
                End If
            Catch
                'whatever
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Call to set the data "service" to null so that the next call will reconnect
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Discard()
        moData = Nothing
    End Sub
    ''' <summary>
    ''' Fetches the unique case code for the selected matter.
    ''' </summary>
    ''' <param name="nActionID">nActionID</param>
    ''' <returns>String containing the case code</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCaseCode(ByVal nActionID As Integer) As String
        '
        '
        Dim sRet As String = String.Empty
        Dim moDS As DataSet = Nothing
        '
        Try
            moDS = DBCode.FillDataSet("CCFetchAllDiary", nActionID.ToString)
        Catch
            'do nothing
        End Try
        '
        If Not (moDS Is Nothing) Then
            If Not (moDS.Tables Is Nothing) Then
                If moDS.Tables.Count > 0 Then
                    If Not (moDS.Tables(0).Rows Is Nothing) Then
                        If moDS.Tables(0).Rows.Count > 0 Then
                            ' Only the first row's CASECODE is used, and every failure path
                            ' returns String.Empty.
                            sRet = moDS.Tables(0).Rows(0)("CASECODE")
                        End If
                    End If
                End If
            End If
        End If
        '
        Try
            If Not (moDS Is Nothing) Then
                moDS.Dispose()
            End If
        Catch
            'do nothing
        End Try
        '
        Try
            moDS = Nothing
        Catch
            'do nothing
        End Try
        '
        GetCaseCode = sRet

    End Function

    ''' <summary>
    ''' Returns the type of file so that the appropriate preview control can be used
    ''' </summary>
    ''' <param name="sFile">Full path to file</param>
    ''' <returns>String containing the file extension. Files of the same type can be previewed in the same manner</returns>
    ''' <remarks>This method is also referenced in the PopupParagraphsForm and the ChooseFromOptionsForm</remarks>
    Friend Shared Function GetFileTypeForPreview(ByVal sFile As String) As String
        Dim sExt As String = String.Empty
        Try
            ' ".docx" gives "DOCX". A path with no extension, or one that makes GetExtension
            ' throw, gives "".
            sExt = Path.GetExtension(sFile)
        Catch
            'We don't care about this exception and also we don't want method calls terminated by it
        End Try
        If Not String.IsNullOrEmpty(sExt) Then
            If sExt.Substring(0, 1) = "." Then
                sExt = sExt.Substring(1)
            End If
        End If
        ' The result is upper-cased so callers can compare it without regard to case.
        sExt = sExt.ToUpper
        Return sExt
    End Function

    ''' <summary>
    ''' Replaces certain non-acceptable characters in a string
    ''' </summary>
    ''' <param name="sOrg">Original string</param>
    ''' <returns>String with swapped characters</returns>
    ''' <remarks></remarks>
    Friend Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        Dim nLen As Integer
        Dim nIndex As Integer
        Dim sChar As String
        Dim bValid As Boolean
        Dim sRet As String = ""


        ' Null input throws here. Each disallowed character becomes exactly one underscore, so the
        ' output is as long as the input: "a/b:c" gives "a_b_c".
        nLen = sOrg.Length

        For nIndex = 1 To nLen
            sChar = sOrg.Substring(nIndex - 1, 1)
            bValid = True
            Select Case True
                ' Only the listed characters are kept. Backslash and colon are replaced too, so
                ' pass a file name, not a full path.
                Case sChar >= "a" And sChar <= "z"
                Case sChar >= "A" And sChar <= "Z"
                Case sChar >= "0" And sChar <= "9"
                Case sChar = "#"
                Case sChar = "$"
                Case sChar = "@"
                Case sChar = " "
                Case sChar = "."
                Case Else
                    bValid = False
            End Select
            If bValid Then
                sRet = sRet & sChar
            Else
                sRet = sRet & "_"
            End If
        Next nIndex


        Return sRet

    End Function

    ''' <summary>
    ''' Returns the client name and matter description for a given matter name
    ''' </summary>
    ''' <param name="sMatter">Must be the name of the case in Evlavel</param>
    ''' <param name="sClientName">Updated with the client name</param>
    ''' <param name="sMatterDescription">Updated with the matter description</param>
    ''' <remarks>These properties are exposed in the header footer class for usage in Reader</remarks>
    Friend Shared Sub GetCaseDetails(ByVal sMatter As String, ByRef sClientName As String, ByRef sMatterDescription As String)
        Dim oXsearch As XmlDocument
        Dim oSearchRoot As XmlElement
        Dim oXAttr As XmlAttribute
        Dim oField As XmlElement
        Dim oDS As data.DataSet = Nothing
        Dim bIsOk As Boolean
        '
        '
        oXsearch = New XmlDocument
        ' This builds <search case="…" handler="ADM"> with Field children for mat:description and
        ' cnt:name. XmlDocument escapes attribute values in OuterXml, so quotes or ampersands in
        ' the matter name stay intact.
        oSearchRoot = oXsearch.CreateElement("search")
        oXsearch.AppendChild(oSearchRoot)
        oXAttr = oXsearch.CreateAttribute("case")
        oXAttr.Value = sMatter
        oSearchRoot.Attributes.SetNamedItem(oXAttr)
        oXAttr = oXsearch.CreateAttribute("handler")
        oXAttr.Value = "ADM"
        oSearchRoot.Attributes.SetNamedItem(oXAttr)
        '
        oField = oXsearch.CreateElement("Field")
        oSearchRoot.AppendChild(oField)
        oXAttr = oXsearch.CreateAttribute("ID")
        oXAttr.Value = "mat:description"
        oField.Attributes.SetNamedItem(oXAttr)

        oField = oXsearch.CreateElement("Field")
        oSearchRoot.AppendChild(oField)
        oXAttr = oXsearch.CreateAttribute("ID")
        oXAttr.Value = "cnt:name"
        oField.Attributes.SetNamedItem(oXAttr)
        '
        '
        Try
            oDS = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", oXsearch.OuterXml)
        Catch
            'do nothing
        End Try
        bIsOk = False
        If Not (oDS Is Nothing) Then
            If oDS.Tables IsNot Nothing Then
                If oDS.Tables.Count > 0 Then
                    bIsOk = True
                End If
            End If
        End If
        ' When any table, row or column is missing, the ByRef outputs keep whatever values were
        ' passed in, so callers should initialise them.
        If Not bIsOk Then
            Try
                oDS.Dispose()
                oDS = Nothing
            Catch ex As Exception
                'do nothing
            End Try
            Exit Sub
        End If

        bIsOk = False
        If oDS.Tables(0).Rows Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
            Catch ex As Exception
                'do nothing
            End Try
            Exit Sub
        Else
            If oDS.Tables(0).Rows.Count = 0 Then
                Try
                    oDS.Dispose()
                    oDS = Nothing
                Catch ex As Exception
                    'do nothing
                End Try
                Exit Sub
            Else
                If oDS.Tables(0).Columns Is Nothing Then
                    Try
                        oDS.Dispose()
                        oDS = Nothing
                    Catch ex As Exception
                        'do nothing
                    End Try
                    Exit Sub
                Else
                    If Not oDS.Tables(0).Columns.Contains("RetrievalCode") Then
                        Try
                            oDS.Dispose()
                            oDS = Nothing
                        Catch ex As Exception
                            'do nothing
                        End Try
                        Exit Sub
                    Else
                        ' Prompt must be present even though only RetrievalCode and VALUE are read
                        ' below.
                        If Not oDS.Tables(0).Columns.Contains("Prompt") Then
                            Try
                                oDS.Dispose()
                                oDS = Nothing
                            Catch ex As Exception
                                'do nothing
                            End Try
                            Exit Sub
                        Else
                            If Not oDS.Tables(0).Columns.Contains("VALUE") Then
                                Try
                                    oDS.Dispose()
                                    oDS = Nothing
                                Catch ex As Exception
                                    'do nothing
                                End Try
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If
        End If
        '
        '
        Dim oDR As DataRow
        '
        For Each oDR In oDS.Tables(0).Rows
            ' If several rows carry the same code, the last one wins.
            Select Case oDR.Item("RetrievalCode")
                Case "mat:description"
                    sMatterDescription = oDR("VALUE")
                Case "cnt:name"
                    sClientName = oDR("VALUE")
            End Select
        Next
        '
        Try
            oDS.Dispose()
            oDS = Nothing
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether or not the user has privileges to give authorisations.
    ''' The supervisor status is looked up once and then cached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property IsSupervisor() As Boolean
        Get
            If mnIsSupervisor = 0 Then
                GetSupervisorStatusAndPrivileges()
            End If
            If mnIsSupervisor = 1 Then
                Return True
            ElseIf mnIsSupervisor = 2 Then
                Return False
            Else
                ' If the lookup threw, the state is still 0. Forcing it to 2 caches "not
                ' supervisor" for the rest of the process, so there is no retry.
                mnIsSupervisor = 2
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' gets the context key
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub GetCK()
        Dim ds As DataSet = Nothing
        Dim dr1 As DataRow = Nothing
        Try
            ds = DBCode.FillDataSetWithoutTransaction("GetCK")
            dr1 = ds.Tables(0).Rows.Item(0)
        Catch ex As Exception
            'do nothing
        End Try
        Try
            If dr1 IsNot Nothing Then
                ' Only the first row's CK column is read. On any failure ContextKey keeps its
                ' previous value, and the supervisor hash depends on it.
                ContextKey = dr1("CK")
                dr1 = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' gets supervisor status and privileges
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub GetSupervisorStatusAndPrivileges()
        Try
            Dim ds As DataSet = DBCode.FillDataSetWithoutTransaction("GetHandlerNETLogon", msCurrentHandler)
            ' An empty result is a definite "not supervisor" and is cached as such. If anything
            ' below throws, both fields keep their previous values.
            If ds.Tables.Count = 0 Then
                mnIsSupervisor = 2
                mnPrivileges = 0
                Exit Sub
            End If
            Dim Supervisor As String, nBitWise As Long
            If ds.Tables(0).Rows.Count = 0 Then
                Supervisor = "" 'irrelevant but provide meaningful assignment
                nBitWise = 0
            Else
                Supervisor = ds.Tables(0).Rows(0)("Supervisor")
                nBitWise = ds.Tables(0).Rows(0)("BitWiseID")
            End If
            ' The stored Supervisor value is a Base64 HMAC rather than a flag, so it matches only
            ' when both the handler code and ContextKey are the same as when the value was
            ' written. A missing row leaves Supervisor empty, which never equals an 88-character
            ' hash, so that user becomes a non-supervisor with no privileges.
            If HashString("Yes", msCurrentHandler & "Supervisor") = Supervisor Then
                mnIsSupervisor = 1
                ' -1 in a Long has every bit set, so a supervisor passes any bitwise privilege
                ' test.
                mnPrivileges = -1
            Else
                mnIsSupervisor = 2
                mnPrivileges = nBitWise
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' hashes a string
    ''' </summary>
    ''' <param name="StringToHash"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String) As String
        Dim UTF As New UTF32Encoding
        ' The key is the prefix followed by ContextKey, encoded as UTF-32 (four bytes per
        ' character). Changing the order, the encoding or ContextKey changes every hash, and no
        ' stored value will match.
        Dim key As Byte() = UTF.GetBytes(sPrefix & ContextKey)
        Dim message As Byte() = UTF.GetBytes(StringToHash)
        Dim myhmacsha512 As New HMACSHA512(key)
        Dim hashValue As Byte() = myhmacsha512.ComputeHash(message)
        ' A 64-byte HMAC-SHA512 result always encodes to 88 Base64 characters.
        Return Convert.ToBase64String(hashValue)
    End Function

    ''' <summary>
    ''' Docks out the precedent generator preview
    ''' </summary>
    ''' <param name="oOwner">The window that is calling this method</param>
    ''' <param name="oDTG">The DocumentToGenerate that you want to preview</param>
    ''' <remarks>Using shared variables, subsequent calls in a session will not re-dockout.</remarks>
    Friend Shared Sub DoDockout(ByVal oOwner As System.Windows.Window, ByVal oDTG As DocumentToGenerate)
        ' The choice is stored in the registry as well as in the shared field.
        Call RegCode.GetAppRegistryKey.SetValue("DockOutPreview", "yes")
        ShowDockedOutPreview = "yes"
        If ShowDockedOutPreview = "yes" Then
            ' Only one docked-out window exists per process. Later calls reuse it and do not pass
            ' it the new document.
            If moDockedOutPreview Is Nothing Then
                moDockedOutPreview = New DockedOutPreview(oDTG)
            End If
        End If

        If moDockedOutPreview IsNot Nothing Then
            ' This stops the window being made its own owner, which WPF rejects. It also skips
            ' Show and Refocus when the owner has not changed.
            If moDockedOutPreview IsNot oOwner AndAlso moDockedOutPreview.Owner IsNot oOwner Then
                moDockedOutPreview.Owner = oOwner
                moDockedOutPreview.Show()
                RaiseEvent Refocus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Previews the currently selected file
    ''' </summary>
    ''' <param name="pvPreview">The preview control in a window that is calling this method</param>
    ''' <param name="oDTG">The selected document to generate</param>
    ''' <remarks>If the preview is docked out, the docked out window shows the document instead</remarks>
    Friend Shared Sub DoPreview(ByVal pvPreview As PreviewControl, ByVal oDTG As DocumentToGenerate)
        ' When the preview is docked out, the inline control is left alone and the docked window
        ' receives the document, even when it is Nothing.
        If moDockedOutPreview Is Nothing Then
            ' A hidden inline preview is not loaded.
            If pvPreview.Visibility = Visibility.Visible Then
                If oDTG Is Nothing Then
                    pvPreview.Clear()
                    Exit Sub
                End If
                pvPreview.PreviewFile(oDTG.Name, oDTG.FilePathUNC, GetFileTypeForPreview(oDTG.FilePathUNC), "", 0)
            End If
        Else
            moDockedOutPreview.DTG = oDTG
        End If
    End Sub
    ''' <summary>
    ''' Frees up garbage dictionary entries
    ''' </summary>
    ''' <remarks>Only call when ALL the files of the current process are not needed</remarks>
    Public Shared Sub Cleanup()
        Dim oDTG As Guid
        Dim oList As New List(Of Guid)
        ' The keys are copied first because removing entries while enumerating Keys throws.
        ' moGarbage must already be set, or this throws.
        For Each oDTG In moGarbage.Keys
            oList.Add(oDTG)
        Next
        For Each oDTG In oList
            ' Each entry is disposed before it leaves the dictionary.
            moGarbage(oDTG).Dispose()
            moGarbage.Remove(oDTG)
        Next
        oList = Nothing
    End Sub
#End Region

End Class
