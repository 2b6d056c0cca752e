' Loads case brief records from the database and wraps each row in a BriefInfo, then finds and
' opens the brief's generated PDF, Word or XML document. The factory overloads build a small
' <briefs> XML request, either by ID or by matter. ListBriefs sends it to a stored procedure, and
' GetBriefs(DataSet) maps the first result table to objects. The version properties and OpenDoc
' ask GetBriefLocation for a BriefID/DocumentType pair, then check the file on a share, through a
' tracked reference, or as a blob named from the current matter and brief ID, depending on
' Globals.UseAzureBlobStorage. OpenDoc falls back through other extensions, the PDF and the XML
' version, and can offer to convert the PDF.
Imports DorreRa.ResCode
Imports System.IO
Imports KHSkins
Imports KHNetworkSecurity
Imports System.Linq
Imports System.Xml
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Collections.Generic
Imports LanneVan

''' <summary>
''' One brief row plus lookups of its generated documents. Each version property runs a fresh
''' database query and existence check on every read, so nothing about the files is cached.
''' </summary>
Public Class BriefInfo
    Public Property ID As Integer
    Public Property TITLE As String
    Public Property DESCRIPTION As String
    ''' <summary>
    ''' Only zero is treated as open by OpenOrClosed; any other value shows the closed icon.
    ''' </summary>
    Public Property Finalised As Integer
    Public Property CreationDate As DateTime
    Public Property PublishDate As DateTime
    Public Property Location As String
    Public Property Author As String
    Public Property ActionID As Integer
    Public Property MatterUniqueID As Integer
    Public Property MatterCode As String
    Public Property MatterDescription As String

    ''' <summary>
    ''' GetBriefs(DataSet) never sets this, so objects built by the factories here have it as
    ''' Nothing.
    ''' </summary>
    Public Property oSections As List(Of BriefSectionItem)

#Region "Factory Methods"
    ''' <summary>
    ''' Returns the first brief matching nID, or Nothing. The request sent is
    ''' &lt;briefs&gt;&lt;ID&gt;nID&lt;/ID&gt;&lt;/briefs&gt;, for example
    ''' &lt;briefs&gt;&lt;ID&gt;42&lt;/ID&gt;&lt;/briefs&gt; for nID 42.
    ''' </summary>
    Public Shared Function GetBrief(ByVal nID As Integer) As BriefInfo
        Dim oParent As XmlElement = Nothing
        Dim oChild As XmlElement = Nothing
        Try

            Dim oDoc As New XmlDocument

            oParent = oDoc.CreateElement("briefs")
            oDoc.AppendChild(oParent)

            oChild = oDoc.CreateElement("ID")
            oChild.InnerText = nID.ToString
            oParent.AppendChild(oChild)

            ' GetBriefs(XmlDocument) returns an empty list rather than Nothing when there is no
            ' match or the query fails, so the (0) index throws and the Catch turns that into
            ' Nothing.
            GetBrief = GetBriefs(oDoc)(0)

        Catch ex As Exception
            GetBrief = Nothing
        Finally
            oChild = Nothing
            oParent = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the XML request and maps the result. Any failure gives an empty list, never Nothing,
    ''' and the DataSet is always disposed here once the rows have been copied into objects.
    ''' </summary>
    Friend Shared Function GetBriefs(ByVal oXML As XmlDocument) As List(Of BriefInfo)
        Dim oDS As System.Data.DataSet = Nothing

        Try
            Dim oCases As New List(Of BriefInfo)

            oDS = ListBriefs(oXML)
            ' Return inside Try still runs the Finally, so the DataSet is disposed after
            ' GetBriefs(DataSet) has read it. If ListBriefs returned Nothing, the inner call fails
            ' on Tables and yields an empty list.
            Return GetBriefs(oDS)
        Catch ex As Exception
            GetBriefs = New List(Of BriefInfo)
        Finally
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Maps every row of the first table to a BriefInfo by column name. Values are read through
    ''' late-bound Object access and converted on assignment.
    ''' </summary>
    Friend Shared Function GetBriefs(ByVal oDS As DataSet) As List(Of BriefInfo)
        Dim oBriefs As List(Of BriefInfo) = Nothing

        ' A missing table, a missing column or a value that cannot convert (such as a database
        ' null in a non-string column) throws. The Catch then returns an empty list, dropping rows
        ' already read.
        Try
            oBriefs = New List(Of BriefInfo)
            With oDS.Tables(0)
                Dim oRows As System.Data.DataRowCollection = .Rows
                Dim oRow As Object

                For Each oRow In oRows
                    Dim oNew As New BriefInfo

                    oNew.ID = oRow.Item("ID")
                    ' TITLE and DESCRIPTION go through ToString, so a database null becomes an
                    ' empty string here. The later string columns are assigned directly instead.
                    oNew.TITLE = oRow.item("TITLE").ToString
                    oNew.DESCRIPTION = oRow.item("DESCRIPTION").ToString
                    oNew.Finalised = oRow.item("Finalised")
                    oNew.CreationDate = oRow.item("CreationDate")
                    oNew.PublishDate = oRow.item("PublishDate")
                    oNew.Location = oRow.item("Location")
                    oNew.Author = oRow.item("Author")
                    oNew.ActionID = oRow.item("ActionID")
                    oNew.MatterUniqueID = oRow.item("MatterUniqueID")
                    oNew.MatterCode = oRow.item("MatterCode")
                    oNew.MatterDescription = oRow.item("MatterDescription")

                    oBriefs.Add(oNew)
                Next
            End With
            Return oBriefs
        Catch ex As Exception
            oBriefs = New List(Of BriefInfo)
            Return oBriefs
        End Try
    End Function

    ''' <summary>
    ''' Lists all briefs for a matter by sending &lt;briefs matter="sMatter"/&gt;. It returns
    ''' Nothing if building the request fails, while the inner overload itself returns an empty list
    ''' on query failure.
    ''' </summary>
    Friend Shared Function GetBriefs(ByVal sMatter As String) As List(Of BriefInfo)
        Dim oParent As XmlElement = Nothing
        Dim oChild As XmlAttribute = Nothing
        Try
            Dim oDoc As New XmlDocument
            oParent = oDoc.CreateElement("briefs")
            oDoc.AppendChild(oParent)
            oChild = oDoc.CreateAttribute("matter")
            oChild.Value = sMatter
            ' The matter goes in as an attribute, not a child element as in GetBrief, which is how
            ' the request marks it as a by-matter lookup.
            oParent.Attributes.SetNamedItem(oChild)
            GetBriefs = GetBriefs(oDoc)
        Catch ex As Exception
            GetBriefs = Nothing
        Finally
            oChild = Nothing
            oParent = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same matter request as GetBriefs(String) but hands back the raw DataSet. The caller owns it
    ''' and must dispose it; on failure the result is Nothing.
    ''' </summary>
    Friend Shared Function ListBriefs(ByVal sMatter As String) As DataSet
        Dim oParent As XmlElement = Nothing
        Dim oChild As XmlAttribute = Nothing
        Try
            Dim oDoc As New XmlDocument
            oParent = oDoc.CreateElement("briefs")
            oDoc.AppendChild(oParent)
            oChild = oDoc.CreateAttribute("matter")
            oChild.Value = sMatter
            oParent.Attributes.SetNamedItem(oChild)
            ListBriefs = ListBriefs(oDoc)
        Catch ex As Exception
            ListBriefs = Nothing
        Finally
            oChild = Nothing
            oParent = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends the whole request document as the single XML parameter of the stored procedure. It
    ''' returns the filled DataSet, or Nothing after disposing any partial result when the call
    ''' throws.
    ''' </summary>
    Private Shared Function ListBriefs(ByVal oXML As XmlDocument) As DataSet
        Dim oParam As System.Data.OleDb.OleDbParameter = Nothing
        Dim oParams() As System.Data.OleDb.OleDbParameter = Nothing
        Dim oDS As DataSet = Nothing

        Try
            ' Size -1 declares an unbounded wide-string parameter, so a long XML request is not
            ' truncated.
            oParam = New System.Data.OleDb.OleDbParameter("XML", OleDb.OleDbType.VarWChar, -1)
            ' InnerXml is the serialized document without an XML declaration, for example <briefs
            ' matter="M1" />.
            oParam.Value = oXML.InnerXml

            oParams = New System.Data.OleDb.OleDbParameter() {oParam}

            oDS = DBCode.moKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPCaseBriefsXML]", oParams, True)
            Return oDS

        Catch ex As Exception
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch ex2 As Exception
                End Try
                oDS = Nothing
            End If

        Finally
            oParams = Nothing
            oParam = Nothing
        End Try
        ' Reached only after the Catch, where oDS has been set to Nothing, so failures return
        ' Nothing.
        Return oDS
    End Function
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Shared caches for the lock images, loaded on first access and then reused by every
    ''' BriefInfo. The culture name is read only on that first load.
    ''' </summary>
    Private Shared moOpenIcon As BitmapImage
    Private Shared moClosedIcon As BitmapImage
    Public Shared ReadOnly Property OpenIcon As BitmapImage
        Get
            If moOpenIcon Is Nothing Then
                moOpenIcon = ResCode.GetPNGBitmapImage("lockopen40", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moOpenIcon
        End Get
    End Property
    Public Shared ReadOnly Property ClosedIcon As BitmapImage
        Get
            If moClosedIcon Is Nothing Then
                moClosedIcon = ResCode.GetPNGBitmapImage("lockclosed40", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moClosedIcon
        End Get
    End Property
    ''' <summary>
    ''' Per-instance cache. Once set, changing Finalised later does not change the icon this object
    ''' returns.
    ''' </summary>
    Private moOpenOrClosedIcon As BitmapImage
    Public ReadOnly Property OpenOrClosed As BitmapImage
        Get
            If moOpenOrClosedIcon IsNot Nothing Then
                Return moOpenOrClosedIcon
            End If
            Select Case Me.Finalised
                Case 0
                    moOpenOrClosedIcon = BriefInfo.OpenIcon
                Case Else
                    moOpenOrClosedIcon = BriefInfo.ClosedIcon
            End Select
            Return moOpenOrClosedIcon
        End Get
    End Property
    ''' <summary>
    ''' True when any of the three generated documents can be found. It checks PDF, then Word, then
    ''' XML, stopping at the first hit, so it can cost up to three database queries plus file or
    ''' blob checks.
    ''' </summary>
    Public ReadOnly Property Generated As Boolean
        Get
            If Not String.IsNullOrEmpty(PDFVersion) Then
                Return True
            ElseIf Not String.IsNullOrEmpty(WordVersion) Then
                Return True
            ElseIf Not String.IsNullOrEmpty(XMLVersion) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored path of the Word document if it exists, otherwise an empty string. A
    ''' missing location row, a failed query or any error during the check all give an empty string.
    ''' </summary>
    Public ReadOnly Property WordVersion As String
        Get
            Dim sFilePath As String = String.Empty
            Dim nTrackReference As Integer = 0

            Dim oParams() As System.Data.OleDb.OleDbParameter = {
                New System.Data.OleDb.OleDbParameter("BriefID", System.Data.OleDb.OleDbType.Integer) With {.Value = Me.ID},
                New System.Data.OleDb.OleDbParameter("DocumentType", System.Data.OleDb.OleDbType.Integer) With {.Value = CInt(BriefInfo.BriefDocType.Word)}
            }

            Dim oDs As DataSet = Nothing

            Try
                ' A query failure is swallowed and leaves oDs Nothing, which leads to the
                ' empty-string result below.
                oDs = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), oParams, True)
            Catch
            End Try

            If oDs IsNot Nothing Then
                If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is used. A database null in FilePath or TrackReference
                    ' would throw here, outside any Try, and propagate to the caller.
                    sFilePath = oDs.Tables(0).Rows(0)("FilePath")
                    nTrackReference = oDs.Tables(0).Rows(0)("TrackReference")
                End If
                Try
                    oDs.Dispose()
                Catch
                End Try
                oDs = Nothing
            End If

            If String.IsNullOrEmpty(sFilePath) Then
                Return String.Empty
            Else
                Try
                    ' The file share is checked when Azure is off. In Azure mode a zero track
                    ' reference checks the blob, and a nonzero reference is checked through the
                    ' tracked overload, as in PDFVersion.
                    If Not Globals.UseAzureBlobStorage Then
                        If NetworkSecurity.FileExists(sFilePath) Then
                            Return sFilePath
                        End If
                    Else
                        If nTrackReference = 0 Then
                            ' The blob name uses the main window's current matter and this brief's
                            ' ID plus the stored file's extension. For example, matter 57, ID 12
                            ' and "...\Brief.docx" give "57\12.docx". It does not use this
                            ' object's MatterUniqueID property.
                            If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & IO.Path.GetExtension(sFilePath), Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                Return sFilePath
                            End If
                        Else
                            If NetworkSecurity.FileExists(nTrackReference, 0, sFilePath) Then
                                Return sFilePath
                            End If
                        End If
                    End If
                    Return String.Empty
                Catch
                    Return String.Empty
                End Try
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same lookup and existence rules as WordVersion, with DocumentType PDF. In blob mode the name
    ''' always ends in ".pdf" whatever the stored extension.
    ''' </summary>
    Public ReadOnly Property PDFVersion As String
        Get
            Dim sFilePath As String = String.Empty
            Dim nTrackReference As Integer = 0

            Dim oParams() As System.Data.OleDb.OleDbParameter = {
                New System.Data.OleDb.OleDbParameter("BriefID", System.Data.OleDb.OleDbType.Integer) With {.Value = Me.ID},
                New System.Data.OleDb.OleDbParameter("DocumentType", System.Data.OleDb.OleDbType.Integer) With {.Value = CInt(BriefInfo.BriefDocType.PDF)}
            }

            Dim oDs As DataSet = Nothing

            Try
                oDs = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), oParams, True)
            Catch
            End Try

            If oDs IsNot Nothing Then
                If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                    sFilePath = oDs.Tables(0).Rows(0)("FilePath")
                    nTrackReference = oDs.Tables(0).Rows(0)("TrackReference")
                End If
                Try
                    oDs.Dispose()
                Catch
                End Try
                oDs = Nothing
            End If

            If String.IsNullOrEmpty(sFilePath) Then
                Return String.Empty
            Else
                Try
                    If Not Globals.UseAzureBlobStorage Then
                        If NetworkSecurity.FileExists(sFilePath) Then
                            Return sFilePath
                        End If
                    Else
                        If nTrackReference = 0 Then
                            ' For matter 57 and ID 12 the blob checked is "57\12.pdf"; the
                            ' returned value is still the path from the database row.
                            If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & ".pdf", Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                Return sFilePath
                            End If
                        Else
                            If NetworkSecurity.FileExists(nTrackReference, 0, sFilePath) Then
                                Return sFilePath
                            End If
                        End If
                    End If
                    Return String.Empty
                Catch
                    Return String.Empty
                End Try
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same lookup and existence rules as WordVersion, with DocumentType XML and a blob name ending
    ''' in ".xml".
    ''' </summary>
    Public ReadOnly Property XMLVersion As String
        Get
            Dim sFilePath As String = String.Empty
            Dim nTrackReference As Integer = 0

            Dim oParams() As System.Data.OleDb.OleDbParameter = {
                New System.Data.OleDb.OleDbParameter("BriefID", System.Data.OleDb.OleDbType.Integer) With {.Value = Me.ID},
                New System.Data.OleDb.OleDbParameter("DocumentType", System.Data.OleDb.OleDbType.Integer) With {.Value = CInt(BriefInfo.BriefDocType.XML)}
            }

            Dim oDs As DataSet = Nothing

            Try
                oDs = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), oParams, True)
            Catch
            End Try

            If oDs IsNot Nothing Then
                If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                    sFilePath = oDs.Tables(0).Rows(0)("FilePath")
                    nTrackReference = oDs.Tables(0).Rows(0)("TrackReference")
                End If
                Try
                    oDs.Dispose()
                Catch
                End Try
                oDs = Nothing
            End If

            If String.IsNullOrEmpty(sFilePath) Then
                Return String.Empty
            Else
                Try
                    If Not Globals.UseAzureBlobStorage Then
                        If NetworkSecurity.FileExists(sFilePath) Then
                            Return sFilePath
                        End If
                    Else
                        If nTrackReference = 0 Then
                            If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & ".xml", Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                Return sFilePath
                            End If
                        Else
                            If NetworkSecurity.FileExists(nTrackReference, 0, sFilePath) Then
                                Return sFilePath
                            End If
                        End If
                    End If
                    Return String.Empty
                Catch
                    Return String.Empty
                End Try
            End If
        End Get
    End Property
    ''' <summary>
    ''' Derives the brief's folder by dropping the extension from Location. For example,
    ''' "C:\Briefs\B12.xml" becomes "C:\Briefs\B12". It returns that path only if the directory
    ''' exists, and an empty string otherwise.
    ''' </summary>
    Public ReadOnly Property Folder As String
        Get
            Dim sFolderPath As String = Me.Location
            Try
                ' If Location is Nothing or not a valid path, Combine throws and the unchanged
                ' Location is tested instead.
                sFolderPath = Path.Combine(Path.GetDirectoryName(Me.Location), Path.GetFileNameWithoutExtension(Me.Location))
            Catch
            End Try
            Try
                If NetworkSecurity.DirectoryExists(sFolderPath) Then
                    Return sFolderPath
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' These values are sent as the DocumentType parameter of GetBriefLocation, so they must match
    ''' the document types stored in the database.
    ''' </summary>
    Public Enum BriefDocType
        PDF = 1
        Word = 2
        XML = 3
    End Enum
    ''' <summary>
    ''' Obtains access through FileGetFolderAccess using a brief.xml path inside the folder, then
    ''' hands the folder to the shell to open. The access call comes first so the folder is
    ''' reachable when Process.Start runs.
    ''' </summary>
    Public Shared Sub OpenBriefFolder(ByVal sLocation As String, o_me As Window)
        NetworkSecurity.FileGetFolderAccess(Path.Combine(sLocation, "brief.xml"))
        Process.Start(sLocation)
    End Sub
    ''' <summary>
    ''' Opens the requested document, falling back in order: the stored path, .docx/.doc variants,
    ''' the PDF (with an offer to convert it for the Word member), and finally the XML version. A
    ''' PDF or Word request recurses at most once, into XML. An XML request ends with a "cannot
    ''' find" message.
    ''' </summary>
    Public Sub OpenDoc(ByVal nType As BriefDocType, o_ME As Window)
        Dim sFilePath As String = String.Empty
        Dim sWordFilePath As String = String.Empty
        Dim sExtension As String = String.Empty
        Dim nTrackReference As Integer = 0
        Dim nWordTrackReference As Integer = 0

        Dim oParams() As System.Data.OleDb.OleDbParameter = {
                New System.Data.OleDb.OleDbParameter("BriefID", System.Data.OleDb.OleDbType.Integer) With {.Value = Me.ID},
                New System.Data.OleDb.OleDbParameter("DocumentType", System.Data.OleDb.OleDbType.Integer) With {.Value = CInt(nType)}
            }

        Dim oDs As DataSet = Nothing

        Try
            oDs = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), oParams, True)
        Catch
        End Try

        If oDs IsNot Nothing Then
            If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                sFilePath = oDs.Tables(0).Rows(0)("FilePath")
                ' sExtension comes only from the requested type's own row. If that row is missing
                ' and the PDF path is substituted below, the extension stays empty and the .doc
                ' rename is skipped.
                sExtension = Path.GetExtension(sFilePath).ToLower
                nTrackReference = oDs.Tables(0).Rows(0)("TrackReference")
            End If
            Try
                oDs.Dispose()
            Catch
            End Try
            oDs = Nothing
        End If

        ' sWordFilePath and nWordTrackReference hold the PDF location in every case. For a PDF
        ' request the path is simply copied and the track reference stays zero.
        If nType = BriefDocType.PDF Then
            sWordFilePath = sFilePath
        Else
            oParams = {
                New System.Data.OleDb.OleDbParameter("BriefID", System.Data.OleDb.OleDbType.Integer) With {.Value = Me.ID},
                New System.Data.OleDb.OleDbParameter("DocumentType", System.Data.OleDb.OleDbType.Integer) With {.Value = CInt(BriefDocType.PDF)}
            }

            oDs = Nothing

            Try
                oDs = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), oParams, True)
            Catch
            End Try

            If oDs IsNot Nothing Then
                If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                    sWordFilePath = oDs.Tables(0).Rows(0)("FilePath")
                    nWordTrackReference = oDs.Tables(0).Rows(0)("TrackReference")
                End If
                Try
                    oDs.Dispose()
                Catch
                End Try
                oDs = Nothing
            End If
        End If

        ' A missing Word or XML location falls back to the PDF path. For example, an XML request
        ' with no XML row but a PDF row at "...\B12.pdf" ends up launching that PDF.
        If String.IsNullOrEmpty(sFilePath) AndAlso nType <> BriefDocType.PDF Then
            sFilePath = sWordFilePath
        End If
        If String.IsNullOrEmpty(sFilePath) Then
            If nType <> BriefDocType.XML Then
                ' Re-enters with XML. That call looks up the XML and PDF rows itself and shows the
                ' message if neither exists, so recursion stops there.
                OpenDoc(BriefDocType.XML, o_ME)
            Else
                Dim aokButsArray As New List(Of String)()
                aokButsArray.Add(KHSkin.GetResourceString("OkButton"))
                Dim result As Integer = Globals.ShowMessage(o_ME, ResCode.GetResourceString("CannotFindBriefDocument"), ResCode.GetResourceString("CannotFindBriefDocumentHeader"), MessageDialog.IconType.Exclamation, aokButsArray, Nothing, 1)
            End If
        Else
            If sExtension = ".doc" Then
                ' A stored ".doc" path is tried first as ".docx". The ".doc" name is retried below
                ' only if the ".docx" file is absent.
                sFilePath = Path.Combine(Path.GetDirectoryName(sFilePath), Path.GetFileNameWithoutExtension(sFilePath) & ".docx")
            End If

            ' File-share mode tests paths directly. The Else branch copies or downloads into a
            ' temp folder and launches that copy.
            If Not Globals.UseAzureBlobStorage Then
                If NetworkSecurity.FileExists(sFilePath) Then
                    Globals.LaunchDocument(sFilePath, o_ME)
                Else
                    If NetworkSecurity.FileExists(Path.Combine(Path.GetDirectoryName(sFilePath), Path.GetFileNameWithoutExtension(sFilePath) & ".doc")) Then
                        sFilePath = Path.Combine(Path.GetDirectoryName(sFilePath), Path.GetFileNameWithoutExtension(sFilePath) & ".doc")
                        Globals.LaunchDocument(sFilePath, o_ME)
                    Else
                        If nType = BriefDocType.Word AndAlso nType = BriefDocType.Word Then
                            Dim aButList As New List(Of String)()
                            Dim nCancel As Integer
                            Dim nWordExists As Integer
                            Dim sMessage As String = String.Empty
                            aButList.Add(ResCode.GetResourceString("NoWordVersionOfBriefOpenPDF"))
                            ' On a 64-bit OS three captions are added (open PDF, convert PDF,
                            ' cancel). nCancel = 2 routes the second result to conversion and
                            ' nWordExists = 3 just returns. On 32-bit only open and cancel are
                            ' offered, and nWordExists = 2 returns.
                            If Environment.Is64BitOperatingSystem Then
                                nCancel = 2
                                nWordExists = 3
                                sMessage = ResCode.GetResourceString("NoWordVersionOfBrief64")
                                aButList.Add(ResCode.GetResourceString("NoWordVersionOfBriefConvertPDF"))
                            Else
                                nCancel = 0
                                nWordExists = 2
                                sMessage = ResCode.GetResourceString("NoWordVersionOfBrief32")
                            End If
                            aButList.Add(KHSkin.GetResourceString("CancelButton"))

                            Dim nResult As Integer = Globals.ShowMessage(o_ME, sMessage, _
                                        ResCode.GetResourceString("NoWordVersionOfBriefHeader"), _
                                        MessageDialog.IconType.Question, _
                                        aButList, Nothing, 1)

                            ' Result 1 opens the PDF, taken from sWordFilePath, and stops.
                            ' Unmatched results return without trying XML.
                            If nResult = 1 Then
                                sFilePath = sWordFilePath
                                Globals.LaunchDocument(sFilePath, o_ME)
                                Return
                            ElseIf nResult = nWordExists Then
                                Return
                            ElseIf nResult = nCancel Then
                                Dim sNewWordPath As String = String.Empty
                                '==============pdf
                                If Environment.Is64BitOperatingSystem Then
                                    Dim oldCursors As System.Windows.Input.Cursor = Nothing

                                    Try
                                        Try
                                            oldCursors = System.Windows.Input.Mouse.OverrideCursor
                                            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                                        Catch
                                        End Try

                                        sNewWordPath = Globals.ConvertPDFToWord64Bit(sWordFilePath)
                                    Catch
                                    Finally
                                        System.Windows.Input.Mouse.OverrideCursor = oldCursors
                                    End Try
                                Else
                                    sNewWordPath = String.Empty
                                End If
                                '==============pdf
                                If Not String.IsNullOrEmpty(sNewWordPath) Then
                                    Globals.LaunchDocument(sNewWordPath, o_ME)
                                    ' With no action, the converted file is opened and also copied
                                    ' next to the brief as .docx, overwriting any existing file.
                                    ' Execution then continues and also opens the XML version
                                    ' below.
                                    If Me.ActionID = 0 Then
                                        sFilePath = Path.Combine(Path.GetDirectoryName(sFilePath), Path.GetFileNameWithoutExtension(sFilePath) & ".docx")
                                        NetworkSecurity.FileCopy(sNewWordPath, sFilePath, True)
                                    Else
                                        Dim arrFiles As List(Of String) = New List(Of String)
                                        arrFiles.Add(sNewWordPath)
                                        Dim dropFileArray As String() = arrFiles.ToArray()
                                        If arrFiles.Count > 0 Then
                                            Clipboard.Clear()
                                            ' With an action, the converted file is added to that
                                            ' action as a file drop, and the method returns
                                            ' without opening the XML version.
                                            CACommon.DoPasteDocsToAction(New DataObject(DataFormats.FileDrop, dropFileArray), Me.ActionID, String.Empty, Globals.oMainWindow, Me)
                                            Return
                                        End If
                                    End If
                                End If
                            Else
                                Return
                            End If
                        End If

                        ' Reached for a missing PDF or Word file, and after conversion with
                        ' ActionID 0. A PDF request never shows the dialog and goes straight here.
                        If nType <> BriefDocType.XML Then
                            OpenDoc(BriefDocType.XML, o_ME)
                        End If
                    End If
                End If
            Else

                ' Blob and tracked files are opened from a local temp copy under MoveActionTemp,
                ' so the folder and its subfolder are created first if absent.
                If Not NetworkSecurity.DirectoryExists(Globals.EvlavelTempFolderPath) Then
                    NetworkSecurity.DirectoryCreate(Globals.EvlavelTempFolderPath)
                End If
                If Not NetworkSecurity.DirectoryExists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp")) Then
                    NetworkSecurity.DirectoryCreate(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"))
                End If

                Try

                    ' Any stale copy with the same name is deleted first, so the existence check
                    ' after the copy or download only succeeds for a fresh file.
                    If IO.File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) = True Then
                        File.Delete(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                    End If
                    ' A nonzero track reference is copied through NetworkSecurity. Zero means the
                    ' file lives as a blob named "matter\ID" plus the lowercased stored extension.
                    If nTrackReference <> 0 Then
                        If NetworkSecurity.FileExists(nTrackReference, 0, sFilePath) Then
                            'file exists so copies to temp folder
                            NetworkSecurity.FileCopy(nTrackReference, 0, Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                        End If
                    Else
                        If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & Path.GetExtension(sFilePath).ToLower, Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                            'download to temp folder
                            If IO.File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) = True Then NetworkSecurity.DeleteFileHard(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                            KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & Path.GetExtension(sFilePath).ToLower, Globals.AzureBlobStorageBriefs, IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), IO.Path.GetFileName(sFilePath))
                        End If
                    End If
                    If File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) Then
                        Globals.LaunchDocument(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)), o_ME)
                    Else
                        ' Second attempt with the ".doc" name. For a ".docx" path, for example,
                        ' the blob "57\12.doc" is tried next, using the same track reference.
                        sFilePath = Path.Combine(Path.GetDirectoryName(sFilePath), Path.GetFileNameWithoutExtension(sFilePath) & ".doc")

                        If File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) = True Then
                            File.Delete(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                        End If
                        If nTrackReference <> 0 Then
                            If NetworkSecurity.FileExists(nTrackReference, 0, sFilePath) Then
                                'file exists so copies to temp folder
                                NetworkSecurity.FileCopy(nTrackReference, 0, Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                            End If
                        Else
                            If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & Path.GetExtension(sFilePath).ToLower, Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                'download to temp folder
                                If IO.File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) = True Then NetworkSecurity.DeleteFileHard(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)))
                                KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & Path.GetExtension(sFilePath).ToLower, Globals.AzureBlobStorageBriefs, IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), IO.Path.GetFileName(sFilePath))
                            End If
                        End If
                        If File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))) Then
                            Globals.LaunchDocument(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath)), o_ME)
                        Else
                            ' The PDF fallback uses the PDF row's own track reference. For a PDF
                            ' request that value is zero, so the blob "matter\ID.pdf" is checked.
                            If nWordTrackReference <> 0 Then
                                If NetworkSecurity.FileExists(nWordTrackReference, 0, sWordFilePath) Then
                                    If File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath))) = True Then
                                        NetworkSecurity.DeleteFileHard(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath)))
                                    End If
                                    NetworkSecurity.FileCopy(nWordTrackReference, 0, Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath)))
                                End If
                            Else
                                If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & ".pdf", Globals.AzureBlobStorageBriefs).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                    'download to temp folder
                                    If IO.File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath))) = True Then NetworkSecurity.DeleteFileHard(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath)))
                                    KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & ".pdf", Globals.AzureBlobStorageBriefs, IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), IO.Path.GetFileName(sWordFilePath))
                                End If
                            End If
                            If File.Exists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath))) Then
                                ' The convert dialog is shown only for the Word member. A PDF
                                ' request that reaches this point does nothing further, because
                                ' the file that was just checked is the one already tried.
                                If nType = BriefDocType.Word Then
                                    Dim aButList As New List(Of String)()
                                    Dim nCancel As Integer
                                    Dim nWordExists As Integer
                                    Dim sMessage As String = String.Empty
                                    aButList.Add(ResCode.GetResourceString("NoWordVersionOfBriefOpenPDF"))
                                    If Environment.Is64BitOperatingSystem Then
                                        nCancel = 2
                                        nWordExists = 3
                                        sMessage = ResCode.GetResourceString("NoWordVersionOfBrief64")
                                        aButList.Add(ResCode.GetResourceString("NoWordVersionOfBriefConvertPDF"))
                                    Else
                                        nCancel = 0
                                        nWordExists = 2
                                        sMessage = ResCode.GetResourceString("NoWordVersionOfBrief32")
                                    End If
                                    aButList.Add(KHSkin.GetResourceString("CancelButton"))

                                    Dim nResult As Integer = Globals.ShowMessage(o_ME, sMessage, _
                                                ResCode.GetResourceString("NoWordVersionOfBriefHeader"), _
                                                MessageDialog.IconType.Question, _
                                                aButList, Nothing, 1)

                                    If nResult = 1 Then
                                        Globals.LaunchDocument(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath)), o_ME)

                                    ElseIf nResult = nCancel Then
                                        Dim sNewWordPath As String = String.Empty
                                        'pdf
                                        sNewWordPath = Globals.ConvertPDFToWord64Bit(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sWordFilePath)))
                                        'pdf
                                        If Not String.IsNullOrEmpty(sNewWordPath) Then
                                            Globals.LaunchDocument(sNewWordPath, o_ME)
                                            If Me.ActionID = 0 Then
                                                Try
                                                    ' With no action, the converted file is uploaded as
                                                    ' the blob "matter\ID.docx"; an upload error is
                                                    ' ignored after the document has already been
                                                    ' launched.
                                                    KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sNewWordPath, Globals.oMainWindow.moCurrentMatter.MatterUniqueID.ToString & "\" & ID.ToString & ".docx", Globals.AzureBlobStorageBriefs)
                                                Catch ex As Exception
                                                End Try
                                            Else
                                                Dim arrFiles As List(Of String) = New List(Of String)
                                                arrFiles.Add(sNewWordPath)
                                                Dim dropFileArray As String() = arrFiles.ToArray()
                                                If arrFiles.Count > 0 Then
                                                    Clipboard.Clear()
                                                    CACommon.DoPasteDocsToAction(New DataObject(DataFormats.FileDrop, dropFileArray), Me.ActionID, String.Empty, Globals.oMainWindow, Me)
                                                    Return
                                                End If
                                            End If
                                        End If
                                    ElseIf nResult = nWordExists Then
                                        Return
                                    End If
                                End If
                            Else
                                If nType <> BriefDocType.XML Then
                                    OpenDoc(BriefDocType.XML, o_ME)
                                End If
                            End If
                        End If
                    End If
                Catch
                    ' Any exception in the temp-copy branch, from deleting, copying, downloading,
                    ' converting or launching, ends in the same "cannot find" message.
                    Dim aokButsArray As New List(Of String)()
                    aokButsArray.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(o_ME, ResCode.GetResourceString("CannotFindBriefDocument"), ResCode.GetResourceString("CannotFindBriefDocumentHeader"), MessageDialog.IconType.Exclamation, aokButsArray, Nothing, 1)
                End Try

            End If
        End If
    End Sub
    ''' <summary>
    ''' Waits for processes named sProcessName in oThis's session that are not listed in oOfc. Each
    ''' pass it pumps events and sleeps 50 ms while any such process remains. Once DateDiff reports
    ''' more than two seconds since the start, each remaining one is killed, and the loop ends after
    ''' a pass that has nothing left to wait for.
    ''' </summary>
    Private Shared Sub WaitForEndOf(ByVal oOfc As List(Of System.Diagnostics.Process), ByVal oThis As System.Diagnostics.Process, ByVal sProcessName As String)
        Try
            Dim nStartTime As DateTime = Date.Now
            Dim bDone As Boolean = False
            While Not bDone
                bDone = True
                For Each oProc As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(sProcessName)
                    Dim bFound As Boolean = False
                    ' Only the caller's session is considered, so other users' processes with the
                    ' same name are left alone.
                    If oProc.SessionId = oThis.SessionId Then
                        ' oOfc is matched by process Id. Any process already in that list is never
                        ' waited on or killed.
                        For Each oP As System.Diagnostics.Process In oOfc
                            If oP.Id = oProc.Id Then
                                bFound = True
                            End If
                        Next
                        If Not bFound Then
                            ' DateDiff in seconds must exceed 2. Before that, about 50 ms per
                            ' pass, the process is waited on; after that, it is killed on the next
                            ' pass that sees it.
                            If DateDiff(DateInterval.Second, nStartTime, Date.Now) > 2 Then
                                oProc.Kill()
                            Else
                                ' Clearing bDone forces another full scan. All other new processes
                                ' in this pass are still visited before the sleep.
                                bDone = False
                                Globals.FWDoEvents()
                                BusyOrNot.SetBusy()
                                System.Threading.Thread.Sleep(50)
                            End If
                        End If
                    End If
                Next
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
