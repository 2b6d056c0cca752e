Imports System.IO
Imports System.Xml

''' <summary>
''' Shared Main handles exactly one request per run: it reads Request.xml from the IMHandler32 temp
''' subfolder and may write Response.xml there.
''' </summary>
Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Path of Response.xml. It is set in Main before any handler runs, and each handler exits
    ''' without writing while it is empty.
    ''' </summary>
    Shared msResponse As String = String.Empty
    ''' <summary>
    ''' The server, user, password and database are shared by all handlers. They are only
    ''' overwritten by non-empty request attributes, and an empty user selects integrated security
    ''' in every Connect call.
    ''' </summary>
    Shared msIManageServer As String = String.Empty
    Shared msIManageUser As String = String.Empty
    Shared msIManagePassword As String = String.Empty
    Shared msIManageDatabase As String = String.Empty

    ''' <summary>
    ''' WPF types require a single-threaded apartment thread.
    ''' </summary>
    <STAThread()>
    Friend Shared Sub Main()
        '=====================================================================
        ' Reads the request file, processes it and writes the response file.
        '=====================================================================
        '
        Dim sTempPath As String = String.Empty
        Dim sRequestFile As String = String.Empty
        Try
            '
            ' Get the TEMP folder for current user
            ' this will be like C:\Users\<username>\AppData\Local\Temp
            ' and is used because this is a well known folder that is available
            ' to all but this user only. And if running as service then to
            ' everyone including SYSTEM account.
            '
            ' If this folder does not exist then simply bail out.
            ' (it should always exist for any logged in user)
            '
            sTempPath = System.IO.Path.GetTempPath()
            If Not System.IO.Directory.Exists(sTempPath) Then
                Exit Sub
            Else
                '
                ' Look for folder IMHandler32 off that to store our
                ' request and response XML files in. Create folder
                ' if it does not exist...
                '
                sTempPath = System.IO.Path.Combine(sTempPath, "IMHandler32")
                ' CreateDirectory does not throw if the folder already exists. The second check
                ' covers a creation that silently did not happen.
                If Not System.IO.Directory.Exists(sTempPath) Then
                    System.IO.Directory.CreateDirectory(sTempPath)
                End If
                If Not System.IO.Directory.Exists(sTempPath) Then
                    ' Still not there? So give up
                    Exit Sub
                End If

                '
                ' Clear out any previous response
                '
                sRequestFile = System.IO.Path.Combine(sTempPath, "Response.xml")
                ' The old response is deleted before the request is read. Every handler exits
                ' without saving on failure, so a missing Response.xml is the only failure signal
                ' the caller gets, and a stale file must not be mistaken for a new result.
                Try
                    If System.IO.File.Exists(sRequestFile) Then
                        Try
                            ' File.Delete refuses read-only files, so the attributes are reset
                            ' first. A failure here is ignored and the delete is still attempted.
                            System.IO.File.SetAttributes(sRequestFile, System.IO.FileAttributes.Normal)
                        Catch ex As Exception
                        End Try
                        System.IO.File.Delete(sRequestFile)
                    End If
                Catch ex As Exception
                End Try
                '
                ' Flag the response file location
                '
                msResponse = sRequestFile

                '
                ' Now open the request file first
                '
                sRequestFile = System.IO.Path.Combine(sTempPath, "Request.xml")
                ' With no request there is nothing to do. The response file has already been
                ' removed, so the caller sees no result.
                If Not System.IO.File.Exists(sRequestFile) Then
                    Exit Sub
                End If
            End If


            '
            ' And process the request to our routines...
            '
            Dim oDoc As New XmlDocument
            ' With no resolver, DTDs or external entities referenced by the request file are not
            ' fetched while it loads.
            oDoc.XmlResolver = Nothing
            oDoc.Load(sRequestFile)
            Dim oRequest As XmlNode = Nothing
            ' The root element must be named exactly "Request" (XPath is case-sensitive).
            ' Otherwise nothing is processed and no response is written.
            oRequest = oDoc.SelectSingleNode("Request")
            If Not oRequest Is Nothing Then
                ProcessRequest(CType(oRequest, XmlElement))
            End If

        Catch ex As Exception
        Finally
            '
            ' Always attempt to delete the xml request file
            '
            Try
                ' Runs on every path, including failures, so a request file is processed at most
                ' once. If an exception occurs before sRequestFile is pointed at Request.xml, it
                ' still names Response.xml, and that file is the one removed here.
                If System.IO.File.Exists(sRequestFile) Then
                    System.IO.File.SetAttributes(sRequestFile, System.IO.FileAttributes.Normal)
                    System.IO.File.Delete(sRequestFile)
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Private Shared Sub ProcessRequest(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Processes a request to call other functions/sub etc.
        '=====================================================================
        '
        ' Get request name
        ' Next up we must have the request command and iManage 
        ' credentials (server and database at least... and user/password
        ' if the handler is set up that way)
        Dim oAttr As XmlAttribute = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("request")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If

        ' GetIManageCredentials always returns True as written, so this never exits. It must still
        ' run before dispatch, because every handler connects using the shared fields it fills.
        If Not GetIManageCredentials(oRequest) Then
            Exit Sub
        End If

        ' Request names are compared case-sensitively. An unknown name falls through every branch
        ' and leaves no response file.
        If oAttr.Value = "GetIMDocument" Then
            ' Copy an iManage document to a specified path...
            ' synchronous call here (Response file XML receives
            ' full path to file)
            GetIMDocumentCall(oRequest)

        ElseIf oAttr.Value = "CheckoutDocument" Then
            ' Checkout (and copy) an iManage document to a specified path...
            ' synchronous call here (Response file XML receives
            ' full path to file)
            CheckoutDocumentCall(oRequest)

        ElseIf oAttr.Value = "StoreFile" Then
            ' Store a file as an iManage document
            ' synchronous call here (Response file XML receives
            ' the import result)
            DoStoreFileCall(oRequest)

        ElseIf oAttr.Value = "ListIMDocs" Then
            ' Get list of iManage documents for an iManage matter
            ' synchronous call here (Response file XML receives
            ' results document)
            ListIMDocsCall(oRequest)

        ElseIf oAttr.Value = "Logon" Then
            ' Test that the handler can log on to iManage
            ' synchronous call here (Response file XML receives
            ' a "word"...)
            LogonCall(oRequest)

        End If

    End Sub

    ''' <summary>
    ''' Reads the four optional connection attributes. A missing or empty attribute leaves the
    ''' field's current value unchanged.
    ''' </summary>
    Private Shared Function GetIManageCredentials(ByVal oRequest As XmlElement) As Boolean
        '=====================================================================
        ' Extracts the iManage server, database and credentials
        ' from the XML Request element, if present.
        '=====================================================================
        '
        Dim oAttr As XmlAttribute = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imanageserver")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                msIManageServer = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imanagedatabase")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                msIManageDatabase = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imanageuser")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                msIManageUser = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imanagepassword")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                msIManagePassword = oAttr.Value
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Service handler for GetIMDocument. imdocid and topath must both be present and non-empty. On
    ''' success the response attribute holds the full path of the copied file; any failure leaves no
    ''' response.
    ''' </summary>
    Private Shared Sub GetIMDocumentCall(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Service handler for the GetIMDocument call
        '=====================================================================
        '
        Dim oAttr As XmlAttribute
        Dim sIMDocID As String = String.Empty
        Dim sToPath As String = String.Empty
        Dim sResponse As String = String.Empty

        ' Through Main this is always set before dispatch, so the check only matters for calls
        ' made any other way.
        If String.IsNullOrEmpty(msResponse) Then
            Exit Sub
        End If

        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imdocid")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sIMDocID = oAttr.Value
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("topath")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sToPath = oAttr.Value
        '
        ' OK so get a copy of the document now...
        '
        Try
            sResponse = GetIMDocument(sIMDocID, sToPath)
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(sResponse) Then
            Exit Sub
        End If
        '
        ' Build a XML response with the result set
        '
        Dim oDoc As New XmlDocument
        Dim oResponse As XmlElement = oDoc.CreateElement("Response")
        oDoc.AppendChild(oResponse)
        oAttr = oDoc.CreateAttribute("response")
        oAttr.Value = sResponse
        oResponse.Attributes.SetNamedItem(oAttr)
        oDoc.Save(msResponse)
    End Sub

    ''' <summary>
    ''' Copies the latest version of a document into sToPath and returns the full file path, or an
    ''' empty string on any failure.
    ''' </summary>
    Private Shared Function GetIMDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
        '=====================================================================
        ' Calls the iManage service over the currently logged in
        ' user (or server) running the service. So service must be run
        ' as user, not SYSTEM.
        '=====================================================================
        '
        If String.IsNullOrEmpty(sIMDocID) Then
            Return String.Empty
        End If
        ' "n/a" is treated the same as having no document id.
        If sIMDocID = "n/a" Then
            Return String.Empty
        End If

        Dim sCopyPath As String = ""
        '
        ' Connect to iManage database
        '
        Dim worksiteAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Try
            worksiteAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
            Return String.Empty
        End Try
        If worksiteAdapter Is Nothing Then
            Return String.Empty
        End If
        '
        Try
            ' With an empty user the password is ignored and integrated security is used.
            If String.IsNullOrEmpty(msIManageUser) Then
                ' No credentials given, rely on integrated security
                worksiteAdapter.Connect(msIManageServer)
            Else
                ' Credientials given instead
                worksiteAdapter.Connect(msIManageServer, msIManageUser, msIManagePassword)
            End If
        Catch ex As Exception
            ' Connect failed, so there is no session to disconnect.
            worksiteAdapter = Nothing
            Return String.Empty
        End Try
        '
        ' Create a request for the single document
        '
        Dim getCopyInput As PbsKeyhouseIntegration.Domain.GetCopyInput
        Try
            getCopyInput = New PbsKeyhouseIntegration.Domain.GetCopyInput()
        Catch ex As Exception
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return String.Empty
        End Try
        Try
            getCopyInput.DocumentId = sIMDocID
            getCopyInput.LatestVersion = True
            getCopyInput.Path = sToPath
        Catch ex As Exception
            getCopyInput = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return String.Empty
        End Try
        '
        ' Call the copy operation
        '
        Try
            ' If the first copy throws, one retry is made into a new subfolder of topath, named by
            ' a GUID with its dashes removed (32 hex characters). In that case the returned path
            ' points inside that subfolder, so callers must not assume the file lands directly in
            ' topath.
            sCopyPath = worksiteAdapter.GetCopy(getCopyInput).FilePath
        Catch ex As Exception
            'find different folder
            Try
                sToPath = sToPath + "\" + System.Guid.NewGuid.ToString.Replace("-", "")
                If Not System.IO.Directory.Exists(sToPath) Then
                    System.IO.Directory.CreateDirectory(sToPath)
                End If
                getCopyInput.Path = sToPath
                sCopyPath = worksiteAdapter.GetCopy(getCopyInput).FilePath
            Catch x As Exception
            End Try
        End Try
        getCopyInput = Nothing
        '
        ' Disconnect and clean up
        '
        Try
            worksiteAdapter.Disconnect()
        Catch ex As Exception
        End Try
        worksiteAdapter = Nothing

        Return sCopyPath

    End Function

    Private Shared Sub CheckoutDocumentCall(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Service handler for the CheckoutDocument call
        '=====================================================================
        '
        Dim oAttr As XmlAttribute
        Dim sIMDocID As String = String.Empty
        Dim sToPath As String = String.Empty
        Dim sResponse As String = String.Empty

        If String.IsNullOrEmpty(msResponse) Then
            Exit Sub
        End If

        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imdocid")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sIMDocID = oAttr.Value
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("topath")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sToPath = oAttr.Value
        '
        ' OK so call the check out document now...
        '
        Try
            sResponse = CheckoutDocument(sIMDocID, sToPath)
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(sResponse) Then
            Exit Sub
        End If
        '
        ' Build a XML response with the result set
        '
        Dim oDoc As New XmlDocument
        Dim oResponse As XmlElement = oDoc.CreateElement("Response")
        oDoc.AppendChild(oResponse)
        oAttr = oDoc.CreateAttribute("response")
        oAttr.Value = sResponse
        oResponse.Attributes.SetNamedItem(oAttr)
        oDoc.Save(msResponse)
    End Sub

    ''' <summary>
    ''' Checks out the latest version of a document and returns the FilePath reported by the
    ''' check-out, or an empty string on any failure.
    ''' </summary>
    Private Shared Function CheckoutDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
        '=====================================================================
        ' Calls the iManage service over the currently logged in
        ' user (or server) running the service. So service must be run
        ' as user, not SYSTEM.
        '
        ' NOTE: isn't currently used from within Worksite, instead iManage
        ' check outs are done directly. But kept for backup in case there
        ' are situations where MS Office (or group versions of files (WP etc.)
        ' cannot be done with direct native APIs.
        '=====================================================================
        '
        If String.IsNullOrEmpty(sIMDocID) Then
            Return ""
        End If
        If sIMDocID = "n/a" Then
            Return ""
        End If

        Dim sCopyPath As String = ""
        '
        ' Connect to iManage database
        '
        Dim worksiteAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Try
            worksiteAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
            Return ""
        End Try
        If worksiteAdapter Is Nothing Then
            Return ""
        End If
        '
        Try
            If String.IsNullOrEmpty(msIManageUser) Then
                ' No credentials given, rely on integrated security
                worksiteAdapter.Connect(msIManageServer)
            Else
                ' Credientials given instead
                worksiteAdapter.Connect(msIManageServer, msIManageUser, msIManagePassword)
            End If
        Catch ex As Exception
            worksiteAdapter = Nothing
            Return ""
        End Try
        '
        ' Create a request for the single document
        '
        Dim checkOutDocumentInput As PbsKeyhouseIntegration.Domain.CheckOutDocumentInput
        Dim checkOutDocumentOutput As PbsKeyhouseIntegration.Domain.CheckOutDocumentOutput
        Try
            checkOutDocumentInput = New PbsKeyhouseIntegration.Domain.CheckOutDocumentInput()
        Catch ex As Exception
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try
        Try
            checkOutDocumentInput.DocumentId = sIMDocID
            checkOutDocumentInput.IntegratedCheckout = True
            checkOutDocumentInput.LatestVersion = True
        Catch ex As Exception
            checkOutDocumentInput = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try
        '
        ' Call the check out operation
        '
        Try
            checkOutDocumentOutput = worksiteAdapter.CheckOutDocument(checkOutDocumentInput)
        Catch ex As Exception
            checkOutDocumentOutput = Nothing
            checkOutDocumentInput = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try

        sCopyPath = checkOutDocumentOutput.FilePath
        checkOutDocumentOutput = Nothing
        checkOutDocumentInput = Nothing
        '
        ' Disconnect and clean up
        '
        worksiteAdapter.Disconnect()
        worksiteAdapter = Nothing

        Return sCopyPath

    End Function

    ''' <summary>
    ''' Service handler for StoreFile. profiletype and class are required; every other attribute is
    ''' optional and defaults to an empty string. The file to import comes from "path", not
    ''' "topath".
    ''' </summary>
    Private Shared Sub DoStoreFileCall(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Service handler for the StoreFile call
        '=====================================================================
        '
        Dim oAttr As XmlAttribute
        Dim sProfileType As String = String.Empty
        Dim sClass As String = String.Empty
        Dim sIMSubClass As String = String.Empty
        Dim sCreator As String = String.Empty
        Dim sClient As String = String.Empty
        Dim sMatterNo As String = String.Empty
        Dim sToPath As String = String.Empty
        Dim sDocDesc As String = String.Empty
        Dim sDestination As String = String.Empty
        Dim sResponse As String = String.Empty

        If String.IsNullOrEmpty(msResponse) Then
            Exit Sub
        End If

        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("profiletype")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sProfileType = oAttr.Value
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("class")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sClass = oAttr.Value
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("imsubclass")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sIMSubClass = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("creator")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sCreator = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("client")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sClient = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("matterno")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sMatterNo = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("path")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sToPath = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("docdesc")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sDocDesc = oAttr.Value
            End If
        End If
        '
        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("destination")
        Catch ex As Exception
        End Try
        If Not oAttr Is Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sDestination = oAttr.Value
            End If
        End If
        '
        ' OK so store the file now...
        '
        Try
            sResponse = DoStoreFile(sProfileType, sClass, sIMSubClass, sCreator, sClient, sMatterNo, sToPath, sDocDesc, sDestination)
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(sResponse) Then
            Exit Sub
        End If
        '
        ' Build a XML response with the result set
        '
        Dim oDoc As New XmlDocument
        Dim oResponse As XmlElement = oDoc.CreateElement("Response")
        oDoc.AppendChild(oResponse)
        oAttr = oDoc.CreateAttribute("response")
        oAttr.Value = sResponse
        oResponse.Attributes.SetNamedItem(oAttr)
        oDoc.Save(msResponse)
    End Sub

    ''' <summary>
    ''' Imports gsPath with the given profile values and returns whatever ImportDocument returns.
    ''' Any failure before the import, or a thrown retry, returns an empty string.
    ''' </summary>
    Private Shared Function DoStoreFile(ByVal sProfileType As String,
                                        ByVal gsClass As String,
                                        ByVal sIMSubClass As String,
                                        ByVal sCreator As String,
                                        ByVal sClient As String,
                                        ByVal sMatterNo As String,
                                        ByVal gsPath As String,
                                        ByVal sDocDesc As String,
                                        ByVal sDestination As String) As String
        Dim sResponse As String
        '
        ' Connect to iManage database
        '
        Dim worksiteAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Try
            worksiteAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
        End Try
        If worksiteAdapter Is Nothing Then
            Return ""
        End If
        Try
            If String.IsNullOrEmpty(msIManageUser) Then
                ' No credentials given, rely on integrated security
                worksiteAdapter.Connect(msIManageServer)
            Else
                ' Credientials given instead
                worksiteAdapter.Connect(msIManageServer, msIManageUser, msIManagePassword)
            End If
        Catch ex As Exception
            worksiteAdapter = Nothing
            Return ""
        End Try

        '
        ' Create a list of attributes to be applied to the iManage
        ' document once it is imported.
        '
        Dim profileAttributes As PbsKeyhouseIntegration.Domain.ProfileDataItems = Nothing
        Try
            profileAttributes = New PbsKeyhouseIntegration.Domain.ProfileDataItems()
        Catch ex As Exception
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try
        If profileAttributes Is Nothing Then
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End If

        '
        ' Now add the client attributes and codes to the profile
        ' (the first attributes must be in this order: TypeId, ClassId, Author, Operator
        ' then iManage Sub-class if any
        '
        Try
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.TypeId, sProfileType)
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.ClassId, gsClass)
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Author, sCreator)
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Operator, sCreator)
            ' SubClassId is added only when given, so it stays after the four leading attributes
            ' and is never sent empty.
            If Not String.IsNullOrEmpty(sIMSubClass) Then
                profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.SubClassId, sIMSubClass)
            End If
        Catch ex As Exception
            profileAttributes = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try

        '
        ' Now add the document description
        '
        Try
            ' Description, client and matter are added even when empty, because their variables
            ' default to empty strings.
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Comment, sDocDesc)
            ' The client code goes in CustomText5 and the matter number in CustomText6.
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.CustomText5, sClient)
            profileAttributes.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.CustomText6, sMatterNo)
        Catch ex As Exception
            profileAttributes = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try

        '
        ' Set up the document import input
        '
        Dim iManageImportDocumentInput As PbsKeyhouseIntegration.Domain.ImportDocumentInput = Nothing
        Try
            iManageImportDocumentInput = New PbsKeyhouseIntegration.Domain.ImportDocumentInput()
        Catch ex As Exception
            profileAttributes = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try
        If iManageImportDocumentInput Is Nothing Then
            profileAttributes = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End If

        Try
            iManageImportDocumentInput.DatabaseName = msIManageDatabase
            iManageImportDocumentInput.FilePath = gsPath
            iManageImportDocumentInput.ProfileAttributes = profileAttributes
            iManageImportDocumentInput.DestinationFolderPath = sDestination
        Catch ex As Exception
            iManageImportDocumentInput = Nothing
            profileAttributes = Nothing
            worksiteAdapter.Disconnect()
            worksiteAdapter = Nothing
            Return ""
        End Try
        '
        ' Import it
        '
        sResponse = ""
        Try
            sResponse = worksiteAdapter.ImportDocument(iManageImportDocumentInput)
        Catch ex As Exception
        End Try
        ' Only one retry is made. If it throws, the function returns empty and no response is
        ' written. If it returns empty, the result is empty in the same way.
        If sResponse = "" Then
            ' filing failed - show the file save dialog and try once more
            ' not necessary to set properties (maybe they have been changed in the NRC) and would avoid full property assignment
            ' the first time but this code would be useful in case the filename is similar to an existing name in a different folder 
            ' and better in other scenarios (like different error codes returned which need different handling)
            iManageImportDocumentInput.ShowFileSaveDialog = True 'show message only
            iManageImportDocumentInput.WindowHandle = 0
            Try
                sResponse = worksiteAdapter.ImportDocument(iManageImportDocumentInput)
            Catch x As Exception
                sResponse = "Import failed." & x.ToString & ": " & x.Message
                iManageImportDocumentInput = Nothing
                profileAttributes = Nothing
                worksiteAdapter.Disconnect()
                worksiteAdapter = Nothing
                Return ""
            End Try
        End If
        iManageImportDocumentInput = Nothing
        profileAttributes = Nothing
        '
        ' Disconnect and clean up
        '
        worksiteAdapter.Disconnect()
        worksiteAdapter = Nothing

        Return sResponse

    End Function

    ''' <summary>
    ''' Service handler for ListIMDocs. Unlike the other handlers, once immatter is present it
    ''' always writes a response, so an empty IMDocs list covers both "no documents" and any failure
    ''' to connect or search.
    ''' </summary>
    Private Shared Sub ListIMDocsCall(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Service handler for the ListIMDocs call
        '=====================================================================
        '
        Dim oAttr As XmlAttribute
        Dim sIMMatter As String = String.Empty
        Dim oListDocument As XmlDocument = Nothing

        If String.IsNullOrEmpty(msResponse) Then
            Exit Sub
        End If

        oAttr = Nothing
        Try
            oAttr = oRequest.Attributes.GetNamedItem("immatter")
        Catch ex As Exception
        End Try
        If oAttr Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(oAttr.Value) Then
            Exit Sub
        End If
        sIMMatter = oAttr.Value
        '
        ' NB not known DMS message is
        ' "The IManage database is not defined as being available.  IMDocList"
        '
        Try
            oListDocument = ListIMDocs(sIMMatter)
        Catch ex As Exception
        End Try
        If Not oListDocument Is Nothing Then
            Try
                oListDocument.Save(msResponse)
            Catch ex As Exception
                ' If saving the real list fails, an empty IMDocs document is saved instead, so the
                ' caller still receives well-formed XML.
                oListDocument = New XmlDocument
                oListDocument.LoadXml("<IMDocs/>")
                oListDocument.Save(msResponse)
            End Try
        Else
            oListDocument = New XmlDocument
            oListDocument.LoadXml("<IMDocs/>")
            oListDocument.Save(msResponse)
        End If

    End Sub

    ''' <summary>
    ''' Expects immatter as "client.matter", split at the first dot. For example, "C100.0045" gives
    ''' client "C100" and matter "0045", and "A.B.C" gives client "A" and matter "B.C". With no dot,
    ''' IndexOf returns -1 and Substring(0, -1) throws, so the client code stays the whole value and
    ''' the matter code stays empty. Always returns a document with an IMDocs root, never Nothing.
    ''' </summary>
    Public Shared Function ListIMDocs(ByVal sIMMatter As String) As XmlDocument
        '=====================================================================
        ' Prepare list of iManage document profiles to send back to Worksite module
        ' iManage call do not currently implement user security, so 
        ' user names here always assumed to be trusted
        '=====================================================================
        '
        Dim sClientCode As String = ""
        Dim sMatterCode As String = ""
        Dim oListDocument As New XmlDocument
        Dim oRoot As XmlElement = oListDocument.CreateElement("IMDocs")
        oListDocument.AppendChild(oRoot)

        ' An empty matter returns the empty list without connecting.
        If String.IsNullOrEmpty(sIMMatter) Then
            Return oListDocument
        End If

        '
        ' Get client code and matter no
        '
        If sIMMatter = "" Then
            Return oListDocument
        End If
        sClientCode = sIMMatter
        Try
            sClientCode = sIMMatter.Substring(0, sIMMatter.IndexOf("."))
            sMatterCode = sIMMatter.Substring(sIMMatter.IndexOf(".") + 1)
        Catch ex As Exception
        End Try

        '
        ' Create a connection to the matter folder
        '
        Dim worksiteAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Try
            worksiteAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
        End Try
        If worksiteAdapter Is Nothing Then
            Return oListDocument
        End If

        Try
            If String.IsNullOrEmpty(msIManageUser) Then
                ' No credentials given, rely on integrated security
                worksiteAdapter.Connect(msIManageServer)
            Else
                ' Credientials given instead
                worksiteAdapter.Connect(msIManageServer, msIManageUser, msIManagePassword)
            End If
            '
            ' In case a big matter...
            '
            worksiteAdapter.MaxRowsForSearch = 9999
            worksiteAdapter.MaxRowsNonSearch = 9999
        Catch ex As Exception
            worksiteAdapter = Nothing
            Return oListDocument
        End Try

        Dim searchDocumentsByClientAndMatterInput As PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput
        Dim searchDocumentsOutput As PbsKeyhouseIntegration.Domain.Documents
        Try
            searchDocumentsByClientAndMatterInput = New PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput()
            searchDocumentsByClientAndMatterInput.Database = msIManageDatabase
            searchDocumentsByClientAndMatterInput.MatterId = sMatterCode
            searchDocumentsByClientAndMatterInput.ClientId = sClientCode
        Catch ex As Exception
            searchDocumentsByClientAndMatterInput = Nothing
            Try
                worksiteAdapter.Disconnect()
            Catch x As Exception
            End Try
            worksiteAdapter = Nothing
            Return oListDocument
        End Try
        '
        ' Get a list of documents for this matter
        '
        Try
            searchDocumentsOutput = worksiteAdapter.SearchDocumentsByClientAndMatter(searchDocumentsByClientAndMatterInput)
        Catch ex As Exception
            searchDocumentsByClientAndMatterInput = Nothing
            Try
                worksiteAdapter.Disconnect()
            Catch x As Exception
            End Try
            worksiteAdapter = Nothing
            Return oListDocument
        End Try

        searchDocumentsByClientAndMatterInput = Nothing
        Try
            worksiteAdapter.Disconnect()
        Catch ex As Exception
        End Try
        worksiteAdapter = Nothing
        '
        ' Now return the response
        ' Build a XML response with the list of iManage documents
        '
        Dim iDoc As Integer
        ' Each document has its own Try, so a bad entry is skipped instead of ending the list. The
        ' Doc element is appended before its attributes are set, so a failure part-way leaves a
        ' Doc carrying only the attributes added so far.
        For iDoc = 0 To searchDocumentsOutput.Count - 1
            Try
                Dim oDoc As PbsKeyhouseIntegration.Domain.Document
                oDoc = searchDocumentsOutput.Item(iDoc)
                Dim sDescription As String = ""
                Dim sFromAddress As String = ""
                Dim sToAddress As String = ""
                Dim sSentDateTime As String = ""
                Dim sDocumentDate As String = ""

                '
                ' Description
                '
                Try
                    sDescription = oDoc.Description.ToString
                Catch ex As Exception
                End Try
                '
                ' Need a date that can be default sorted with the most
                ' recent dates at the bottom, hence the format
                '
                Try
                    ' "HH" is 24-hour and all fields are zero-padded and fixed-width, so plain
                    ' text order follows time order. If formatting fails, DocumentDate is left
                    ' out.
                    sDocumentDate = Format(oDoc.FileModifyDate, "yyyyMMdd HH:mm:ss")
                Catch ex As Exception
                End Try

                Try
                    sFromAddress = ""
                    sToAddress = ""
                    sSentDateTime = ""
                    ' Only documents with type MIME and class E-MAIL (compared upper-cased) get
                    ' e-mail fields. All others get empty EmailFrom and EmailTo and no EmailSent.
                    If oDoc.TypeId.ToUpper = "MIME" Then
                        If oDoc.ClassId.ToUpper = "E-MAIL" Then
                            sFromAddress = oDoc.Custom13.ToString
                            ' Custom14 and Custom15 are joined with "; ", so "x" and "y" give "x;
                            ' y". If either is empty, the other is used alone.
                            Try
                                If oDoc.Custom14.ToString <> "" Then
                                    sToAddress = oDoc.Custom14
                                Else
                                    sToAddress = ""
                                End If
                            Catch x As Exception
                            End Try
                            If sToAddress = "" Then
                                sToAddress = ""
                            End If
                            Try
                                If Not String.IsNullOrEmpty(oDoc.Custom15) Then
                                    If Not sToAddress = "" Then
                                        sToAddress += "; "
                                    End If
                                    sToAddress += oDoc.Custom15
                                End If
                            Catch x As Exception
                            End Try
                            Try
                                sSentDateTime = Format(oDoc.Custom21.Value, "yyyyMMdd HH:mm:ss")
                            Catch x As Exception
                            End Try
                            ' Blank sender or recipient values are replaced by "[undisclosed]",
                            ' but only for e-mail documents.
                            If sFromAddress.Trim = "" Then
                                sFromAddress = "[undisclosed]"
                            End If
                            If sToAddress.Trim = "" Then
                                sToAddress = "[undisclosed]"
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' 
                ' Present and return all values from this DMS
                ' for Worksite to analyze and compare
                '
                Dim oElement As XmlElement = oListDocument.CreateElement("Doc")
                oRoot.AppendChild(oElement)
                Dim oAttr As XmlAttribute = oListDocument.CreateAttribute("DocId")
                oAttr.Value = oDoc.Id.ToString
                oElement.Attributes.Append(oAttr)

                oAttr = oListDocument.CreateAttribute("Description")
                oAttr.Value = sDescription
                oElement.Attributes.Append(oAttr)

                oAttr = oListDocument.CreateAttribute("ClassId")
                ' ClassId is written upper-cased while TypeId is written as returned, so consumers
                ' comparing TypeId must allow for case.
                oAttr.Value = oDoc.ClassId.ToUpper
                oElement.Attributes.Append(oAttr)

                oAttr = oListDocument.CreateAttribute("TypeId")
                oAttr.Value = oDoc.TypeId
                oElement.Attributes.Append(oAttr)

                oAttr = oListDocument.CreateAttribute("EmailFrom")
                oAttr.Value = sFromAddress
                oElement.Attributes.Append(oAttr)

                oAttr = oListDocument.CreateAttribute("EmailTo")
                oAttr.Value = sToAddress
                oElement.Attributes.Append(oAttr)

                ' EmailSent and DocumentDate are omitted when empty, whereas EmailFrom and EmailTo
                ' are always present, possibly empty.
                If Not sSentDateTime = "" Then
                    oAttr = oListDocument.CreateAttribute("EmailSent")
                    oAttr.Value = sSentDateTime
                    oElement.Attributes.Append(oAttr)
                End If

                If Not sDocumentDate = "" Then
                    oAttr = oListDocument.CreateAttribute("DocumentDate")
                    oAttr.Value = sDocumentDate
                    oElement.Attributes.Append(oAttr)
                End If

            Catch ex As Exception
            End Try

        Next

        Return oListDocument

    End Function

    ''' <summary>
    ''' Service handler for Logon. It writes "ok" when Connect succeeds and writes no response
    ''' otherwise.
    ''' </summary>
    Private Shared Sub LogonCall(ByVal oRequest As XmlElement)
        '=====================================================================
        ' Service handler for the Logon call
        '=====================================================================
        '
        Dim oAttr As XmlAttribute
        Dim sResponse As String = String.Empty

        If String.IsNullOrEmpty(msResponse) Then
            Exit Sub
        End If

        '
        ' Test that we can logon
        '
        Try
            sResponse = Logon()
        Catch ex As Exception
        End Try
        If Not String.IsNullOrEmpty(sResponse) Then
            '
            ' Build a XML response with the result
            '
            Dim oDoc As New XmlDocument
            Dim oResponse As XmlElement = oDoc.CreateElement("Response")
            oDoc.AppendChild(oResponse)
            oAttr = oDoc.CreateAttribute("response")
            oAttr.Value = sResponse
            oResponse.Attributes.SetNamedItem(oAttr)
            oDoc.Save(msResponse)
        End If

    End Sub

    ''' <summary>
    ''' Success means only that Connect did not throw; no document operation is tried.
    ''' </summary>
    Private Shared Function Logon() As String
        '=====================================================================
        ' Test logon to the iManage service.
        ' If can connect return "ok", else return empty string.
        '=====================================================================
        '
        ' Connect to iManage database
        '
        Dim worksiteAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Try
            worksiteAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
        End Try
        If worksiteAdapter Is Nothing Then
            Return String.Empty
        End If
        '
        Try
            If String.IsNullOrEmpty(msIManageUser) Then
                ' No credentials given, rely on integrated security
                worksiteAdapter.Connect(msIManageServer)
            Else
                ' Credientials given instead
                worksiteAdapter.Connect(msIManageServer, msIManageUser, msIManagePassword)
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Try
            worksiteAdapter.Disconnect()
        Catch ex As Exception
        End Try
        worksiteAdapter = Nothing

        Return "ok"

    End Function

    ''' <summary>
    ''' Builds a new AssemblyInfo for the executing assembly on every read.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
