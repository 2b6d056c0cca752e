Imports System.IO
Imports System.Threading
Imports KHNetworkSecurity
Imports KHIManageIntegration

''' <summary>
''' Bridges to the document store through IMHandler32.exe in the 32-bit folder. Each call writes
''' one Request.xml, runs the helper to completion, and reads Response.xml from
''' %TEMP%\IMHandler32.
''' </summary>
Public Class IManageHandler
    ''' <summary>
    ''' All state is shared across the process. The helper receives the server, user and
    ''' password as attributes of each request file.
    ''' </summary>
    Public Shared Property bImanageActive As Boolean = False
    Public Shared Property IManageServer As String = String.Empty
    Public Shared Property IManageDatabase As String = String.Empty
    Public Shared Property IManageMapTo As String = String.Empty
    ''' <summary>
    ''' The handler that Scan Capture files its documents for; it sets this before StoreFile.
    ''' </summary>
    Public Shared Property HandlerCode As String = String.Empty
    Private Shared msIManageUser As String = Nothing
    Private Shared msIManagePassword As String = Nothing
    Private Shared mnIsRESTAPI As Integer = 0
    Private Shared msDefaultIManageClass As String = Nothing
    Private Shared msDefaultIManageFolder As String = Nothing

    Public Shared Property IManageUser() As String
        Get
            Return msIManageUser
        End Get
        Set(ByVal value As String)
            msIManageUser = value
        End Set
    End Property

    Public Shared Property IManagePassword() As String
        Get
            Return msIManagePassword
        End Get
        Set(ByVal value As String)
            msIManagePassword = value
        End Set
    End Property
    ''' <summary>
    ''' The first read caches the value. An empty setting or a failed read falls back to
    ''' "LEGAL". The setter saves "LEGAL" in place of an empty value and writes the
    ''' configuration before updating the cache.
    ''' </summary>
    Public Shared Property DefaultIManageClass() As String
        Get
            If msDefaultIManageClass IsNot Nothing Then
                Return msDefaultIManageClass
            End If

            Dim sTemp As String = String.Empty

            Try
                sTemp = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultClass")
            Catch
            End Try

            If String.IsNullOrEmpty(sTemp) Then
                msDefaultIManageClass = "LEGAL"
            Else
                msDefaultIManageClass = sTemp
            End If

            Return msDefaultIManageClass
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                value = "LEGAL"
            End If
            Call KHCommonControls.SharedProc.SetConfigurationSetting("IManageDefaultClass", value)
            msDefaultIManageClass = value
        End Set
    End Property
    ''' <summary>
    ''' The first read caches the value. An empty setting or a failed read falls back to
    ''' "Documents\Legal". The setter saves that default in place of an empty value.
    ''' </summary>
    Public Shared Property DefaultIManageFolder() As String
        Get
            If msDefaultIManageFolder IsNot Nothing Then
                Return msDefaultIManageFolder
            End If

            Dim sTemp As String = String.Empty

            Try
                sTemp = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultFolder")
            Catch
            End Try

            If String.IsNullOrEmpty(sTemp) Then
                msDefaultIManageFolder = "Documents\Legal"
            Else
                msDefaultIManageFolder = sTemp
            End If

            Return msDefaultIManageFolder
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                value = "Documents\Legal"
            End If
            Call KHCommonControls.SharedProc.SetConfigurationSetting("IManageDefaultFolder", value)
            msDefaultIManageFolder = value
        End Set
    End Property

    Public Shared ReadOnly Property IsRestAPI() As Boolean
        Get
            If mnIsRESTAPI = 1 Then
                Return True
            End If

            If mnIsRESTAPI = 2 Then
                Return False
            End If

            If bImanageActive = False Then
                mnIsRESTAPI = 2
                Return False
            End If

            If String.IsNullOrEmpty(IManageServer) Then
                mnIsRESTAPI = 2
                Return False
            End If

            If IManageServer.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                mnIsRESTAPI = 1
                Return True
            End If

            mnIsRESTAPI = 2
            Return False
        End Get
    End Property

    ''' <summary>
    ''' In non-REST mode this always reports True. In REST mode it is True only while
    ''' cIM2Login.CurrentAuthentication is set.
    ''' </summary>
    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            If IsRestAPI() Then
                If cIM2Login.CurrentAuthentication Is Nothing Then
                    Return False
                End If
                Return True
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Clears the cached REST decision so the next IsRestAPI call re-reads bImanageActive and
    ''' IManageServer.
    ''' </summary>
    Public Shared Sub ResetAPI()
        mnIsRESTAPI = 0
    End Sub
    ''' <summary>
    ''' Never returns Nothing. The result is the helper's response if its root is IMDocs, and an
    ''' empty &lt;IMDocs/&gt; otherwise, whether the cause is a missing helper, a file error, no
    ''' answer or a stale answer.
    ''' </summary>
    Public Shared Function ListIMDocs(ByVal sIMMatter As String) As Xml.XmlDocument
        Const mscAppExeName As String = "IMHandler32.exe"
        Dim sIMHandlerFullPath As String = Path.Combine(Globals.S32BitPath(), mscAppExeName)
        Dim oExternalProcess As Process = Nothing
        ' The start time is taken before waiting on other helper runs or starting this one. A
        ' Response.xml written earlier than this belongs to an older call and is treated as no
        ' answer, not as this call's result.
        Dim dCheckTime As Date = DateTime.Now
        Dim sRequestPath As String = String.Empty
        Dim sResponsePath As String = String.Empty
        Dim oTempProcessArray() As Process = Nothing
        Dim oProcessTag As Process = Nothing
        Dim oReturn As New Xml.XmlDocument

        oReturn.LoadXml("<IMDocs/>")

        Try
            If File.Exists(sIMHandlerFullPath) = False Then
                Return oReturn
            End If
        Catch
            Return oReturn
        End Try

        Try
            oProcessTag = Process.GetCurrentProcess
        Catch
        End Try

        ' Every IMHandler32 run in this session shares the same Request.xml and Response.xml
        ' under %TEMP%\IMHandler32. Waiting for other runs to end stops them from overwriting
        ' this call's files. The wait has no timeout, so a helper that hangs blocks this call
        ' too. Processes in other sessions are ignored.
        If oProcessTag IsNot Nothing Then
            Try
                oTempProcessArray = Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oTempProcessArray IsNot Nothing Then
                For Each oExternalProcess In oTempProcessArray
                    If oExternalProcess.SessionId = oProcessTag.SessionId Then
                        oExternalProcess.WaitForExit()
                        Try
                            oExternalProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                oExternalProcess = Nothing
            End If
        End If

        Try
            sRequestPath = Path.GetTempPath()
            If Directory.Exists(sRequestPath) = False Then
                Return oReturn
            End If
            sRequestPath = Path.Combine(sRequestPath, "IMHandler32")
            If Directory.Exists(sRequestPath) = False Then
                Directory.CreateDirectory(sRequestPath)
            End If
            If Directory.Exists(sRequestPath) = False Then
                Return oReturn
            End If
            sResponsePath = Path.Combine(sRequestPath, "Response.xml")
            sRequestPath = Path.Combine(sRequestPath, "Request.xml")
            ' The old request file is deleted before the new one is saved. That way, finding
            ' the file after Save shows that this call wrote it. If the file cannot be
            ' deleted, for example because it is locked, the call gives up rather than send a
            ' stale request.
            If File.Exists(sRequestPath) Then
                File.SetAttributes(sRequestPath, FileAttributes.Normal)
                File.Delete(sRequestPath)
            End If
            If File.Exists(sRequestPath) Then
                Return oReturn
            End If
        Catch
            sRequestPath = String.Empty
        End Try

        If String.IsNullOrEmpty(sRequestPath) Then Return oReturn

        ' oReturn briefly holds the request document. Every later exit replaces it, so the
        ' request XML is never returned.
        oReturn = New Xml.XmlDocument
        Dim oRequestRoot As Xml.XmlElement = oReturn.CreateElement("Request")
        oReturn.AppendChild(oRequestRoot)
        Dim oNewAttr As Xml.XmlAttribute = Nothing
        oNewAttr = oReturn.CreateAttribute("request")
        oNewAttr.Value = "ListIMDocs"
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oReturn.CreateAttribute("imanageserver")
        oNewAttr.Value = IManageServer
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oReturn.CreateAttribute("imanageuser")
        oNewAttr.Value = IManageUser
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oReturn.CreateAttribute("imanagepassword")
        oNewAttr.Value = IManagePassword
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oReturn.CreateAttribute("immatter")
        oNewAttr.Value = sIMMatter
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)

        Try
            oReturn.Save(sRequestPath)
        Catch
        End Try
        ' Save errors are swallowed. Whether the file exists is the only sign that the request
        ' was written.
        If File.Exists(sRequestPath) = False Then
            oReturn = New Xml.XmlDocument
            oReturn.LoadXml("<IMDocs/>")
            Return oReturn
        End If

        oTempProcessArray = Nothing

        Try
            ' The helper gets no arguments and finds its work only through the fixed
            ' Request.xml path. WaitForExit blocks with no timeout. A failed start is
            ' swallowed, and the missing or stale response then gives the empty result.
            oExternalProcess = Process.Start(sIMHandlerFullPath)
            oExternalProcess.WaitForExit()
        Catch
        End Try
        If oExternalProcess IsNot Nothing Then
            Try
                oExternalProcess.Dispose()
            Catch
            End Try
        End If
        oExternalProcess = Nothing

        Try
            If File.Exists(sResponsePath) = False Then
                oReturn = New Xml.XmlDocument
                oReturn.LoadXml("<IMDocs/>")
                Return oReturn
            End If
            ' A response whose write time is before dCheckTime was left by an earlier run, for
            ' example when the helper exited without answering.
            If File.GetLastWriteTime(sResponsePath) < dCheckTime Then
                oReturn = New Xml.XmlDocument
                oReturn.LoadXml("<IMDocs/>")
                Return oReturn
            End If
            oReturn = New Xml.XmlDocument
            oReturn.Load(sResponsePath)
            ' SelectSingleNode with a bare name matches only a root element called IMDocs.
            If CType(oReturn.SelectSingleNode("IMDocs"), Xml.XmlElement) IsNot Nothing Then
                Return oReturn
            End If
        Catch ex As Exception
            oReturn = New Xml.XmlDocument
            oReturn.LoadXml("<IMDocs/>")
            Return oReturn
        End Try
        oReturn = New Xml.XmlDocument
        oReturn.LoadXml("<IMDocs/>")
        Return oReturn
    End Function
    ''' <summary>
    ''' Asks the helper to download sIMDocID to sToPath. Returns the helper's response
    ''' attribute, or "" on any failure.
    ''' </summary>
    Public Shared Function GetIMDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
        Const mscAppExeName As String = "IMHandler32.exe"
        Dim sIMHandlerFullPath As String = Path.Combine(Globals.S32BitPath(), mscAppExeName)
        Dim oExternalProcess As Process = Nothing
        Dim dCheckTime As Date = DateTime.Now
        Dim sRequestPath As String = String.Empty
        Dim sResponsePath As String = String.Empty
        Dim oTempProcessArray() As Process = Nothing
        Dim oProcessTag As Process = Nothing

        Try
            If File.Exists(sIMHandlerFullPath) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try

        Try
            oProcessTag = Process.GetCurrentProcess
        Catch
        End Try

        If oProcessTag IsNot Nothing Then
            Try
                oTempProcessArray = Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oTempProcessArray IsNot Nothing Then
                For Each oExternalProcess In oTempProcessArray
                    If oExternalProcess.SessionId = oProcessTag.SessionId Then
                        oExternalProcess.WaitForExit()
                        Try
                            oExternalProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                oExternalProcess = Nothing
            End If
        End If

        Try
            sRequestPath = Path.GetTempPath()
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sRequestPath = Path.Combine(sRequestPath, "IMHandler32")
            If Directory.Exists(sRequestPath) = False Then
                Directory.CreateDirectory(sRequestPath)
            End If
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sResponsePath = Path.Combine(sRequestPath, "Response.xml")
            sRequestPath = Path.Combine(sRequestPath, "Request.xml")
            If File.Exists(sRequestPath) Then
                File.SetAttributes(sRequestPath, FileAttributes.Normal)
                File.Delete(sRequestPath)
            End If
            If File.Exists(sRequestPath) Then
                Return String.Empty
            End If
        Catch
            sRequestPath = String.Empty
        End Try

        If String.IsNullOrEmpty(sRequestPath) Then Return String.Empty

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oRequestRoot As Xml.XmlElement = oXmlDoc.CreateElement("Request")
        oXmlDoc.AppendChild(oRequestRoot)
        Dim oNewAttr As Xml.XmlAttribute = Nothing
        oNewAttr = oXmlDoc.CreateAttribute("request")
        oNewAttr.Value = "GetIMDocument"
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageserver")
        oNewAttr.Value = IManageServer
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageuser")
        oNewAttr.Value = IManageUser
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanagepassword")
        oNewAttr.Value = IManagePassword
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imdocid")
        oNewAttr.Value = sIMDocID
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("topath")
        oNewAttr.Value = sToPath
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)


        Try
            oXmlDoc.Save(sRequestPath)
        Catch
        End Try
        If File.Exists(sRequestPath) = False Then Return String.Empty

        oTempProcessArray = Nothing
        Try
            oExternalProcess = Process.Start(sIMHandlerFullPath)
            oExternalProcess.WaitForExit()
        Catch
        End Try
        If oExternalProcess IsNot Nothing Then
            Try
                oExternalProcess.Dispose()
            Catch
            End Try
        End If
        oExternalProcess = Nothing

        Try
            If File.Exists(sResponsePath) = False Then Return String.Empty
            If File.GetLastWriteTime(sResponsePath) < dCheckTime Then Return String.Empty
            oXmlDoc = New Xml.XmlDocument
            oXmlDoc.Load(sResponsePath)
            ' If the root is not Response, CType yields Nothing and reading Attributes throws.
            ' The Catch turns that into "".
            Dim oResponseAttr As Xml.XmlAttribute = CType(oXmlDoc.SelectSingleNode("Response"), Xml.XmlElement).Attributes.GetNamedItem("response")
            If oResponseAttr IsNot Nothing Then
                Return oResponseAttr.Value
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same exchange as GetIMDocument, with the request name CheckoutDocument. Returns the
    ''' response attribute, or "".
    ''' </summary>
    Public Shared Function CheckoutDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
        Const mscAppExeName As String = "IMHandler32.exe"
        Dim sIMHandlerFullPath As String = Path.Combine(Globals.S32BitPath(), mscAppExeName)
        Dim oExternalProcess As Process = Nothing
        Dim dCheckTime As Date = DateTime.Now
        Dim sRequestPath As String = String.Empty
        Dim sResponsePath As String = String.Empty
        Dim oTempProcessArray() As Process = Nothing
        Dim oProcessTag As Process = Nothing

        Try
            If File.Exists(sIMHandlerFullPath) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try

        Try
            oProcessTag = Process.GetCurrentProcess
        Catch
        End Try

        If oProcessTag IsNot Nothing Then
            Try
                oTempProcessArray = Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oTempProcessArray IsNot Nothing Then
                For Each oExternalProcess In oTempProcessArray
                    If oExternalProcess.SessionId = oProcessTag.SessionId Then
                        oExternalProcess.WaitForExit()
                        Try
                            oExternalProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                oExternalProcess = Nothing
            End If
        End If

        Try
            sRequestPath = Path.GetTempPath()
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sRequestPath = Path.Combine(sRequestPath, "IMHandler32")
            If Directory.Exists(sRequestPath) = False Then
                Directory.CreateDirectory(sRequestPath)
            End If
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sResponsePath = Path.Combine(sRequestPath, "Response.xml")
            sRequestPath = Path.Combine(sRequestPath, "Request.xml")
            If File.Exists(sRequestPath) Then
                File.SetAttributes(sRequestPath, FileAttributes.Normal)
                File.Delete(sRequestPath)
            End If
            If File.Exists(sRequestPath) Then
                Return String.Empty
            End If
        Catch
            sRequestPath = String.Empty
        End Try

        If String.IsNullOrEmpty(sRequestPath) Then Return String.Empty

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oRequestRoot As Xml.XmlElement = oXmlDoc.CreateElement("Request")
        oXmlDoc.AppendChild(oRequestRoot)
        Dim oNewAttr As Xml.XmlAttribute = Nothing
        oNewAttr = oXmlDoc.CreateAttribute("request")
        oNewAttr.Value = "CheckoutDocument"
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageserver")
        oNewAttr.Value = IManageServer
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageuser")
        oNewAttr.Value = IManageUser
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanagepassword")
        oNewAttr.Value = IManagePassword
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imdocid")
        oNewAttr.Value = sIMDocID
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("topath")
        oNewAttr.Value = sToPath
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)


        Try
            oXmlDoc.Save(sRequestPath)
        Catch
        End Try
        If File.Exists(sRequestPath) = False Then Return String.Empty

        oTempProcessArray = Nothing
        Try
            oExternalProcess = Process.Start(sIMHandlerFullPath)
            oExternalProcess.WaitForExit()
        Catch
        End Try
        If oExternalProcess IsNot Nothing Then
            Try
                oExternalProcess.Dispose()
            Catch
            End Try
        End If
        oExternalProcess = Nothing

        Try
            If File.Exists(sResponsePath) = False Then Return String.Empty
            If File.GetLastWriteTime(sResponsePath) < dCheckTime Then Return String.Empty
            oXmlDoc = New Xml.XmlDocument
            oXmlDoc.Load(sResponsePath)
            Dim oResponseAttr As Xml.XmlAttribute = CType(oXmlDoc.SelectSingleNode("Response"), Xml.XmlElement).Attributes.GetNamedItem("response")
            If oResponseAttr IsNot Nothing Then
                Return oResponseAttr.Value
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the store document number, or "" on any failure. An empty sTrackReference always
    ''' gives "", because sPath then stays empty. A record that already has an IMDocID returns
    ''' that ID without uploading again.
    ''' </summary>
    Public Shared Function StoreFile(sTrackReference As String) As String
        Dim sWorkFolder As String = ""

        'Modifications to support temporary working folder for IM Handler
        Try
            sWorkFolder = CreateATempFolder()
        Catch ex As Exception
        End Try

        Dim dsIMDocInfo As DataSet = Nothing
        Dim drIMDocInfo As DataRow = Nothing
        Dim sDocID As String = ""
        Dim sIMClass As String = DefaultIManageClass
        Dim sSubclass As String = ""
        Dim sFolder As String = DefaultIManageFolder
        Dim sPath As String = ""
        Dim sIMatter As String = ""
        Dim sDocDesc As String = ""
        Dim sDocClass As String = ""

        sDocID = ""
        sIMClass = ""
        sFolder = ""

        If sTrackReference <> "" Then
            Try
                dsIMDocInfo = Nothing
                drIMDocInfo = Nothing
                Try
                    dsIMDocInfo = DBCode.FillDataSetWithoutTransactionStayConnected("IMGetDocInfo", New String() {sTrackReference})
                    drIMDocInfo = dsIMDocInfo.Tables(0).Rows(0)
                Catch ex As Exception
                End Try
                Try
                    If Not drIMDocInfo Is Nothing Then
                        sPath = drIMDocInfo("FilePath").ToString
                        sIMatter = drIMDocInfo("IMatter").ToString
                        sDocID = drIMDocInfo("IMDocID").ToString
                        sDocDesc = drIMDocInfo("Document").ToString
                        sDocClass = drIMDocInfo("DOCCLASS").ToString
                        sIMClass = drIMDocInfo("IMCLASS").ToString
                        sFolder = drIMDocInfo("IMLOCATION").ToString

                        If drIMDocInfo.Table.Columns.Contains("IMSUBCLASS") Then
                            sSubclass = drIMDocInfo("IMSUBCLASS")
                        End If

                        drIMDocInfo = Nothing
                    End If
                Catch xObj As Exception
                End Try
                Try
                    If Not dsIMDocInfo Is Nothing Then
                        dsIMDocInfo.Dispose()
                        dsIMDocInfo = Nothing
                    End If
                Catch xObj As Exception
                End Try
                Dim bCheckTrue As Boolean = False

                ' A missing path, or a file that cannot be found, ends the call with "" before
                ' anything is uploaded.
                If Not String.IsNullOrEmpty(sPath) Then
                    Try
                        bCheckTrue = NetworkSecurity.FileExists(sPath)
                    Catch ex As Exception
                    End Try
                End If
                If bCheckTrue = False Then
                    Return ""
                End If
            Catch xObj As Exception
                If drIMDocInfo IsNot Nothing Then
                    drIMDocInfo = Nothing
                End If
                If dsIMDocInfo IsNot Nothing Then
                    Try
                        dsIMDocInfo.Dispose()
                    Catch ex As Exception
                    End Try
                    dsIMDocInfo = Nothing
                End If
                Return ""
            End Try
        End If

        ' This is the route that makes repeat calls cheap. Once StoreIMTrackRef has saved the
        ' number, the file is not uploaded a second time.
        If Not sDocID = "" Then
            Return sDocID
        End If

        If sPath = "" Then
            Return ""
        End If

        If String.IsNullOrEmpty(sIMatter) Then
            Return ""
        End If
        ' The matter must contain a dot, because it is split at the last one further down. For
        ' example, "1234.005" gives "1234" and "005", and "A.B.7" gives "A.B" and "7".
        If sIMatter.IndexOf(".") < 0 Then
            Return String.Empty
        End If

        ' DOCCLASS only has to be non-empty to get past this check. The class that is sent
        ' comes from IMCLASS.
        If sDocClass = "" Then
            Return ""
        End If

        ' The source is copied into the per-call work folder and the copy is uploaded, keeping
        ' the file name. For example, "\\srv\docs\Letter.docx" becomes "<work>\Letter.docx"
        ' and overwrites any file of that name. Each exception counts as one attempt, with 500
        ' ms between tries, so up to 10 failures take about 5 s. A path with no backslash is
        ' uploaded from where it is.
        If sPath.LastIndexOf("\") >= 0 Then
            Dim iIMCopyCount As Integer = 0
            Do While iIMCopyCount < 10
                Try
                    NetworkSecurity.FileCopy(sPath, sWorkFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1), True)
                    If NetworkSecurity.FileExists(sWorkFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)) = True Then
                        Exit Do
                    End If
                Catch ex As Exception
                    iIMCopyCount = iIMCopyCount + 1
                    Thread.Sleep(500)
                End Try
            Loop
            If NetworkSecurity.FileExists(sWorkFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)) = False Then
                Return ""
            Else
                sPath = sWorkFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)
            End If
        End If


        sDocDesc = sDocDesc

        'Set document description to supplied filename if document description if not supplied
        If sDocDesc = "" Then
            Try
                sDocDesc = sPath.Substring(0, sPath.LastIndexOf("."))
            Catch
                sDocDesc = sPath
            End Try

            Try
                sDocDesc = sDocDesc.Substring(sDocDesc.LastIndexOf("\") + 1)
            Catch
            End Try
        End If

        sDocClass = sIMClass

        Dim sIMClassFound As String = String.Empty
        Dim bFoundClass As Boolean = False

        ' A class listed in cIManageClassFolder is sent as it is. Otherwise, a class reference
        ' with an empty EvlavelClass supplies the class, and if there are several, the last
        ' one wins. "DOC" is used only when neither list matches.
        For Each oIMClass As cIManageClassFolder In cIManageClassFolder.ListIManageClassFolders()
            If oIMClass.IManageClass = sDocClass Then
                bFoundClass = True
                Exit For
            End If
        Next

        If bFoundClass = False Then
            For Each oIMClassRef As cIManageClassReference In cIManageClassReference.ListIManageClassReferences()
                If oIMClassRef.EvlavelClass = String.Empty Then
                    sDocClass = oIMClassRef.IManageClass
                    bFoundClass = True
                End If
            Next
        End If

        If bFoundClass = False Then
            sDocClass = "DOC"
        End If

        Dim sCreator As String = System.Environment.UserName
        Dim sIMFileExtension As String
        Try
            ' The extension is lowercased because SetProfileType matches lowercase strings
            ' only. With no dot, LastIndexOf gives -1, so the whole path is taken. That
            ' matches no case and gives an empty profile type.
            sIMFileExtension = sPath.Substring(sPath.LastIndexOf(".") + 1).ToLower
        Catch
            sIMFileExtension = ""
        End Try
        Dim sProfileType As String = ""
        sProfileType = SetProfileType(sIMFileExtension)
        Dim sMatterExtension As String
        Dim sMatterNum As String

        ' The earlier dot check means both Substring calls succeed here.
        Try
            sMatterExtension = sIMatter.Substring(sIMatter.LastIndexOf(".") + 1)
        Catch
            sMatterExtension = ""
        End Try
        Try
            sMatterNum = sIMatter.Substring(0, sIMatter.LastIndexOf("."))
        Catch
            sMatterNum = sIMatter
        End Try

        Dim sReturnDocNum As String = String.Empty

        'Store Document
        sReturnDocNum = DoStoreFile(sProfileType, sDocClass, sSubclass, sCreator, sMatterNum, sMatterExtension, sPath, sDocDesc, sFolder)

        If String.IsNullOrEmpty(sReturnDocNum) Then
            Return ""
        End If

        ' The number is recorded against the track reference so the IMDocID check above
        ' returns it next time.
        If sTrackReference <> "" Then
            DBCode.ExecuteNonQueryStayConnected("StoreIMTrackRef", New String() {sTrackReference, sReturnDocNum})
        End If

        Return sReturnDocNum

    End Function

    ''' <summary>
    ''' Parameters are positional. StoreFile passes the matter part before the last dot as
    ''' sClient and the part after it as sMatterNo. This is the only request that also sends
    ''' imanagedatabase. Returns the helper's response attribute, which StoreFile treats as the
    ''' new document number, or "".
    ''' </summary>
    Private Shared Function DoStoreFile(ByVal sProfileType As String, ByVal gsClass As String, ByVal sIMSubClass As String,
        ByVal sCreator As String, ByVal sClient As String, ByVal sMatterNo As String,
        ByVal gsPath As String, ByVal sDocDesc As String, ByVal sDestination As String) As String
        Const mscAppExeName As String = "IMHandler32.exe"
        Dim sIMHandlerFullPath As String = Path.Combine(Globals.S32BitPath(), mscAppExeName)
        Dim oExternalProcess As Process = Nothing
        Dim dCheckTime As Date = DateTime.Now
        Dim sRequestPath As String = String.Empty
        Dim sResponsePath As String = String.Empty
        Dim oTempProcessArray() As Process = Nothing
        Dim oProcessTag As Process = Nothing

        Try
            If File.Exists(sIMHandlerFullPath) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try

        Try
            oProcessTag = Process.GetCurrentProcess
        Catch
        End Try

        If oProcessTag IsNot Nothing Then
            Try
                oTempProcessArray = Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oTempProcessArray IsNot Nothing Then
                For Each oExternalProcess In oTempProcessArray
                    If oExternalProcess.SessionId = oProcessTag.SessionId Then
                        oExternalProcess.WaitForExit()
                        Try
                            oExternalProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                oExternalProcess = Nothing
            End If
        End If

        Try
            sRequestPath = Path.GetTempPath()
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sRequestPath = Path.Combine(sRequestPath, "IMHandler32")
            If Directory.Exists(sRequestPath) = False Then
                Directory.CreateDirectory(sRequestPath)
            End If
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sResponsePath = Path.Combine(sRequestPath, "Response.xml")
            sRequestPath = Path.Combine(sRequestPath, "Request.xml")
            If File.Exists(sRequestPath) Then
                File.SetAttributes(sRequestPath, FileAttributes.Normal)
                File.Delete(sRequestPath)
            End If
            If File.Exists(sRequestPath) Then
                Return String.Empty
            End If
        Catch
            sRequestPath = String.Empty
        End Try

        If String.IsNullOrEmpty(sRequestPath) Then Return String.Empty

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oRequestRoot As Xml.XmlElement = oXmlDoc.CreateElement("Request")
        oXmlDoc.AppendChild(oRequestRoot)
        Dim oNewAttr As Xml.XmlAttribute = Nothing
        oNewAttr = oXmlDoc.CreateAttribute("request")
        oNewAttr.Value = "StoreFile"
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageserver")
        oNewAttr.Value = IManageServer
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanagedatabase")
        oNewAttr.Value = IManageDatabase
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageuser")
        oNewAttr.Value = IManageUser
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanagepassword")
        oNewAttr.Value = IManagePassword
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("profiletype")
        oNewAttr.Value = sProfileType
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("class")
        oNewAttr.Value = gsClass
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imsubclass")
        oNewAttr.Value = sIMSubClass
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("creator")
        oNewAttr.Value = sCreator
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("client")
        oNewAttr.Value = sClient
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("matterno")
        oNewAttr.Value = sMatterNo
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("path")
        oNewAttr.Value = gsPath
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("docdesc")
        oNewAttr.Value = sDocDesc
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("destination")
        oNewAttr.Value = sDestination
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)

        Try
            oXmlDoc.Save(sRequestPath)
        Catch
        End Try
        If File.Exists(sRequestPath) = False Then Return String.Empty

        oTempProcessArray = Nothing
        Try
            oExternalProcess = Process.Start(sIMHandlerFullPath)
            oExternalProcess.WaitForExit()
        Catch
        End Try
        If oExternalProcess IsNot Nothing Then
            Try
                oExternalProcess.Dispose()
            Catch
            End Try
        End If
        oExternalProcess = Nothing

        Try
            If File.Exists(sResponsePath) = False Then Return String.Empty
            If File.GetLastWriteTime(sResponsePath) < dCheckTime Then Return String.Empty
            oXmlDoc = New Xml.XmlDocument
            oXmlDoc.Load(sResponsePath)
            Dim oResponseAttr As Xml.XmlAttribute = CType(oXmlDoc.SelectSingleNode("Response"), Xml.XmlElement).Attributes.GetNamedItem("response")
            If oResponseAttr IsNot Nothing Then
                Return oResponseAttr.Value
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the credentials passed in, not the stored IManageUser and IManagePassword, and does
    ''' not store them. Returns the helper's response attribute, or "".
    ''' </summary>
    Public Shared Function Logon(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String) As String
        Const mscAppExeName As String = "IMHandler32.exe"
        Dim sIMHandlerFullPath As String = Path.Combine(Globals.S32BitPath(), mscAppExeName)
        Dim oExternalProcess As Process = Nothing
        Dim dCheckTime As Date = DateTime.Now
        Dim sRequestPath As String = String.Empty
        Dim sResponsePath As String = String.Empty
        Dim oTempProcessArray() As Process = Nothing
        Dim oProcessTag As Process = Nothing

        Try
            If File.Exists(sIMHandlerFullPath) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try

        Try
            oProcessTag = Process.GetCurrentProcess
        Catch
        End Try

        If oProcessTag IsNot Nothing Then
            Try
                oTempProcessArray = Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oTempProcessArray IsNot Nothing Then
                For Each oExternalProcess In oTempProcessArray
                    If oExternalProcess.SessionId = oProcessTag.SessionId Then
                        oExternalProcess.WaitForExit()
                        Try
                            oExternalProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                oExternalProcess = Nothing
            End If
        End If

        Try
            sRequestPath = Path.GetTempPath()
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sRequestPath = Path.Combine(sRequestPath, "IMHandler32")
            If Directory.Exists(sRequestPath) = False Then
                Directory.CreateDirectory(sRequestPath)
            End If
            If Directory.Exists(sRequestPath) = False Then
                Return String.Empty
            End If
            sResponsePath = Path.Combine(sRequestPath, "Response.xml")
            sRequestPath = Path.Combine(sRequestPath, "Request.xml")
            If File.Exists(sRequestPath) Then
                File.SetAttributes(sRequestPath, FileAttributes.Normal)
                File.Delete(sRequestPath)
            End If
            If File.Exists(sRequestPath) Then
                Return String.Empty
            End If
        Catch
            sRequestPath = String.Empty
        End Try

        If String.IsNullOrEmpty(sRequestPath) Then Return String.Empty

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oRequestRoot As Xml.XmlElement = oXmlDoc.CreateElement("Request")
        oXmlDoc.AppendChild(oRequestRoot)
        Dim oNewAttr As Xml.XmlAttribute = Nothing
        oNewAttr = oXmlDoc.CreateAttribute("request")
        oNewAttr.Value = "Logon"
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageserver")
        oNewAttr.Value = sServer
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanageuser")
        oNewAttr.Value = sUser
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)
        oNewAttr = oXmlDoc.CreateAttribute("imanagepassword")
        oNewAttr.Value = sPassword
        oRequestRoot.Attributes.SetNamedItem(oNewAttr)


        Try
            oXmlDoc.Save(sRequestPath)
        Catch
        End Try
        If File.Exists(sRequestPath) = False Then Return String.Empty

        oTempProcessArray = Nothing
        Try
            oExternalProcess = Process.Start(sIMHandlerFullPath)
            oExternalProcess.WaitForExit()
        Catch
        End Try
        If oExternalProcess IsNot Nothing Then
            Try
                oExternalProcess.Dispose()
            Catch
            End Try
        End If
        oExternalProcess = Nothing

        Try
            If File.Exists(sResponsePath) = False Then Return String.Empty
            If File.GetLastWriteTime(sResponsePath) < dCheckTime Then Return String.Empty
            oXmlDoc = New Xml.XmlDocument
            oXmlDoc.Load(sResponsePath)
            Dim oResponseAttr As Xml.XmlAttribute = CType(oXmlDoc.SelectSingleNode("Response"), Xml.XmlElement).Attributes.GetNamedItem("response")
            If oResponseAttr IsNot Nothing Then
                Return oResponseAttr.Value
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Maps a lowercase file extension to the profile type sent to the helper. For example,
    ''' "docx" gives "WORDX" and "msg" gives "MIME". Unlisted or uppercase extensions give "".
    ''' </summary>
    Private Shared Function SetProfileType(ByVal sExtension As String)
        Dim DocType As String = ""

        Select Case sExtension
            Case "doc", "rtf"
                DocType = "WORD"
            Case "docx"
                DocType = "WORDX"
            Case "dot", "dotx"
                DocType = "WORDXT"
            Case "txt"
                DocType = "ANSI"
            Case "pdf"
                DocType = "ACROBAT"
            Case "gif"
                DocType = "GIF"
            Case "xls", "csv"
                DocType = "EXCEL"
            Case "xlsx"
                DocType = "EXCELX"
            Case "html", "htm"
                DocType = "HTML"
            Case "ppt"
                DocType = "PPT"
            Case "pptx"
                DocType = "PPTX"
            Case "jpg", "jpeg"
                DocType = "JPEG"
            Case "pub"
                DocType = "PUB"
            Case "vsd"
                DocType = "VISIO"
            Case "tif", "tiff"
                DocType = "TIFF"
            Case "bmp"
                DocType = "BMP"
            Case "xml"
                DocType = "XML"
            Case "wmf"
                DocType = "WMF"
            Case "msg"
                DocType = "MIME"
            Case "png"
                DocType = "PNG"
        End Select
        Return DocType
    End Function

    ''' <summary>
    ''' Builds %TEMP%\IMHandlerWrk\yyyyMMdd\HHmmss, for example a time folder "143205" for
    ''' 14:32:05. Two calls in the same second share one folder. If the date and time folders
    ''' cannot be set up, the plain temp path is returned instead.
    ''' </summary>
    Private Shared Function CreateATempFolder() As String

        Dim sWorkFolder As String = ""

        'Check for temporary working directory
        Dim sIMHandlerDate As String
        Dim sIMHandlerDateFolder As String
        Dim sIMHandlerTime As String

        'Check and create working directory

        sIMHandlerDate = DateTime.Today.ToString("yyyyMMdd")
        sIMHandlerTime = DateTime.Now.ToString("HHmmss")

        ' This runs outside the Try, so a failure to create IMHandlerWrk reaches the caller as
        ' an exception.
        If NetworkSecurity.DirectoryExists(Path.GetTempPath() & "IMHandlerWrk") = False Then
            NetworkSecurity.DirectoryCreate(Path.GetTempPath() & "IMHandlerWrk")
        End If

        'Check if there are working directories that should be cleaned up

        Try
            If NetworkSecurity.DirectoryGetDirectories(Path.GetTempPath() & "IMHandlerWrk").Length > 0 Then
                For Each sIMHandlerDateFolder In NetworkSecurity.DirectoryGetDirectories(Path.GetTempPath() & "IMHandlerWrk")
                    ' Any subfolder not named with today's date is deleted with everything in
                    ' it, which clears earlier days' work folders. Folders that cannot be
                    ' deleted are skipped.
                    If sIMHandlerDateFolder.Substring(sIMHandlerDateFolder.LastIndexOf("\") + 1) <> sIMHandlerDate Then
                        'Clean Up
                        Try
                            If NetworkSecurity.DirectoryExists(sIMHandlerDateFolder) = True Then
                                NetworkSecurity.DirectoryDelete(sIMHandlerDateFolder, True)
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            If Not NetworkSecurity.DirectoryExists(Path.GetTempPath() & "IMHandlerWrk\" & sIMHandlerDate) Then
                NetworkSecurity.DirectoryCreate(Path.GetTempPath() & "IMHandlerWrk\" & sIMHandlerDate)
            End If

            If Not NetworkSecurity.DirectoryExists(Path.GetTempPath() & "IMHandlerWrk\" & sIMHandlerDate & "\" & sIMHandlerTime) Then
                NetworkSecurity.DirectoryCreate(Path.GetTempPath() & "IMHandlerWrk\" & sIMHandlerDate & "\" & sIMHandlerTime)
            End If

            sWorkFolder = Path.GetTempPath() & "IMHandlerWrk\" & sIMHandlerDate & "\" & sIMHandlerTime
        Catch ex As Exception
        End Try

        ' Callers always get a folder path. A temp-root fallback means StoreFile copies
        ' straight into %TEMP%.
        If sWorkFolder = "" Then
            sWorkFolder = Path.GetTempPath()
        End If

        Return sWorkFolder
    End Function


End Class
