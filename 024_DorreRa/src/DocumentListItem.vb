' Represents one document row in the document lists and supplies the shared operations around
' those rows: loading lists for a matter, an action or a search, copying documents into diary
' actions, converting files to PDF and logging access. The list loaders build an XML criteria or
' search document, run a named SQL statement through DBCode, and map each result row into a
' DocumentListItem, with GetDocumentTypeFromFileType and SetSubject deriving the display fields.
' Copying runs in order: CreateCopyList puts a copydocs XML string on the clipboard,
' ClipBoardContainsCopyList tests the clipboard, and a CopyDocuments overload resolves or creates
' a diary action before the action-id overload attaches each file. Icons are loaded once into
' shared fields and reused by every instance.
Imports System.Collections.Generic
Imports TelleVia
Imports System.IO
Imports System.Windows


''' <summary>
''' Instances are plain data holders filled by the shared loaders; their own behaviour is limited to
''' lazy icon and version lookup, subject derivation and LogAccess.
''' </summary>
Public Class DocumentListItem
    ''' <summary>
    ''' Screen to show after CopyDocuments finishes: CaseDiary selects the action in the case diary,
    ''' DocManager opens the document manager preselected on the action, and Stay leaves the current
    ''' view unchanged.
    ''' </summary>
    Public Enum GoToWhere
        CaseDiary = 0
        DocManager = 1
        Stay = 2
    End Enum
#Region " Image Properties "
    ''' <summary>
    ''' Returns the shared icon whenever the item is shared, otherwise the in-folder icon or
    ''' Nothing, so a shared item shows the shared icon even when InDocFolder is also Y.
    ''' </summary>
    Public ReadOnly Property InDocFolderImage() As System.Windows.Media.Imaging.BitmapImage
        Get
            Dim o As System.Windows.Media.Imaging.BitmapImage
            If moIsSharedImage IsNot Nothing Then
                o = moIsSharedImage
            Else
                o = moInDocFolderImage
            End If
            Return o
        End Get
    End Property
    ''' <summary>
    ''' Kept as Y or N only; the setter maps every other input to N and keeps moInDocFolderImage in
    ''' step with the flag.
    ''' </summary>
    Private msIsInDocFolder As String = "N"
    Private moInDocFolderImage As System.Windows.Media.Imaging.BitmapImage = Nothing
    Public Property InDocFolder() As String
        Get
            Return msIsInDocFolder
        End Get
        Set(ByVal value As String)
            ' Case-insensitive: y or Y stores Y and the folder image, while null, empty or any
            ' other text stores N and clears the image. Example: assigning yes yields N, assigning
            ' y yields Y.
            If String.IsNullOrEmpty(value) Then
                msIsInDocFolder = "N"
                moInDocFolderImage = Nothing
            Else
                Select Case value.ToUpper
                    Case "Y"
                        msIsInDocFolder = "Y"
                        moInDocFolderImage = IsInDocFolderImage
                    Case Else
                        msIsInDocFolder = "N"
                        moInDocFolderImage = Nothing
                End Select
            End If
        End Set
    End Property
    Private msIsShared As String = "N"
    Private moIsSharedImage As System.Windows.Media.Imaging.BitmapImage = Nothing
    Public Property IsShared() As String
        Get
            Return msIsShared
        End Get
        Set(ByVal value As String)
            ' Same Y/N normalisation as InDocFolder; a Y also stores the image that
            ' InDocFolderImage returns in preference to the folder image.
            If String.IsNullOrEmpty(value) Then
                msIsShared = "N"
                moIsSharedImage = Nothing
            Else
                Select Case value.ToUpper
                    Case "Y"
                        msIsShared = "Y"
                        moIsSharedImage = SharedImage
                    Case Else
                        msIsShared = "N"
                        moIsSharedImage = Nothing
                End Select
            End If
        End Set
    End Property
    Private moAttIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Public ReadOnly Property AttachmentIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            Return moAttIcon
        End Get
    End Property
    Private msHasAttachment As String = "N"
    Public Property HasAttachment() As String
        Get
            Return msHasAttachment
        End Get
        Set(ByVal value As String)
            ' The Nothing test and the empty test both end in N with no icon; only Y in any case
            ' loads the shared Attachment icon into moAttIcon.
            If value Is Nothing Then
                msHasAttachment = "N"
                moAttIcon = Nothing
            Else
                If String.IsNullOrEmpty(value) Then
                    msHasAttachment = "N"
                    moAttIcon = Nothing
                Else
                    Select Case value.ToUpper
                        Case "Y"
                            msHasAttachment = "Y"
                            moAttIcon = Attachment
                        Case Else
                            msHasAttachment = "N"
                            moAttIcon = Nothing
                    End Select
                End If
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Cached version history for this item; Nothing means it has not been loaded yet.
    ''' </summary>
    Private moDocumentVersions As List(Of DocumentVersioningItem)
    Public Property DocumentVersions() As List(Of DocumentVersioningItem)
        Get
            ' Loads lazily on first read through DocumentVersioningItem.GetDocumentHistory,
            ' passing this item; assigning Nothing through the setter makes the next read query
            ' again.
            If moDocumentVersions IsNot Nothing Then Return moDocumentVersions
            moDocumentVersions = DocumentVersioningItem.GetDocumentHistory(Me)
            Return moDocumentVersions
        End Get
        Set(ByVal value As List(Of DocumentVersioningItem))
            moDocumentVersions = value
        End Set
    End Property

    Private msDocumentType As String
    Public Property DocumentType() As String
        Get
            ' An empty or null type is stored as Unknown on first read, so this getter never
            ' returns an empty string even though the setter accepts one.
            If String.IsNullOrEmpty(msDocumentType) Then msDocumentType = "Unknown"
            Return msDocumentType
        End Get
        Set(ByVal value As String)
            msDocumentType = value
        End Set
    End Property
    Private moDocumentIcon As System.Windows.Media.Imaging.BitmapImage
    Public ReadOnly Property DisplayType() As System.Windows.Media.Imaging.BitmapImage
        Get
            ' The icon is chosen once and cached in moDocumentIcon, so setting DocumentType after
            ' the first read does not change it; the switch reads the raw field, so an empty type
            ' goes straight to UnknownIcon.
            If moDocumentIcon IsNot Nothing Then Return moDocumentIcon
            If String.IsNullOrEmpty(msDocumentType) Then
                moDocumentIcon = UnknownIcon
            Else
                ' Keys are the type names GetDocumentTypeFromFileType returns; its Attachments
                ' value and any other text fall to UnknownIcon.
                Select Case msDocumentType
                    Case "Image"
                        moDocumentIcon = ImageIcon
                    Case "Multimedia"
                        moDocumentIcon = MovieIcon
                    Case "Audio"
                        moDocumentIcon = AudioIcon
                    Case "Web Page"
                        moDocumentIcon = WebPageIcon
                    Case "Spreadsheet"
                        moDocumentIcon = ExcelIcon
                    Case "E-Mail"
                        moDocumentIcon = MailIcon
                    Case "PDF"
                        moDocumentIcon = PDFIcon
                    Case "Presentation"
                        moDocumentIcon = PowerpointIcon
                    Case "Document"
                        moDocumentIcon = WordIcon
                    Case "XPS Document"
                        moDocumentIcon = XPSIcon
                    Case Else
                        moDocumentIcon = UnknownIcon
                End Select
            End If
            Return moDocumentIcon
        End Get
    End Property

    Public Property DocumentName() As String
    Public Property DiaryDate() As DateTime
    Public Property DocumentDate() As DateTime
    Public Property DocumentClass() As String
    Public Property Source() As String
    Public Property EmailFrom() As String
    Public Property EmailTo() As String
    Public Property Subject() As String
    ''' <summary>
    ''' Starts as an empty string rather than Nothing; no method in this class assigns it.
    ''' </summary>
    Public Property DTSearchMatch() As String = ""
    Public Property RowDocClass() As String
    ''' <summary>
    ''' Kept as text; CreateCopyList writes it to the imdocid attribute, and CopyDocuments fetches
    ''' through IManageHandler only when that attribute is non-empty.
    ''' </summary>
    Public Property RowIMDocID() As String
    ''' <summary>
    ''' Zero means no stored attachment: the loaders turn null database values into 0, and
    ''' CopyDocuments treats 0 as an outside file to capture rather than an attachment to copy.
    ''' </summary>
    Public Property TrackReference() As Integer
    Public Property FilePath() As String
    Public Property RowFileType() As String
    Public Property RowSubject() As String
    Public Property RowDocument() As String
    Public Property RowShortText() As String
    Public Property ClientName() As String
    Public Property MatterDescription() As String
    Public Property MatterCode() As String
    Public Property ActionID() As Integer
    ''' <summary>
    ''' The loaders set this to 1 when the CurrentVersion column is null.
    ''' </summary>
    Public Property CurrentVersion() As Integer
    ''' <summary>
    ''' Time of day as HH:mm:ss text, kept apart from DiaryDate, which the database-backed loaders
    ''' reduce to midnight of that day.
    ''' </summary>
    Public Property DiaryTime() As String
    Public Property DocumentTime() As String
    Public Property id() As Integer
    ''' <summary>
    ''' Filled only when the result carries a NAME column, and trimmed of surrounding spaces.
    ''' </summary>
    Public Property PrecedentName() As String

    ''' <summary>
    ''' Icons shared by all instances; each is loaded on first request by its property and then kept
    ''' for the life of the process.
    ''' </summary>
    Private Shared moUnknownIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moWordIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moXPSIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moImageIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moAudioIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moExcelIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moWebPageIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moMailIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moMovieIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moPDFIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moPowerpointIcon As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moAttachment As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moIsInDocFolderImage As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moSharedImage As System.Windows.Media.Imaging.BitmapImage = Nothing

    ''' <summary>
    ''' Every icon property follows this pattern: load a PNG resource by key through
    ''' ResCode.GetPNGBitmapImage with the current culture name, store it, and return the stored
    ''' image afterwards, so the culture in effect at first use decides the image for the whole run.
    ''' </summary>
    Public Shared ReadOnly Property PowerpointIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moPowerpointIcon Is Nothing Then
                moPowerpointIcon = ResCode.GetPNGBitmapImage("LISTICONPowerpoint", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moPowerpointIcon
        End Get
    End Property
    Public Shared ReadOnly Property PDFIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = ResCode.GetPNGBitmapImage("LISTICONPDF", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moPDFIcon
        End Get
    End Property
    Public Shared ReadOnly Property MailIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = ResCode.GetPNGBitmapImage("LISTICONMail", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moMailIcon
        End Get
    End Property
    Public Shared ReadOnly Property ExcelIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = ResCode.GetPNGBitmapImage("LISTICONExcel", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moExcelIcon
        End Get
    End Property
    Public Shared ReadOnly Property WebPageIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = ResCode.GetPNGBitmapImage("LISTICONHTML", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moWebPageIcon
        End Get
    End Property
    Public Shared ReadOnly Property AudioIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = ResCode.GetPNGBitmapImage("LISTICONAudio", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moAudioIcon
        End Get
    End Property
    Public Shared ReadOnly Property MovieIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = ResCode.GetPNGBitmapImage("LISTICONMovie", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moMovieIcon
        End Get
    End Property
    Public Shared ReadOnly Property ImageIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = ResCode.GetPNGBitmapImage("LISTICONImage", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moImageIcon
        End Get
    End Property
    Public Shared ReadOnly Property WordIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = ResCode.GetPNGBitmapImage("LISTICONWord", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moWordIcon
        End Get
    End Property
    Public Shared ReadOnly Property XPSIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moXPSIcon Is Nothing Then
                moXPSIcon = ResCode.GetPNGBitmapImage("LISTICONXPS", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moXPSIcon
        End Get
    End Property
    ''' <summary>
    ''' Assigned by the HasAttachment setter, so the first item loaded with attachments triggers
    ''' this resource load.
    ''' </summary>
    Public Shared ReadOnly Property Attachment() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moAttachment Is Nothing Then
                moAttachment = ResCode.GetPNGBitmapImage("Attachments", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moAttachment
        End Get
    End Property
    ''' <summary>
    ''' Assigned by the InDocFolder setter when the flag is Y.
    ''' </summary>
    Public Shared ReadOnly Property IsInDocFolderImage() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moIsInDocFolderImage Is Nothing Then
                moIsInDocFolderImage = ResCode.GetPNGBitmapImage("OpenFolder40", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moIsInDocFolderImage
        End Get
    End Property
    ''' <summary>
    ''' Assigned by the IsShared setter; InDocFolderImage returns it ahead of the folder image.
    ''' </summary>
    Public Shared ReadOnly Property SharedImage() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moSharedImage Is Nothing Then
                moSharedImage = ResCode.GetPNGBitmapImage("SharedIcon16", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moSharedImage
        End Get
    End Property
    ''' <summary>
    ''' Fallback for DisplayType when the type is empty or matches no case.
    ''' </summary>
    Public Shared ReadOnly Property UnknownIcon() As System.Windows.Media.Imaging.BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = ResCode.GetPNGBitmapImage("LISTICONUnknown", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moUnknownIcon
        End Get
    End Property
    ''' <summary>
    ''' Loads the documents of one action of a matter through the five-argument GetDocumentList with
    ''' folder 0 and no selected track reference; any exception or Nothing result becomes an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetActionDocumentList(ByVal oMatter As CurrentMatter, ByVal nSelectedActionID As Integer) As List(Of DocumentListItem)
        Dim nTotal As Integer = 0
        Dim nSelectedTrackReference As Integer = 0
        Dim oSelectedItem As DocumentListItem = Nothing
        Dim oDocs As List(Of DocumentListItem) = Nothing
        Try
            oDocs = GetDocumentList(oMatter, nSelectedTrackReference, nSelectedActionID, nTotal, oSelectedItem)
        Catch
        End Try
        ' GetDocumentList returns Nothing when the matter check fails, so callers of this method
        ' always get a list.
        If oDocs Is Nothing Then oDocs = New List(Of DocumentListItem)
        Dim nTemp As Integer = oDocs.Count
        ' Walks backwards so RemoveAt does not shift entries still to be visited; this strips the
        ' Nothing spacer GetDocumentList appends when the database total exceeds the rows
        ' returned. Example: three items plus a spacer give Count 4, index 3 is removed and three
        ' remain.
        For l As Integer = oDocs.Count To 1 Step -1
            If oDocs(l - 1) Is Nothing Then oDocs.RemoveAt(l - 1)
        Next
        Return oDocs
    End Function

    ''' <summary>
    ''' Loads a matter's documents for one document folder with action id 0 and no selected track
    ''' reference; the total and selected item are discarded.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As CurrentMatter, ByVal nDocFolderID As Integer) As List(Of DocumentListItem)
        Dim nTotal As Integer = 0
        Dim nSelectedTrackReference As Integer = 0
        Dim oSelectedItem As DocumentListItem = Nothing
        Return GetDocumentList(oMatter, nDocFolderID, nSelectedTrackReference, nTotal, oSelectedItem)
    End Function

    ''' <summary>
    ''' Core list loader: adds an IMDocs child to the criteria when missing, runs the GetDocumentsIM
    ''' statement with the whole criteria XML, and maps table 0 into items. nTotal and oIssues are
    ''' filled from later result tables, and oSelectedItem is set to the row whose TrackReference
    ''' equals a non-zero nSelectedTrackReference.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As CurrentMatter, ByVal oCriteria As System.Xml.XmlDocument, ByVal nSelectedTrackReference As Integer, ByRef nTotal As Integer, ByRef oIssues As List(Of DocumentListIssue), ByRef oSelectedItem As DocumentListItem) As List(Of DocumentListItem)
        Dim oIMDocs As System.Xml.XmlDocument = Nothing
        ' The criteria root must be a Documents element, since the lookup starts at the document
        ' node.
        Dim oCritDocs As System.Xml.XmlElement = oCriteria.SelectSingleNode("Documents")
        ' The external document lookup runs only when the caller has not supplied IMDocs and a
        ' matter exists; the five-argument overload always supplies it, so this path serves
        ' callers that pass their own criteria.
        If oCritDocs.SelectSingleNode("IMDocs") Is Nothing AndAlso oMatter IsNot Nothing Then
            ' Call search to find IM Docs.
            Try
                ' A False result from CheckImanageMatter ends the load with Nothing, whereas an
                ' exception thrown by the check is ignored and loading continues.
                If IManageHandler.CheckImanageMatter(oMatter) = False Then
                    Return Nothing
                End If
            Catch
            End Try
            Try
                ' IMMatter is read inside its own Try so a failing property still lets ListIMDocs
                ' run with an empty matter string.
                Dim sIMMatter As String = String.Empty
                Try
                    sIMMatter = oMatter.IMMatter
                Catch
                End Try
                oIMDocs = IManageHandler.ListIMDocs(sIMMatter)
            Catch ex As Exception
            End Try
            ' When ListIMDocs yields nothing, no IMDocs element is added and the query runs on the
            ' criteria as given.
            If oIMDocs IsNot Nothing Then
                Dim oXMLIM As System.Xml.XmlElement = oCriteria.CreateElement("IMDocs")
                oCritDocs.AppendChild(oXMLIM)
                If oIMDocs IsNot Nothing AndAlso oIMDocs.SelectSingleNode("IMDocs") IsNot Nothing Then
                    ' Only the inner XML of the returned IMDocs node is copied, so the element
                    ' created here belongs to the criteria document.
                    oXMLIM.InnerXml = oIMDocs.SelectSingleNode("IMDocs").InnerXml
                End If
            End If
        End If

        Dim oResults As DataSet = Nothing
        Dim bGotError As Boolean = False
        Try
            ' The whole criteria document travels as one wide-string parameter named xml.
            Dim par As New System.Data.OleDb.OleDbParameter("xml", OleDb.OleDbType.VarWChar, -1)
            par.Value = oCriteria.OuterXml
            ' A failure returns an empty list; bGotError is set before the return so the Finally
            ' disposes any partly filled dataset.
            oResults = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDocumentsIM"), {(par)}, True)
        Catch
            bGotError = True
            Return New List(Of DocumentListItem)
        Finally
            ' On success bGotError stays False, so the dataset survives this Finally and is read
            ' below; it is disposed only in the last Finally of the method.
            If bGotError Then
                If oResults IsNot Nothing Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                End If
            End If
        End Try
        Try
            ' Each early return sets bGotError first so the Finally of this block disposes the
            ' dataset before the empty list goes back.
            If oResults Is Nothing Then
                bGotError = True
                Return New List(Of DocumentListItem)
            End If
            If oResults.Tables Is Nothing Then
                bGotError = True
                Return New List(Of DocumentListItem)
            End If
            If oResults.Tables.Count = 0 Then
                bGotError = True
                Return New List(Of DocumentListItem)
            End If
            ' Tables after the first carry metadata: one with a Total column gives the full match
            ' count from its first row, one with an Issue column gives one DocumentListIssue per
            ' row. Index 0 is skipped because it holds the document rows.
            For i As Integer = 1 To oResults.Tables.Count - 1
                If oResults.Tables(i).Columns IsNot Nothing Then
                    If oResults.Tables(i).Columns.Contains("Total") = True Then
                        If oResults.Tables(i).Rows IsNot Nothing Then
                            If oResults.Tables(i).Rows.Count > 0 Then
                                Try
                                    ' A value that cannot convert leaves nTotal at the caller's
                                    ' value rather than aborting the load.
                                    nTotal = oResults.Tables(i).Rows(0)("Total")
                                Catch
                                End Try
                            End If
                        End If
                    ElseIf oResults.Tables(i).Columns.Contains("Issue") = True Then
                        If oResults.Tables(i).Rows IsNot Nothing Then
                            If oResults.Tables(i).Rows.Count > 0 Then
                                ' A new list replaces whatever the caller passed in, but only when
                                ' at least one issue row exists.
                                oIssues = New List(Of DocumentListIssue)
                                For Each r As DataRow In oResults.Tables(i).Rows
                                    Dim oIssue As New DocumentListIssue
                                    oIssue.Issue = r("Issue")
                                    oIssue.Data = r("Data")
                                    oIssues.Add(oIssue)
                                Next
                            End If
                        End If
                    End If
                End If
            Next
            ' No document rows means an empty list, even when nTotal or oIssues were already
            ' filled above.
            If oResults.Tables.Item(0).Rows Is Nothing Then
                bGotError = True
                Return New List(Of DocumentListItem)
            End If
            If oResults.Tables.Item(0).Rows.Count = 0 Then
                bGotError = True
                Return New List(Of DocumentListItem)
            End If
        Catch
            bGotError = True
            Return New List(Of DocumentListItem)
        Finally
            If bGotError Then
                If oResults IsNot Nothing Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                End If
            End If
        End Try

        Dim oDocs As New List(Of DocumentListItem)
        Dim bIsHandlerSpecific As Boolean = False

        ' A NAME column appears only in some result shapes; its presence switches on PrecedentName
        ' for every row.
        If oResults.Tables.Item(0).Columns.Contains("NAME") Then bIsHandlerSpecific = True

        Try
            ' Columns are read by name and assume the GetDocumentsIM result shape; a missing
            ' column throws, the outer Catch ends the loop, and the items added so far are
            ' returned.
            For Each oRow As System.Data.DataRow In oResults.Tables.Item(0).Rows
                Dim oDoc As New DocumentListItem
                ' Client and matter fields come from the passed matter rather than the row, so
                ' this path needs a non-null oMatter.
                oDoc.ClientName = oMatter.ClientName
                oDoc.MatterDescription = oMatter.MatterDescription
                oDoc.MatterCode = oMatter.MatterCode
                oDoc.RowDocClass = oRow("DocClass").ToString
                oDoc.RowIMDocID = oRow("IMDocID").ToString
                ' Null track references become 0, the value the copy code reads as no stored
                ' attachment.
                If Not IsDBNull(oRow("TrackReference")) Then
                    oDoc.TrackReference = oRow("TrackReference")
                Else
                    oDoc.TrackReference = 0
                End If
                oDoc.FilePath = oRow("FilePath").ToString
                oDoc.Source = oRow("DocumentSource").ToString
                oDoc.RowFileType = oRow("TYPE").ToString
                ' HasAttachment normalises the column text, so only Y in any case shows the
                ' attachment icon.
                oDoc.HasAttachment = oRow("Attachments").ToString
                oDoc.RowSubject = oRow("Subject").ToString
                oDoc.RowDocument = oRow("Document").ToString
                oDoc.DocumentName = oDoc.RowDocument
                oDoc.RowShortText = oRow("ShortText").ToString
                If Not IsDBNull(oRow("ACTIONID")) Then
                    oDoc.ActionID = oRow("ACTIONID")
                Else
                    oDoc.ActionID = 0
                End If
                ' The document type is derived from the TYPE column through the extension table in
                ' GetDocumentTypeFromFileType.
                oDoc.DocumentType = GetDocumentTypeFromFileType(oDoc.RowFileType)
                ' The flags are only raised here, since a new item already holds N for both.
                If CBool(oRow("IsInDocFolder")) Then
                    oDoc.InDocFolder = "Y"
                End If
                If CBool(oRow("IsShared")) Then
                    oDoc.IsShared = "Y"
                End If
                If bIsHandlerSpecific Then
                    oDoc.PrecedentName = oRow("NAME").ToString.Trim
                End If
                ' The stored value goes through GetLocalTime, then the date part alone is rebuilt
                ' through a yyyyMMdd text round trip, so DiaryDate holds midnight and DiaryTime
                ' the HH:mm:ss text. Example: a local value at 14:05:09 yields that day at 00:00
                ' and 14:05:09. A null or non-date value leaves both fields at their defaults.
                Try
                    Dim dDate As DateTime = oRow("DiaryDate")
                    dDate = GetLocalTime(dDate)
                    oDoc.DiaryDate = DateTime.ParseExact(dDate.ToString("yyyyMMdd"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    oDoc.DiaryTime = dDate.ToString("HH:mm:ss")
                Catch
                End Try
                Try
                    Dim dDate As DateTime = oRow("DocumentDate")
                    dDate = GetLocalTime(dDate)
                    oDoc.DocumentDate = DateTime.ParseExact(dDate.ToString("yyyyMMdd"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    oDoc.DocumentTime = dDate.ToString("HH:mm:ss")
                Catch
                End Try
                oDoc.DocumentClass = oRow("DocumentClassDescription").ToString
                oDoc.EmailFrom = oRow("EMAILADDRESS").ToString
                oDoc.EmailTo = oRow("ADDRESSTO").ToString
                ' A null CurrentVersion counts as version 1.
                If Not IsDBNull(oRow("CurrentVersion")) Then
                    oDoc.CurrentVersion = oRow("CurrentVersion")
                Else
                    oDoc.CurrentVersion = 1
                End If
                ' Called after RowSubject and RowShortText are set, since SetSubject reads both.
                oDoc.SetSubject()
                oDocs.Add(oDoc)
                ' Only a non-zero track reference selects an item; with duplicate references the
                ' last matching row wins.
                If nSelectedTrackReference <> 0 Then
                    ' We are looking for a specific item.
                    If oDoc.TrackReference = nSelectedTrackReference Then
                        ' We found it
                        oSelectedItem = oDoc
                    End If
                End If
            Next
            ' When the database reports more matches than rows returned, a Nothing entry is
            ' appended as a spacer; GetActionDocumentList removes it, and other callers receive it
            ' as the last element.
            If oDocs.Count < nTotal Then
                ' Add a spacer on the end of the list.
                oDocs.Add(Nothing)
            End If
        Catch
        Finally
            ' The dataset is disposed whatever happened in the loop; a mapping error is swallowed
            ' and the partial list returned.
            If oResults IsNot Nothing Then
                Try
                    oResults.Dispose()
                Catch
                End Try
            End If
            oResults = Nothing
        End Try
        Return oDocs
    End Function


    ''' <summary>
    ''' Builds the criteria document for a matter, folder and action and passes it to the criteria
    ''' overload with a fresh total and issue list that are then discarded. Example: matter M1,
    ''' folder 5, action 0 give a Documents element with matter M1, docfolderid 5 and
    ''' selectedactionid 0, holding an IMDocs child.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As CurrentMatter, ByVal nDocFolderID As Integer, ByVal nSelectedActionId As Integer, ByVal nSelectedTrackReference As Integer, ByRef oSelectedItem As DocumentListItem) As List(Of DocumentListItem)
        Dim oIMDocs As System.Xml.XmlDocument = Nothing
        Try
            ' CheckImanageMatter returning False stops here with Nothing; an exception from it is
            ' ignored.
            If IManageHandler.CheckImanageMatter(oMatter) = False Then Return Nothing
        Catch
        End Try
        Try
            Dim sIMMatter As String = String.Empty
            Try
                sIMMatter = oMatter.IMMatter
            Catch
            End Try
            oIMDocs = IManageHandler.ListIMDocs(sIMMatter)
        Catch ex As Exception
        End Try
        Dim oCriteria As New System.Xml.XmlDocument
        Dim oCritDocs As System.Xml.XmlElement = oCriteria.CreateElement("Documents")
        oCriteria.AppendChild(oCritDocs)
        Dim oAtt As System.Xml.XmlAttribute
        oAtt = oCriteria.CreateAttribute("matter")
        ' MatterCode is read directly, so this overload needs a non-null matter.
        oAtt.Value = oMatter.MatterCode
        oCritDocs.Attributes.SetNamedItem(oAtt)
        oAtt = oCriteria.CreateAttribute("docfolderid")
        oAtt.Value = nDocFolderID.ToString
        oCritDocs.Attributes.SetNamedItem(oAtt)
        oAtt = oCriteria.CreateAttribute("selectedactionid")
        oAtt.Value = nSelectedActionId
        oCritDocs.Attributes.SetNamedItem(oAtt)

        ' The IMDocs element is appended even when empty, which stops the criteria overload from
        ' running its own external lookup a second time.
        Dim oXMLIM As System.Xml.XmlElement = oCriteria.CreateElement("IMDocs")
        oCritDocs.AppendChild(oXMLIM)
        If oIMDocs IsNot Nothing AndAlso oIMDocs.SelectSingleNode("IMDocs") IsNot Nothing Then
            oXMLIM.InnerXml = oIMDocs.SelectSingleNode("IMDocs").InnerXml
        End If

        Dim nTotal As Integer = 0
        Dim oIssues As List(Of DocumentListIssue) = Nothing
        Return GetDocumentList(oMatter, oCriteria, nSelectedTrackReference, nTotal, oIssues, oSelectedItem)
    End Function


    ''' <summary>
    ''' Turns a dtSearchResults XML document into items in two groups: each Item carrying
    ''' UserFields/TrackReference is collected into a Docs/TR list and resolved through the
    ''' GetSearchDocumentsIM query, while each Item without one becomes an item built from the file
    ''' data in the XML. Database items come first in the returned list, followed by the file-only
    ''' items in XML order.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oResults As System.Xml.XmlDocument) As List(Of DocumentListItem)
        Dim oSearchResult As New System.Xml.XmlDocument
        Dim oSearchRoot As System.Xml.XmlElement = oSearchResult.CreateElement("Docs")
        oSearchResult.AppendChild(oSearchRoot)
        Dim oSearchItem As System.Xml.XmlElement
        Dim oSearchAtt As System.Xml.XmlAttribute

        Dim oDocs As New List(Of DocumentListItem)
        Dim nCount As Integer = 0

        ' Example: three Items where the first and third have track references give a Docs list
        ' with TR docno 1 and TR docno 2, and the second becomes one Search Index item placed
        ' after whatever the query returns.
        For Each oFoundDoc As System.Xml.XmlElement In oResults.SelectNodes("dtSearchResults/Item")
            oSearchItem = Nothing
            oSearchItem = oFoundDoc.SelectSingleNode("UserFields/TrackReference")
            If oSearchItem IsNot Nothing Then
                Dim oSearchElement As System.Xml.XmlElement = oSearchResult.CreateElement("TR")
                oSearchElement.InnerText = oSearchItem.InnerText
                ' docno numbers the TR elements from 1 in the order found, counting only Items
                ' that carry a track reference.
                oSearchResult.SelectSingleNode("Docs").AppendChild(oSearchElement)
                nCount += 1
                oSearchAtt = oSearchResult.CreateAttribute("docno")
                oSearchAtt.Value = nCount.ToString
                oSearchElement.Attributes.SetNamedItem(oSearchAtt)
            Else
                Dim oDoc As New DocumentListItem
                oDoc.ClientName = "n/a"
                oDoc.MatterDescription = "n/a"
                oDoc.MatterCode = "n/a"
                oDoc.RowDocClass = "n/a"
                oDoc.RowIMDocID = "n/a"
                oDoc.TrackReference = 0
                ' An Item without a track reference is expected to have a Filename element; its
                ' text becomes FilePath and the source of the type.
                Dim oFile As System.Xml.XmlElement = oFoundDoc.SelectSingleNode("Filename")
                Dim sFilePath As String = oFile.InnerText
                oDoc.FilePath = sFilePath
                Dim sType As String = ""
                ' The type is the text after the last dot, upper-cased; a name with no dot gets an
                ' empty type and so the Unknown document type. Example: Report.final.pdf gives
                ' PDF.
                If sFilePath.LastIndexOf(".") < 0 Then
                    sType = ""
                Else
                    sType = sFilePath.Substring(sFilePath.LastIndexOf(".") + 1).ToUpper
                End If
                oDoc.Source = "Search Index"
                oDoc.RowFileType = sType
                oDoc.RowSubject = "n/a"
                oDoc.PrecedentName = String.Empty
                oFile = oFoundDoc.SelectSingleNode("Title")
                If oFile IsNot Nothing Then
                    oDoc.RowDocument = oFile.InnerText
                Else
                    oDoc.RowDocument = ""
                End If
                oDoc.DocumentName = oDoc.RowDocument
                oFile = oFoundDoc.SelectSingleNode("ShortName")
                If oFile IsNot Nothing Then
                    oDoc.RowShortText = oFile.InnerText
                Else
                    oDoc.RowShortText = ""
                End If
                oDoc.ActionID = 0
                oDoc.DocumentType = GetDocumentTypeFromFileType(oDoc.RowFileType)

                oFile = oFoundDoc.SelectSingleNode("Date")
                If oFile Is Nothing Then
                    oDoc.DiaryDate = Date.MinValue
                    oDoc.DocumentDate = Date.MinValue
                    oDoc.DiaryTime = ""
                    oDoc.DocumentTime = ""
                Else
                    ' A Date value containing 0000- is handled like a missing element: both dates
                    ' become Date.MinValue and both times empty.
                    If oFile.InnerText.IndexOf("0000-") >= 0 Then
                        oDoc.DiaryDate = Date.MinValue
                        oDoc.DocumentDate = Date.MinValue
                        oDoc.DiaryTime = ""
                        oDoc.DocumentTime = ""
                    Else
                        ' CDate parses with the current culture; a text it cannot read leaves that
                        ' date and time unset, and the two pairs are parsed separately so both get
                        ' the same value.
                        Try
                            oDoc.DiaryDate = CDate(oFile.InnerText)
                            oDoc.DiaryTime = CDate(oFile.InnerText).ToString("HH:mm:ss")
                        Catch
                        End Try
                        Try
                            oDoc.DocumentDate = CDate(oFile.InnerText)
                            oDoc.DocumentTime = CDate(oFile.InnerText).ToString("HH:mm:ss")
                        Catch
                        End Try
                    End If
                End If
                oDoc.DocumentClass = ""
                oDoc.EmailFrom = ""
                oDoc.EmailTo = ""
                oDoc.CurrentVersion = 1
                oDoc.SetSubject()
                oDocs.Add(oDoc)
            End If
        Next

        Dim oResults2 As DataTable = Nothing
        ' Ok we have high scoring documents. 
        ' Now Get the details for the matches
        Try
            ' The query gets the current handler privileges, an empty IMDocs element and the TR
            ' list; any failure or an empty first table yields no database items, and the
            ' file-only items are still returned.
            oResults2 = DBCode.FillDataSetWithoutTransactionStayConnected("GetSearchDocumentsIM", {CurrentUser.mnCurrentHandlerPrivileges.ToString, "<IMDocs/>", oSearchResult.InnerXml}).Tables.Item(0)
        Catch
            oResults2 = Nothing
        End Try
        If oResults2 IsNot Nothing Then
            If oResults2.Rows.Count = 0 Then
                ' No Rows
                oResults2.Dispose()
                oResults2 = Nothing
            End If
        End If
        Dim oDocs2 As New List(Of DocumentListItem)
        Dim bIsHandlerSpecific As Boolean = False

        If oResults2 IsNot Nothing Then
            ' As in the other loaders, a NAME column switches on PrecedentName for every row.
            If oResults2.Columns.Contains("NAME") Then bIsHandlerSpecific = True
            For Each oRow As System.Data.DataRow In oResults2.Rows
                Dim oDoc As New DocumentListItem
                oDoc.ClientName = oRow("ClientName").ToString
                oDoc.MatterDescription = oRow("MatterDescription").ToString
                oDoc.MatterCode = oRow("MATTER").ToString
                oDoc.RowDocClass = oRow("DocClass").ToString
                oDoc.RowIMDocID = oRow("IMDocID").ToString
                If Not IsDBNull(oRow("TrackReference")) Then
                    oDoc.TrackReference = oRow("TrackReference")
                Else
                    oDoc.TrackReference = 0
                End If
                oDoc.FilePath = oRow("FilePath").ToString
                oDoc.Source = oRow("DocumentSource").ToString
                oDoc.RowFileType = oRow("TYPE").ToString
                oDoc.RowSubject = oRow("Subject").ToString
                oDoc.RowDocument = oRow("Document").ToString
                oDoc.DocumentName = oDoc.RowDocument
                oDoc.RowShortText = oRow("ShortText").ToString

                If Not IsDBNull(oRow("ACTIONID")) Then
                    oDoc.ActionID = oRow("ACTIONID")
                Else
                    oDoc.ActionID = 0
                End If
                oDoc.DocumentType = GetDocumentTypeFromFileType(oDoc.RowFileType)
                If bIsHandlerSpecific Then
                    oDoc.PrecedentName = oRow("NAME").ToString.Trim
                End If
                ' Format turns the value into dd MMM yyyy text, which is converted back to a
                ' DateTime, so DiaryDate keeps only the day and the time goes to DiaryTime. Unlike
                ' the other database loaders, this path applies no GetLocalTime.
                Try
                    oDoc.DiaryDate = Format(oRow("DiaryDate"), "dd MMM yyyy")
                    oDoc.DiaryTime = CDate(oRow("DiaryDate")).ToString("HH:mm:ss")
                Catch
                End Try
                Try
                    oDoc.DocumentDate = Format(oRow("DocumentDate"), "dd MMM yyyy")
                    oDoc.DocumentTime = CDate(oRow("DocumentDate")).ToString("HH:mm:ss")
                Catch
                End Try
                oDoc.DocumentClass = oRow("DocumentClassDescription").ToString
                oDoc.EmailFrom = oRow("EMAILADDRESS").ToString
                oDoc.EmailTo = oRow("ADDRESSTO").ToString
                If Not IsDBNull(oRow("CurrentVersion")) Then
                    oDoc.CurrentVersion = oRow("CurrentVersion")
                Else
                    oDoc.CurrentVersion = 1
                End If
                oDoc.SetSubject()
                oDocs2.Add(oDoc)
            Next
            oResults2.Dispose()
            oResults2 = Nothing
        End If
        ' File-only items are appended after the database items.
        For Each oDoc As DocumentListItem In oDocs
            oDocs2.Add(oDoc)
        Next
        Return oDocs2

    End Function

    ''' <summary>
    ''' Runs the DocumentSearch statement for the current handler and search text and maps every row
    ''' of the first table into an item. bTimedout is set only when an OleDbException carries the
    ''' exact message Query timeout expired; any other failure just yields an empty list.
    ''' </summary>
    Public Shared Function DocumentSearch(ByVal sSearch As String, ByRef bTimedout As Boolean) As List(Of DocumentListItem)
        bTimedout = False
        Dim oResults As DataSet = Nothing
        Dim oResultsTable As DataTable = Nothing
        Dim par0 As New System.Data.OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
        par0.Value = CurrentUser.msCurrentHandler
        Dim par1 As New System.Data.OleDb.OleDbParameter("@Search", OleDb.OleDbType.VarChar, -1)
        par1.Value = sSearch
        Dim pars As System.Data.OleDb.OleDbParameter() = {par0, par1}


        Try
            ' The last argument is 30 here and 10 in DocumentSearchAsDTSearchResult; the statement
            ' and parameters are otherwise the same.
            oResults = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("DocumentSearch"), pars, True, 30)
        Catch ex As Exception
            If TypeOf ex Is OleDb.OleDbException Then
                ' The match is on the exact message text, so a differently worded provider message
                ' leaves the flag False.
                If ex.Message = "Query timeout expired" Then
                    bTimedout = True
                End If
            End If
        End Try
        If oResults IsNot Nothing Then
            If oResults.Tables IsNot Nothing Then
                If oResults.Tables.Count > 0 Then
                    oResultsTable = oResults.Tables(0)
                End If
            End If
        End If
        ' A table with no rows is disposed and dropped here so the mapping loop below is skipped.
        If oResultsTable IsNot Nothing Then
            If oResultsTable.Rows Is Nothing Then
                Try
                    oResultsTable.Dispose()
                Catch
                End Try
                oResultsTable = Nothing
            Else
                If oResultsTable.Rows.Count = 0 Then
                    Try
                        oResultsTable.Dispose()
                    Catch
                    End Try
                    oResultsTable = Nothing
                End If
            End If
        End If
        Dim oDocs As New List(Of DocumentListItem)
        Dim bIsHandlerSpecific As Boolean = False
        ' A NAME column switches on PrecedentName for every row, as in the other loaders.
        If oResultsTable IsNot Nothing Then
            If oResultsTable.Columns IsNot Nothing Then
                If oResultsTable.Columns.Contains("NAME") Then bIsHandlerSpecific = True
            End If
        End If
        If oResultsTable IsNot Nothing Then
            For Each oRow As System.Data.DataRow In oResultsTable.Rows
                Dim oDoc As New DocumentListItem
                oDoc.ClientName = oRow("ClientName").ToString
                oDoc.MatterDescription = oRow("MatterDescription").ToString
                oDoc.MatterCode = oRow("MATTER").ToString
                oDoc.RowDocClass = oRow("DocClass").ToString
                oDoc.RowIMDocID = oRow("IMDocID").ToString
                If Not IsDBNull(oRow("TrackReference")) Then
                    oDoc.TrackReference = oRow("TrackReference")
                Else
                    oDoc.TrackReference = 0
                End If
                oDoc.FilePath = oRow("FilePath").ToString
                oDoc.Source = oRow("DocumentSource").ToString
                oDoc.RowFileType = oRow("TYPE").ToString
                oDoc.RowSubject = oRow("Subject").ToString
                oDoc.RowDocument = oRow("Document").ToString
                oDoc.DocumentName = oDoc.RowDocument
                oDoc.RowShortText = oRow("ShortText").ToString
                oDoc.HasAttachment = oRow("Attachments").ToString
                If Not IsDBNull(oRow("ACTIONID")) Then
                    oDoc.ActionID = oRow("ACTIONID")
                Else
                    oDoc.ActionID = 0
                End If
                oDoc.DocumentType = GetDocumentTypeFromFileType(oDoc.RowFileType)
                If bIsHandlerSpecific Then
                    oDoc.PrecedentName = oRow("NAME").ToString.Trim
                End If
                ' Unlike GetDocumentList(XmlDocument), the stored value goes through GetLocalTime
                ' before the day is kept in DiaryDate and the time text in DiaryTime.
                Try
                    Dim dDate As DateTime = oRow("DiaryDate")
                    dDate = GetLocalTime(dDate)
                    oDoc.DiaryDate = Format(dDate, "dd MMM yyyy")
                    oDoc.DiaryTime = dDate.ToString("HH:mm:ss")
                Catch
                End Try
                Try
                    Dim dDate As DateTime = oRow("DocumentDate")
                    dDate = GetLocalTime(dDate)
                    oDoc.DocumentDate = Format(dDate, "dd MMM yyyy")
                    oDoc.DocumentTime = dDate.ToString("HH:mm:ss")
                Catch
                End Try
                oDoc.DocumentClass = oRow("DocumentClassDescription").ToString
                oDoc.EmailFrom = oRow("EMAILADDRESS").ToString
                oDoc.EmailTo = oRow("ADDRESSTO").ToString
                If Not IsDBNull(oRow("CurrentVersion")) Then
                    oDoc.CurrentVersion = oRow("CurrentVersion")
                Else
                    oDoc.CurrentVersion = 1
                End If
                oDoc.SetSubject()
                oDocs.Add(oDoc)
            Next
        End If
        ' The table is disposed before its dataset, and both Dispose calls are wrapped so cleanup
        ' does not throw to the caller.
        If oResultsTable IsNot Nothing Then
            Try
                oResultsTable.Dispose()
            Catch
            End Try
        End If
        oResultsTable = Nothing
        If oResults IsNot Nothing Then
            Try
                oResults.Dispose()
            Catch ex As Exception
            End Try
        End If
        oResults = Nothing
        Return oDocs
    End Function

    ''' <summary>
    ''' Runs the same DocumentSearch statement but returns only track references, shaped as
    ''' dtSearchResults/Item/UserFields/TrackReference, the layout GetDocumentList(XmlDocument)
    ''' reads. A null track reference is written as 0.
    ''' </summary>
    Public Shared Function DocumentSearchAsDTSearchResult(ByVal sSearch As String, ByRef bTimedOut As Boolean) As System.Xml.XmlDocument
        Dim oResults As DataSet = Nothing
        Dim oResultsTable As DataTable = Nothing
        bTimedOut = False
        Dim par0 As New System.Data.OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
        par0.Value = CurrentUser.msCurrentHandler
        Dim par1 As New System.Data.OleDb.OleDbParameter("@Search", OleDb.OleDbType.VarChar, -1)
        par1.Value = sSearch
        Dim pars As System.Data.OleDb.OleDbParameter() = {par0, par1}
        Try
            oResults = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("DocumentSearch"), pars, True, 10)
        Catch ex As Exception
            If TypeOf ex Is OleDb.OleDbException Then
                If ex.Message = "Query timeout expired" Then
                    bTimedOut = True
                End If
            End If
        End Try
        If oResults IsNot Nothing Then
            If oResults.Tables IsNot Nothing Then
                If oResults.Tables.Count > 0 Then
                    oResultsTable = oResults.Tables(0)
                End If
            End If
        End If
        If oResultsTable IsNot Nothing Then
            If oResultsTable.Rows Is Nothing Then
                Try
                    oResultsTable.Dispose()
                Catch
                End Try
                oResultsTable = Nothing
            Else
                If oResultsTable.Rows.Count = 0 Then
                    Try
                        oResultsTable.Dispose()
                    Catch
                    End Try
                    oResultsTable = Nothing
                End If
            End If
        End If
        Dim oDocsXML As New System.Xml.XmlDocument
        Dim oResultsXML As System.Xml.XmlElement = oDocsXML.CreateElement("dtSearchResults")
        oDocsXML.AppendChild(oResultsXML)
        If oResultsTable IsNot Nothing Then
            ' One Item per row in row order; no Filename element is written, so every Item here
            ' takes the database branch of GetDocumentList(XmlDocument).
            For Each oRow As System.Data.DataRow In oResultsTable.Rows
                Dim oXMLItem As System.Xml.XmlElement = oDocsXML.CreateElement("Item")
                oResultsXML.AppendChild(oXMLItem)
                Dim oXMLUserFields As System.Xml.XmlElement = oDocsXML.CreateElement("UserFields")
                oXMLItem.AppendChild(oXMLUserFields)
                Dim oXMLTR As System.Xml.XmlElement = oDocsXML.CreateElement("TrackReference")
                oXMLUserFields.AppendChild(oXMLTR)
                If Not IsDBNull(oRow("TrackReference")) Then
                    oXMLTR.InnerText = oRow("TrackReference").ToString
                Else
                    oXMLTR.InnerText = "0"
                End If
            Next
            Try
                oResultsTable.Dispose()
            Catch
            End Try
            oResultsTable = Nothing
        End If
        If oResults IsNot Nothing Then
            Try
                oResults.Dispose()
            Catch
            End Try
        End If
        oResults = Nothing
        Return oDocsXML
    End Function

    ''' <summary>
    ''' Fetches one document by track reference by wrapping it in a one-Item dtSearchResults
    ''' document and passing that to GetDocumentList(XmlDocument).
    ''' </summary>
    Public Shared Function GetDocument(ByVal nTrackReference As Integer) As DocumentListItem
        Dim oDocsXML As New System.Xml.XmlDocument
        Dim oResultsXML As System.Xml.XmlElement = oDocsXML.CreateElement("dtSearchResults")
        oDocsXML.AppendChild(oResultsXML)
        Dim oXMLItem As System.Xml.XmlElement = oDocsXML.CreateElement("Item")
        oResultsXML.AppendChild(oXMLItem)
        Dim oXMLUserFields As System.Xml.XmlElement = oDocsXML.CreateElement("UserFields")
        oXMLItem.AppendChild(oXMLUserFields)
        Dim oXMLTR As System.Xml.XmlElement = oDocsXML.CreateElement("TrackReference")
        oXMLUserFields.AppendChild(oXMLTR)
        oXMLTR.InnerText = nTrackReference.ToString

        Dim oDocList As List(Of DocumentListItem) = Nothing
        Try
            oDocList = GetDocumentList(oDocsXML)
        Catch
        End Try
        If oDocList Is Nothing Then
            Return Nothing
        Else
            ' Exactly one item is required; no match, several items or an exception during the
            ' lookup all give Nothing.
            If oDocList.Count <> 1 Then
                Return Nothing
            End If
            Return oDocList(0)
        End If
    End Function

    ''' <summary>
    ''' Maps a file extension, compared upper-case, to the type names DisplayType switches on; null
    ''' or an unlisted extension gives Unknown. Example: jpeg gives Image, Docx gives Document, XLSM
    ''' gives Unknown.
    ''' </summary>
    Public Shared Function GetDocumentTypeFromFileType(ByVal sFileType As String) As String
        If sFileType Is Nothing Then Return "Unknown"
        Select Case sFileType.ToUpper
            Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                Return "Image"
            Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF", "FLV", "MKV"
                Return "Multimedia"
            Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                Return "Audio"
            Case "HTML", "HTM", "XML"
                Return "Web Page"
            Case "XLS", "XLSX", "CSV", "ODS"
                Return "Spreadsheet"
            Case "MSG", "EML", "OFT"
                Return "E-Mail"
            Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                Return "Document"
            Case "PDF"
                Return "PDF"
            Case "PPT", "PPTX", "ODP"
                Return "Presentation"
            Case "XPS"
                Return "XPS Document"
            ' Attachments has no case in DisplayType and so shows the unknown icon.
            Case "ATTACHMENTS"
                Return "Attachments"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Uses RowSubject when it is not empty; Nothing also compares equal to an empty string here.
    ''' Otherwise the subject is RowShortText cut to 120 characters, then shortened at spaces until
    ''' no space remains beyond index 99. Example: 130 characters with spaces at 95, 105 and 115 are
    ''' cut to 120, then 115, then 105, where the last space is at 95 and the loop stops.
    ''' </summary>
    Private Sub SetSubject()
        If RowSubject = "" Then
            Me.Subject = RowShortText
            ' A Nothing short text makes Length throw; the Catch leaves Subject as Nothing.
            Try
                If Subject.Length > 120 Then
                    Subject = Subject.Substring(0, 120)
                End If
                ' Each pass drops the last space and everything after it, so no word is split past
                ' index 99; text without a space beyond 99 stays as cut at 120.
                While Subject.LastIndexOf(" ") > 99
                    Subject = Subject.Substring(0, Subject.LastIndexOf(" "))
                End While
            Catch
            End Try
        Else
            Me.Subject = RowSubject
        End If
    End Sub

    ''' <summary>
    ''' Writes the selected items to the clipboard as text of the form copydocs holding one doc
    ''' element per item with imdocid, trackreference and filepath attributes, the format
    ''' ClipBoardContainsCopyList checks and the CopyDocuments overloads read. oSelected is late
    ''' bound and needs a Count and an item(index) member.
    ''' </summary>
    Public Shared Sub CreateCopyList(ByVal oSelected As Object)
        If oSelected Is Nothing Then Exit Sub
        Dim nSelectedCount As Integer = 0
        Try
            ' A Count that cannot be read counts as zero and nothing is written.
            nSelectedCount = oSelected.Count
        Catch
        End Try
        If nSelectedCount = 0 Then Exit Sub
        Dim oClipboard As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlElement
        oRoot = oClipboard.CreateElement("copydocs")
        oClipboard.AppendChild(oRoot)
        Dim oDoc As System.Xml.XmlElement
        Dim oAtt As System.Xml.XmlAttribute
        Dim l As Integer = 0
        For l = 0 To nSelectedCount - 1
            Dim oDocItem As DocumentListItem = Nothing
            Try
                ' TryCast turns elements of another type into Nothing.
                oDocItem = TryCast(oSelected.item(l), DocumentListItem)
            Catch
            End Try
            oDoc = oClipboard.CreateElement("doc")
            oRoot.AppendChild(oDoc)
            oAtt = oClipboard.CreateAttribute("imdocid")
            oAtt.Value = oDocItem.RowIMDocID
            oDoc.Attributes.SetNamedItem(oAtt)
            oAtt = oClipboard.CreateAttribute("trackreference")
            oAtt.Value = oDocItem.TrackReference.ToString
            oDoc.Attributes.SetNamedItem(oAtt)
            oAtt = oClipboard.CreateAttribute("filepath")
            oAtt.Value = oDocItem.FilePath
            oDoc.Attributes.SetNamedItem(oAtt)
        Next
        ' Clearing first removes every other format, so afterwards the clipboard holds only this
        ' XML text.
        Clipboard.Clear()
        Clipboard.SetText(oClipboard.InnerXml)
    End Sub

    ''' <summary>
    ''' Returns True either when the clipboard text is a copydocs document with at least one doc
    ''' child, or when the clipboard offers a file drop. It can change the clipboard: unless
    ''' DisableAttachmentPasting is set, files saved by FilesFromClipboard.SaveClipboardFiles under
    ''' EvlavelTempFolderPath replace the clipboard content as a file drop.
    ''' </summary>
    Public Shared Function ClipBoardContainsCopyList() As Boolean
        Dim sResult As String = String.Empty
        Dim bCheck As Boolean = True
        Try
            If Clipboard.ContainsText = True Then
                sResult = Clipboard.GetText
            End If
            If String.IsNullOrEmpty(sResult) Then
                bCheck = False
            Else
                ' The text must start with <copydocs> at position 0; leading whitespace, an XML
                ' declaration or attributes on the root all fail this test.
                If sResult.IndexOf("<copydocs>") <> 0 Then
                    bCheck = False
                Else
                    Dim oClipboard As New System.Xml.XmlDocument
                    Try
                        oClipboard.LoadXml(sResult)
                    Catch
                        bCheck = False
                    End Try
                    If bCheck Then
                        If String.IsNullOrEmpty(oClipboard.InnerXml) Then
                            bCheck = False
                        Else
                            Dim oRoot As System.Xml.XmlElement = Nothing
                            Try
                                oRoot = oClipboard.SelectSingleNode("copydocs")
                            Catch
                                bCheck = False
                            End Try
                            If bCheck Then
                                If oRoot Is Nothing Then
                                    bCheck = False
                                Else
                                    ' A well-formed list with no doc elements, such as an empty
                                    ' copydocs pair, is not accepted.
                                    If oRoot.SelectNodes("doc").Count = 0 Then
                                        bCheck = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch
            bCheck = False
        End Try
        If bCheck = True Then
            Return True
        End If
        ' The text check failed, so the file-drop test below decides the result.
        bCheck = True
        Dim sFiles As List(Of String) = Nothing
        Dim oDO As IDataObject = Nothing
        Try
            If DisableAttachmentPasting = False Then
                ' Failures while saving are ignored and the existing clipboard content is examined
                ' instead.
                sFiles = FilesFromClipboard.SaveClipboardFiles(EvlavelTempFolderPath)
            End If
        Catch
        End Try
        If sFiles IsNot Nothing Then
            If sFiles.Count > 0 Then
                Dim sFilesArray As String() = sFiles.ToArray
                ' Saved files replace the clipboard content as a FileDrop data object, the form
                ' CopyDocuments reads from the data object passed to it.
                oDO = New System.Windows.DataObject(DataFormats.FileDrop, sFilesArray)
                Clipboard.SetDataObject(oDO)
            End If
        End If
        If oDO Is Nothing Then
            oDO = Clipboard.GetDataObject
        End If

        If oDO Is Nothing Then
            bCheck = False
        Else
            ' Only the presence of the FileDrop format is checked, not whether the listed files
            ' exist.
            If oDO.GetDataPresent(DataFormats.FileDrop) = False Then
                bCheck = False
            Else
                bCheck = True
            End If
        End If
        Return bCheck
    End Function

    ''' <summary>
    ''' Copies the listed documents into matter strMatter under a diary action: the first doc whose
    ''' trackreference resolves through GetDiaryAttachmentForCopy has its action copied with
    ''' CopyDiaryStep; when none does, a new default diary step is created with strAction as its
    ''' subject when given. The resulting id goes to the action-id overload, and 0 is returned when
    ''' no action could be obtained.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal strMatter As String, ByVal strAction As String, ByVal nGoto As GoToWhere, ByVal sSetDocumentClass As String) As Integer

        Dim nSelectedActionID As Integer


        Dim oClipboard As System.Xml.XmlDocument = Nothing
        Dim oRoot As System.Xml.XmlElement = Nothing
        Dim oAtt As System.Xml.XmlAttribute = Nothing
        ' Normalises Nothing to an empty string, which the action-id overload reads as keeping
        ' each source document's class.
        If String.IsNullOrEmpty(sSetDocumentClass) Then sSetDocumentClass = ""
        Try
            ' Input that is empty or does not begin with <copydocs> is replaced by an empty
            ' copydocs document, as is text that fails to load or lacks a copydocs root, so oRoot
            ' is never Nothing after this block.
            Dim sClipboardContent As String = strDocList
            If String.IsNullOrEmpty(sClipboardContent) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
                sClipboardContent = oClipboard.InnerXml
            Else
                If sClipboardContent.IndexOf("<copydocs>") <> 0 Then
                    oClipboard = New System.Xml.XmlDocument
                    oRoot = oClipboard.CreateElement("copydocs")
                    oClipboard.AppendChild(oRoot)
                    sClipboardContent = oClipboard.InnerXml
                End If
            End If
            oClipboard = New System.Xml.XmlDocument
            Try
                oClipboard.LoadXml(sClipboardContent)
            Catch
            End Try
            If String.IsNullOrEmpty(oClipboard.InnerXml) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
            Try
                oRoot = oClipboard.SelectSingleNode("copydocs")
            Catch
            End Try
            If oRoot Is Nothing Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
        Catch
            oClipboard = New System.Xml.XmlDocument
            oRoot = oClipboard.CreateElement("copydocs")
            oClipboard.AppendChild(oRoot)
        End Try
        ' Each doc is expected to carry a trackreference attribute; docs with an empty or 0
        ' reference are outside files and are skipped, and the loop stops at the first doc whose
        ' attachment row gives a non-null ACTIONID.
        For Each oDoc As System.Xml.XmlElement In oRoot.ChildNodes
            oAtt = oDoc.Attributes.GetNamedItem("trackreference")
            If Not String.IsNullOrEmpty(oAtt.Value) AndAlso oAtt.Value <> "0" Then
                Dim oDiaryRS As System.Data.DataTable = Nothing
                Try
                    oDiaryRS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDiaryAttachmentForCopy", {oAtt.Value}).Tables.Item(0)
                Catch
                    oDiaryRS = Nothing
                End Try
                If oDiaryRS IsNot Nothing AndAlso oDiaryRS.Rows.Count = 0 Then
                    oDiaryRS.Dispose()
                    oDiaryRS = Nothing
                End If
                If oDiaryRS IsNot Nothing Then
                    Dim oDiaryRow As System.Data.DataRow = oDiaryRS.Rows.Item(0)

                    If Not IsDBNull(oDiaryRow("ACTIONID")) Then
                        nSelectedActionID = oDiaryRow("ACTIONID")
                    End If
                    oDiaryRow = Nothing
                    oDiaryRS.Dispose()
                    oDiaryRS = Nothing
                End If
            End If
            If nSelectedActionID <> 0 Then Exit For
        Next
        ' No existing action was found, so a description and subject for a new diary step are
        ' built from, in order, the dropped file names, the single listed document, or the text
        ' Pasted Documents.
        If nSelectedActionID = 0 Then
            Dim oRS As System.Data.DataTable = Nothing
            Try
                Dim sDiaryDescription As String = ""
                Dim sDiarySubject As String = ""
                If Not String.IsNullOrEmpty(strAction) Then
                    sDiarySubject = strAction
                End If
                If oDO IsNot Nothing Then
                    If oDO.GetDataPresent(DataFormats.FileDrop) = True Then
                        ' Each dropped path is reduced to its file name without extension; a name
                        ' without a dot throws in Substring and is kept whole. Names join with CR
                        ' LF, skipping a name equal to the whole description so far. Example:
                        ' a.docx then b.pdf give a, CR LF, b, with subject a when strAction is
                        ' empty.
                        For Each sItem As String In oDO.GetData(DataFormats.FileDrop)
                            Try
                                sItem = sItem.Substring(sItem.LastIndexOf("\") + 1)
                            Catch
                            End Try
                            Try
                                sItem = sItem.Substring(0, sItem.LastIndexOf("."))
                            Catch
                            End Try
                            If String.IsNullOrEmpty(sDiarySubject) Then
                                Try
                                    sDiarySubject = sItem
                                Catch
                                End Try
                            End If
                            If sDiaryDescription <> sItem Then
                                If sDiaryDescription <> "" Then
                                    sDiaryDescription += vbCr & vbLf
                                End If
                                sDiaryDescription += sItem
                            End If
                        Next
                    End If
                End If
                If sDiaryDescription = "" Then
                    ' The document-based naming applies only when exactly one doc is listed; with
                    ' several docs and no dropped files the description falls back to Pasted
                    ' Documents.
                    If oRoot.ChildNodes.Count = 1 Then
                        Dim oDoc As System.Xml.XmlElement = oRoot.ChildNodes.Item(0)
                        oAtt = oDoc.Attributes.GetNamedItem("trackreference")
                        Dim sTR As String = oAtt.Value
                        If String.IsNullOrEmpty(sTR) Then
                            sTR = "0"
                        End If
                        ' A stored attachment lends its DOCUMENT and SUBJECT values, with
                        ' strAction overriding the subject; otherwise the file name from filepath
                        ' is used without folder or extension.
                        If sTR <> "0" Then  'see if it is a diary attachment.
                            Dim oDiaryRS As System.Data.DataTable = Nothing
                            Try
                                oDiaryRS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDiaryAttachmentForCopy", {sTR}).Tables.Item(0)
                            Catch
                                oDiaryRS = Nothing
                            End Try
                            If oDiaryRS IsNot Nothing AndAlso oDiaryRS.Rows.Count = 0 Then
                                oDiaryRS.Dispose()
                                oDiaryRS = Nothing
                            End If
                            If oDiaryRS IsNot Nothing Then
                                Dim oDiaryRow As System.Data.DataRow = oDiaryRS.Rows.Item(0)
                                sDiaryDescription = oDiaryRow("DOCUMENT")
                                If String.IsNullOrEmpty(strAction) Then
                                    sDiarySubject = oDiaryRow("SUBJECT")
                                Else
                                    sDiarySubject = strAction
                                End If
                                oDiaryRow = Nothing
                                oDiaryRS.Dispose()
                                oDiaryRS = Nothing
                            End If
                        Else
                            oAtt = oDoc.Attributes.GetNamedItem("filepath")
                            Dim sFilePath As String = oAtt.Value
                            If Not String.IsNullOrEmpty(sFilePath) Then
                                If sFilePath.LastIndexOf("\") > -1 Then
                                    sFilePath = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1)
                                End If
                                If sFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    If sFilePath.LastIndexOf("/") > -1 Then
                                        sFilePath = sFilePath.Substring(sFilePath.LastIndexOf("/") + 1)
                                    End If
                                End If
                                If sFilePath.LastIndexOf(".") > -1 Then
                                    sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("."))
                                End If
                                If Not String.IsNullOrEmpty(sFilePath) Then
                                    sDiaryDescription = sFilePath
                                    If String.IsNullOrEmpty(strAction) Then
                                        sDiarySubject = sFilePath
                                    Else
                                        sDiarySubject = strAction
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If String.IsNullOrEmpty(sDiaryDescription) Then
                        sDiaryDescription = "Pasted Documents"
                    End If
                End If
                ' A blank subject falls back to Pasted Documents too, so the new step never gets
                ' an empty subject.
                If String.IsNullOrEmpty(sDiarySubject) Then sDiarySubject = "Pasted Documents"
                ' The current time converted by GetUTCTime and formatted yyyyMMdd HH:mm:ss fills
                ' three positions; the step is created for the current handler and team, and
                ' NewActionID in the first result row becomes the action. Any failure leaves the
                ' id 0 and the method returns 0 without copying.
                oRS = DBCode.FillDataSetStayConnected("CreateDefaultDocumentDiaryStep", {"1", Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), strMatter, CurrentUser.msCurrentHandler, CurrentUser.msCurrentHandlerTeam, sDiaryDescription, "Y", "", "", "", "", "", sDiarySubject, "", "0", "1"}).Tables.Item(0)
            Catch
                oRS = Nothing
            End Try
            If oRS IsNot Nothing AndAlso oRS.Rows.Count = 0 Then
                oRS.Dispose()
                oRS = Nothing
            End If
            If oRS IsNot Nothing Then
                Dim oRow As System.Data.DataRow = oRS.Rows.Item(0)
                If Not IsDBNull(oRow("NewActionID")) Then
                    nSelectedActionID = oRow("NewActionID")
                End If
                oRow = Nothing
                oRS.Dispose()
                oRS = Nothing
            End If
        Else
            Dim oRS As System.Data.DataTable = Nothing
            Try
                ' CopyDiaryStep copies the found action into strMatter for the current handler and
                ' team.
                oRS = DBCode.FillDataSetStayConnected("CopyDiaryStep", {strMatter, nSelectedActionID.ToString, CurrentUser.msCurrentHandler, CurrentUser.msCurrentHandlerTeam}).Tables.Item(0)
            Catch ex As Exception
                oRS = Nothing
                nSelectedActionID = 0
            End Try
            ' The id is reset whether or not the call succeeded, so only a NewActionID from the
            ' copy is used and the source action is not attached to directly.
            nSelectedActionID = 0
            If oRS IsNot Nothing AndAlso oRS.Rows.Count = 0 Then
                oRS.Dispose()
                oRS = Nothing
            End If
            If oRS IsNot Nothing Then
                Dim oRow As System.Data.DataRow = oRS.Rows.Item(0)
                If Not IsDBNull(oRow("NewActionID")) Then
                    nSelectedActionID = oRow("NewActionID")
                End If
                oRow = Nothing
                oRS.Dispose()
                oRS = Nothing
            End If

        End If
        ' The action-id overload adds the documents; 0 means nothing was copied.
        If nSelectedActionID <> 0 Then
            Return CopyDocuments(strDocList, oDO, nSelectedActionID, nGoto, sSetDocumentClass)
        Else
            Return nSelectedActionID
        End If
    End Function

    ''' <summary>
    ''' Same flow as the overload taking strAction, except the new step's subject comes only from
    ''' the first dropped file name, the single listed document or Pasted Documents, and dropped
    ''' names are joined without skipping repeats.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal strMatter As String, ByVal nGoto As GoToWhere, ByVal sSetDocumentClass As String) As Integer
        Dim nSelectedActionID As Integer
        Dim oClipboard As System.Xml.XmlDocument = Nothing
        Dim oRoot As System.Xml.XmlElement = Nothing
        Dim oAtt As System.Xml.XmlAttribute = Nothing
        If String.IsNullOrEmpty(sSetDocumentClass) Then sSetDocumentClass = ""
        Try
            Dim sClipboardContent As String = strDocList
            If String.IsNullOrEmpty(sClipboardContent) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
                sClipboardContent = oClipboard.InnerXml
            Else
                If sClipboardContent.IndexOf("<copydocs>") <> 0 Then
                    oClipboard = New System.Xml.XmlDocument
                    oRoot = oClipboard.CreateElement("copydocs")
                    oClipboard.AppendChild(oRoot)
                    sClipboardContent = oClipboard.InnerXml
                End If
            End If
            oClipboard = New System.Xml.XmlDocument
            Try
                oClipboard.LoadXml(sClipboardContent)
            Catch
            End Try
            If String.IsNullOrEmpty(oClipboard.InnerXml) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
            Try
                oRoot = oClipboard.SelectSingleNode("copydocs")
            Catch
            End Try
            If oRoot Is Nothing Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
        Catch
            oClipboard = New System.Xml.XmlDocument
            oRoot = oClipboard.CreateElement("copydocs")
            oClipboard.AppendChild(oRoot)
        End Try
        ' Stops at the first doc whose attachment row has a non-null ACTIONID, as in the overload
        ' above.
        For Each oDoc As System.Xml.XmlElement In oRoot.ChildNodes
            oAtt = oDoc.Attributes.GetNamedItem("trackreference")
            If Not String.IsNullOrEmpty(oAtt.Value) AndAlso oAtt.Value <> "0" Then
                Dim oDiaryRS As System.Data.DataTable = Nothing
                Try
                    oDiaryRS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDiaryAttachmentForCopy", {oAtt.Value}).Tables.Item(0)
                Catch
                    oDiaryRS = Nothing
                End Try
                If oDiaryRS IsNot Nothing AndAlso oDiaryRS.Rows.Count = 0 Then
                    oDiaryRS.Dispose()
                    oDiaryRS = Nothing
                End If
                If oDiaryRS IsNot Nothing Then
                    Dim oDiaryRow As System.Data.DataRow = oDiaryRS.Rows.Item(0)

                    If Not IsDBNull(oDiaryRow("ACTIONID")) Then
                        nSelectedActionID = oDiaryRow("ACTIONID")
                    End If
                    oDiaryRow = Nothing
                    oDiaryRS.Dispose()
                    oDiaryRS = Nothing
                End If
            End If
            If nSelectedActionID <> 0 Then Exit For
        Next
        If nSelectedActionID = 0 Then
            Dim oRS As System.Data.DataTable = Nothing
            Try
                Dim sDiaryDescription As String = ""
                Dim sDiarySubject As String = ""
                If oDO IsNot Nothing Then
                    If oDO.GetDataPresent(DataFormats.FileDrop) = True Then
                        ' Dropped paths are reduced to names without folder or extension; every
                        ' name is appended, with CR LF between them.
                        For Each sItem As String In oDO.GetData(DataFormats.FileDrop)
                            Try
                                sItem = sItem.Substring(sItem.LastIndexOf("\") + 1)
                            Catch
                            End Try
                            Try
                                sItem = sItem.Substring(0, sItem.LastIndexOf("."))
                            Catch
                            End Try
                            If sDiarySubject = "" Then
                                Try
                                    sDiarySubject = sItem
                                Catch
                                End Try
                            End If
                            If sDiaryDescription <> "" Then
                                sDiaryDescription += vbCr & vbLf
                            End If
                            sDiaryDescription += sItem
                        Next
                    End If
                End If
                If sDiaryDescription = "" Then
                    If oRoot.ChildNodes.Count = 1 Then
                        Dim oDoc As System.Xml.XmlElement = oRoot.ChildNodes.Item(0)
                        oAtt = oDoc.Attributes.GetNamedItem("trackreference")
                        Dim sTR As String = oAtt.Value
                        If String.IsNullOrEmpty(sTR) Then
                            sTR = "0"
                        End If
                        If sTR <> "0" Then  'see if it is a diary attachment.
                            Dim oDiaryRS As System.Data.DataTable = Nothing
                            Try
                                oDiaryRS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDiaryAttachmentForCopy", {sTR}).Tables.Item(0)
                            Catch
                                oDiaryRS = Nothing
                            End Try
                            If oDiaryRS IsNot Nothing AndAlso oDiaryRS.Rows.Count = 0 Then
                                oDiaryRS.Dispose()
                                oDiaryRS = Nothing
                            End If
                            If oDiaryRS IsNot Nothing Then
                                Dim oDiaryRow As System.Data.DataRow = oDiaryRS.Rows.Item(0)
                                sDiaryDescription = oDiaryRow("DOCUMENT")
                                ' The stored subject is taken as it stands, with no override.
                                sDiarySubject = oDiaryRow("SUBJECT")
                                oDiaryRow = Nothing
                                oDiaryRS.Dispose()
                                oDiaryRS = Nothing
                            End If
                        Else
                            oAtt = oDoc.Attributes.GetNamedItem("filepath")
                            Dim sFilePath As String = oAtt.Value
                            If Not String.IsNullOrEmpty(sFilePath) Then
                                If sFilePath.LastIndexOf("\") > -1 Then
                                    sFilePath = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1)
                                End If
                                If sFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    If sFilePath.LastIndexOf("/") > -1 Then
                                        sFilePath = sFilePath.Substring(sFilePath.LastIndexOf("/") + 1)
                                    End If
                                End If
                                If sFilePath.LastIndexOf(".") > -1 Then
                                    sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("."))
                                End If
                                If Not String.IsNullOrEmpty(sFilePath) Then
                                    sDiaryDescription = sFilePath
                                    sDiarySubject = sFilePath
                                End If
                            End If
                        End If
                    End If
                    If String.IsNullOrEmpty(sDiaryDescription) Then
                        sDiaryDescription = "Pasted Documents"
                    End If
                End If
                If sDiarySubject = "" Then
                    sDiarySubject = "Pasted Documents"
                End If
                oRS = DBCode.FillDataSetStayConnected("CreateDefaultDocumentDiaryStep", {"1", Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss"), strMatter, CurrentUser.msCurrentHandler, CurrentUser.msCurrentHandlerTeam, sDiaryDescription, "Y", "", "", "", "", "", sDiarySubject, "", "0", "1"}).Tables.Item(0)
            Catch
                oRS = Nothing
            End Try
            If oRS IsNot Nothing AndAlso oRS.Rows.Count = 0 Then
                oRS.Dispose()
                oRS = Nothing
            End If
            If oRS IsNot Nothing Then
                Dim oRow As System.Data.DataRow = oRS.Rows.Item(0)
                If Not IsDBNull(oRow("NewActionID")) Then
                    nSelectedActionID = oRow("NewActionID")
                End If
                oRow = Nothing
                oRS.Dispose()
                oRS = Nothing
            End If
        Else
            Dim oRS As System.Data.DataTable = Nothing
            Try
                oRS = DBCode.FillDataSetStayConnected("CopyDiaryStep", {strMatter, nSelectedActionID.ToString, CurrentUser.msCurrentHandler, CurrentUser.msCurrentHandlerTeam}).Tables.Item(0)
            Catch ex As Exception
                oRS = Nothing
                nSelectedActionID = 0
            End Try
            ' As above, only a NewActionID returned by CopyDiaryStep survives this reset.
            nSelectedActionID = 0
            If oRS IsNot Nothing AndAlso oRS.Rows.Count = 0 Then
                oRS.Dispose()
                oRS = Nothing
            End If
            If oRS IsNot Nothing Then
                Dim oRow As System.Data.DataRow = oRS.Rows.Item(0)
                If Not IsDBNull(oRow("NewActionID")) Then
                    nSelectedActionID = oRow("NewActionID")
                End If
                oRow = Nothing
                oRS.Dispose()
                oRS = Nothing
            End If

        End If
        If nSelectedActionID <> 0 Then
            Return CopyDocuments(strDocList, oDO, nSelectedActionID, nGoto, sSetDocumentClass)
        Else
            Return nSelectedActionID
        End If
    End Function


    ''' <summary>
    ''' Adds the documents to an existing action without linking them to a brief.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal nActionID As Integer, ByVal nGoTo As GoToWhere, ByVal sSetDocumentClass As String) As Integer
        Return CopyDocuments(strDocList, oDO, nActionID, Nothing, nGoTo, sSetDocumentClass)
    End Function

    ''' <summary>
    ''' Attaches each listed document to action nActionID: builds the doc list from strDocList plus
    ''' any dropped files, brings each file into a fresh temp folder, asks CreateDiaryAttachment for
    ''' a new track reference and target paths, and copies the file there. With oBrief, the brief
    ''' title names the document and each stored file is linked to the brief. It then navigates as
    ''' nGoTo asks and returns nActionID, or 0 when a doc without a usable file path stops the loop.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal nActionID As Integer, ByVal oBrief As BriefInfo, ByVal nGoTo As GoToWhere, ByVal sSetDocumentClass As String) As Integer

        Dim bIsAttachToMakeReadonly As Boolean = False
        ' The action's STATUS is checked first; when it is 1 the MakeFileReadonlyWhenComplete
        ' setting decides whether copied files are made read-only.
        Dim oAttList As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@ACTIONID", nActionID)}
        Dim oDiaryRS As System.Data.DataTable = Nothing
        Try
            oDiaryRS = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), oAttList)
        Catch
        End Try
        If oDiaryRS IsNot Nothing Then
            If oDiaryRS.Rows IsNot Nothing AndAlso oDiaryRS.Rows.Count > 0 Then
                Try
                    If oDiaryRS.Rows(0)("STATUS") = 1 Then
                        ' Diary item has been completed.
                        bIsAttachToMakeReadonly = GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    End If
                Catch
                End Try
            End If
            Try
                oDiaryRS.Dispose()
            Catch
            End Try
            oDiaryRS = Nothing
        End If

        ' Set from the CaseCode of each created attachment; the last one decides which matter the
        ' navigation opens, and it stays empty when no attachment was created.
        Dim sMatter As String = ""

        Dim oClipboard As System.Xml.XmlDocument = Nothing
        Dim oRoot As System.Xml.XmlElement = Nothing
        Dim oAtt As System.Xml.XmlAttribute = Nothing
        If String.IsNullOrEmpty(sSetDocumentClass) Then sSetDocumentClass = ""
        ' Becomes True only when a file could not be copied to either target path; that suppresses
        ' the navigation at the end.
        Dim bCheck As Boolean = False
        ' Parses strDocList with the same fallbacks as the other overloads, so oRoot is a copydocs
        ' element from here on.
        Try
            Dim sClipboardContent As String = strDocList
            If String.IsNullOrEmpty(sClipboardContent) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
                sClipboardContent = oClipboard.InnerXml
            Else
                If sClipboardContent.IndexOf("<copydocs>") <> 0 Then
                    oClipboard = New System.Xml.XmlDocument
                    oRoot = oClipboard.CreateElement("copydocs")
                    oClipboard.AppendChild(oRoot)
                    sClipboardContent = oClipboard.InnerXml
                End If
            End If
            oClipboard = New System.Xml.XmlDocument
            Try
                oClipboard.LoadXml(sClipboardContent)
            Catch
            End Try
            If String.IsNullOrEmpty(oClipboard.InnerXml) Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
            Try
                oRoot = oClipboard.SelectSingleNode("copydocs")
            Catch
            End Try
            If oRoot Is Nothing Then
                oClipboard = New System.Xml.XmlDocument
                oRoot = oClipboard.CreateElement("copydocs")
                oClipboard.AppendChild(oRoot)
            End If
        Catch
            oClipboard = New System.Xml.XmlDocument
            oRoot = oClipboard.CreateElement("copydocs")
            oClipboard.AppendChild(oRoot)
        End Try
        Try
            If oDO IsNot Nothing Then
                If oDO.GetDataPresent(DataFormats.FileDrop) = True Then
                    Dim oCopiedFiles As Object = Nothing
                    oCopiedFiles = oDO.GetData(DataFormats.FileDrop)
                    Dim oFiles As IEnumerable(Of String)
                    ' Each dropped path becomes a doc with empty imdocid and trackreference 0, the
                    ' marks of an outside file; a folder is replaced by every file under it,
                    ' searched recursively.
                    For Each sPath As String In oCopiedFiles
                        Dim bIsDirectory As Boolean = False
                        ' A directory test that throws counts the path as a file.
                        Try
                            bIsDirectory = KHNetworkSecurity.NetworkSecurity.DirectoryExists(sPath)
                        Catch
                        End Try
                        If bIsDirectory = False Then
                            Dim oDoc As System.Xml.XmlElement = oClipboard.CreateElement("doc")
                            oRoot.AppendChild(oDoc)
                            oAtt = oClipboard.CreateAttribute("imdocid")
                            oAtt.Value = ""
                            oDoc.Attributes.SetNamedItem(oAtt)
                            oAtt = oClipboard.CreateAttribute("trackreference")
                            oAtt.Value = "0"
                            oDoc.Attributes.SetNamedItem(oAtt)
                            oAtt = oClipboard.CreateAttribute("filepath")
                            oAtt.Value = sPath
                            oDoc.Attributes.SetNamedItem(oAtt)
                        Else
                            oFiles = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateFiles(sPath, "*.*", SearchOption.AllDirectories)
                            ' An empty folder adds nothing.
                            If oFiles IsNot Nothing AndAlso oFiles.Count > 0 Then
                                For Each sFile As String In oFiles
                                    Dim oDoc As System.Xml.XmlElement = oClipboard.CreateElement("doc")
                                    oRoot.AppendChild(oDoc)
                                    oAtt = oClipboard.CreateAttribute("imdocid")
                                    oAtt.Value = ""
                                    oDoc.Attributes.SetNamedItem(oAtt)
                                    oAtt = oClipboard.CreateAttribute("trackreference")
                                    oAtt.Value = "0"
                                    oDoc.Attributes.SetNamedItem(oAtt)
                                    oAtt = oClipboard.CreateAttribute("filepath")
                                    oAtt.Value = sFile
                                    oDoc.Attributes.SetNamedItem(oAtt)
                                Next
                            End If
                        End If

                    Next
                End If
            End If

        Catch
        End Try

        ' One temp folder receives every incoming file of this run.
        Dim sDestTempFolder As String = CreateATempFolder(False)
        ' Docs are processed in document order: those from strDocList first, then the dropped
        ' files.
        For Each oDoc As System.Xml.XmlElement In oRoot.SelectNodes("doc")
            Dim sFilePath As String = ""
            Dim sIMDocID As String = ""
            Dim sTrackReference As String = ""
            ' An IM document id is read only while IManageHandler.bImanageActive is set; a doc
            ' missing the imdocid attribute then ends the whole method with 0.
            If IManageHandler.bImanageActive Then
                Try
                    oAtt = oDoc.Attributes.GetNamedItem("imdocid")
                    sIMDocID = oAtt.Value
                Catch ex As Exception
                    Return 0
                End Try
            Else
                sIMDocID = ""
            End If
            If String.IsNullOrEmpty(sIMDocID) = False Then
                ' GetIMDocument fetches the document into the temp folder and its returned path is
                ' used; an empty path falls back to filepath below.
                sFilePath = IManageHandler.GetIMDocument(sIMDocID, sDestTempFolder)
            End If
            oAtt = oDoc.Attributes.GetNamedItem("trackreference")
            If oAtt IsNot Nothing Then
                If String.IsNullOrEmpty(oAtt.Value) Then
                    sTrackReference = "0"
                Else
                    sTrackReference = oAtt.Value
                End If
            Else
                sTrackReference = "0"
            End If
            ' Uses filepath when there is no fetched path, or whenever UseAzureBlobStorage is on,
            ' in which case filepath replaces any fetched path. A missing attribute or empty path
            ' returns 0 at once, leaving docs already processed attached.
            If String.IsNullOrEmpty(sFilePath) = True Or UseAzureBlobStorage Then
                ' Non Imanage document or Azure.
                Try
                    oAtt = oDoc.Attributes.GetNamedItem("filepath")
                    sFilePath = oAtt.Value
                Catch ex As Exception
                    Return 0
                End Try
                If String.IsNullOrEmpty(sFilePath) Then
                    Return 0
                End If
                Dim sFileName As String = ""
                Try
                    If sFilePath.LastIndexOf("\") > -1 Then
                        sFileName = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1)
                    ElseIf sFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        If sFilePath.LastIndexOf("/") > -1 Then
                            sFileName = sFilePath.Substring(sFilePath.LastIndexOf("/") + 1)
                        End If
                    End If
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sFileName) Then
                    Return 0
                End If

                Try
                    Dim sFileExtension As String = System.IO.Path.GetExtension(sFileName)
                    Dim sNewFilePath As String = sDestTempFolder & "\" & sFileName
                    ' Target paths over 200 characters are cut to 200 while keeping the extension,
                    ' dropping dots left at the cut. Example: a 230-character path ending in .docx
                    ' keeps its first 195 characters and .docx is added back, 200 in all.
                    If sNewFilePath.Length > 200 Then
                        If String.IsNullOrEmpty(sFileExtension) Then
                            sNewFilePath = sNewFilePath.Substring(0, 200)
                        Else
                            sNewFilePath = sNewFilePath.Substring(0, 200 - sFileExtension.Length)
                            While sNewFilePath.LastIndexOf(".") = sNewFilePath.Length - 1
                                sNewFilePath = sNewFilePath.Substring(0, sNewFilePath.Length - 1)
                            End While
                            sNewFilePath += sFileExtension
                        End If
                    End If
                    ' An existing file of the same name is deleted first, so a later doc with the
                    ' same name replaces an earlier one in the temp folder.
                    If KHNetworkSecurity.NetworkSecurity.FileExists(sNewFilePath) Then
                        KHNetworkSecurity.NetworkSecurity.DeleteFileHard(sNewFilePath)
                    End If
                    If sFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        My.Computer.Network.DownloadFile(sFilePath, sNewFilePath)
                    Else
                        If UseAzureBlobStorage Then
                            Dim nTrackReference As Integer = 0
                            Try
                                nTrackReference = CInt(sTrackReference)
                            Catch
                            End Try
                            If nTrackReference = 0 Then
                                If KHNetworkSecurity.NetworkSecurity.FileExists(sFilePath) Then
                                    KHNetworkSecurity.NetworkSecurity.FileCopy(sFilePath, sNewFilePath)
                                End If
                            Else
                                ' Copy the file from Azure.
                                KHNetworkSecurity.NetworkSecurity.FileCopy(CInt(sTrackReference), 0, sNewFilePath)
                            End If

                        Else
                            KHNetworkSecurity.NetworkSecurity.FileCopy(sFilePath, sNewFilePath)
                        End If
                    End If
                    ' Any failure in this block is ignored and sFilePath keeps its earlier value;
                    ' on success the later steps read the temp copy.
                    sFilePath = sNewFilePath
                Catch ex As Exception
                End Try
            End If
            Dim sDocName As String = ""
            Dim sDocument As String = ""
            Dim sType As String = ""
            Dim sFullType As String = ""
            ' A non-empty sSetDocumentClass wins over the class stored on the source attachment.
            Dim sDocClass As String = sSetDocumentClass
            Dim sSystem As String = ""
            Dim sDictationFile As String = ""
            Dim sSource As String = ""

            ' For a stored attachment the original row supplies the name, title, type, class,
            ' system and dictation flags and the source.
            If sTrackReference <> "0" Then
                Dim oCopyRS As System.Data.DataTable = Nothing
                Try
                    oCopyRS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDiaryAttachmentForCopy", {sTrackReference}).Tables.Item(0)
                Catch
                    oCopyRS = Nothing
                End Try
                If oCopyRS IsNot Nothing AndAlso oCopyRS.Rows.Count = 0 Then
                    oCopyRS.Dispose()
                    oCopyRS = Nothing
                End If
                If oCopyRS IsNot Nothing Then
                    Dim oDiaryRow As System.Data.DataRow = oCopyRS.Rows.Item(0)
                    sDocName = oDiaryRow("NAME").ToString
                    sDocument = oDiaryRow("DOCUMENT").ToString
                    sType = oDiaryRow("TYPE").ToString
                    If sSetDocumentClass = "" Then
                        sDocClass = oDiaryRow("DOCCLASS").ToString
                    End If

                    sSystem = oDiaryRow("SYSTEM").ToString
                    sDictationFile = oDiaryRow("DICTATIONFILE").ToString
                    sSource = oDiaryRow("SOURCE").ToString
                    oDiaryRow = Nothing
                    oCopyRS.Dispose()
                    oCopyRS = Nothing
                End If
            End If
            ' Without a stored title the file name without folder or extension is used; a name
            ' without a dot throws in the second Substring and keeps its extension.
            If sDocument = "" AndAlso Not String.IsNullOrEmpty(sFilePath) Then
                Try
                    sDocument = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1)
                    sDocument = sDocument.Substring(0, sDocument.LastIndexOf("."))
                Catch
                End Try
            End If
            ' The full upper-case extension is sent as the type, while sType, used afterwards only
            ' for the FOL test, is cut to three characters. Example: report.xlsx gives sFullType
            ' XLSX and sType XLS.
            If sType = "" Then
                If Not String.IsNullOrEmpty(sFilePath) Then
                    Try
                        sFullType = sFilePath.Substring(sFilePath.LastIndexOf(".") + 1).ToUpper
                        If sFullType.Length > 3 Then
                            sType = sFullType.Substring(0, 3)
                        Else
                            sType = sFullType
                        End If
                    Catch
                    End Try
                End If
            Else
                sFullType = sType
            End If
            ' Defaults when nothing supplied them: class GEN, and N for the system and dictation
            ' flags.
            If sDocClass = "" Then
                sDocClass = "GEN"
            End If
            If sSystem = "" Then
                sSystem = "N"
            End If
            If sDictationFile = "" Then
                sDictationFile = "N"
            End If
            ' Copies of stored attachments drop any _reference. marker from the title and gain
            ' (Copied) once, keeping a stored source or using Copied; outside files are always
            ' marked Captured. Example: Memo becomes Memo (Copied), and a title already holding
            ' (Copied) is left as is.
            If sTrackReference <> "0" Then
                sDocument = sDocument.Replace("_" & sTrackReference & ".", "")
                If Not sDocument.Contains("(Copied)") Then
                    sDocument += " (Copied)"
                End If
                If String.IsNullOrEmpty(sSource) Then sSource = "Copied"
            Else
                sSource = "Captured"
            End If
            ' Only docs with a title are attached; an empty sDocument skips the doc without a
            ' message.
            If Not String.IsNullOrEmpty(sDocument) Then
                ' -1 marks that no result row came back, which skips both the file copy and the
                ' cleanup below, since nTrackRef then stays 0.
                Dim nErrorCode As Integer = -1
                Dim nTrackRef As Integer = 0
                Dim sUncPath As String = ""
                Dim sPath As String = ""
                Dim sErrorMessage As String = ""
                Dim oResults As DataTable
                Try
                    Dim oNewXML As New System.Xml.XmlDocument
                    ' The request is one CreateDiaryAttachment element whose attributes describe
                    ' the new attachment; document carries the local or temp-folder path, type the
                    ' full extension, and both timestamps the current time through GetUTCTime.
                    Dim oRootElement As System.Xml.XmlElement = oNewXML.CreateElement("CreateDiaryAttachment")
                    oNewXML.AppendChild(oRootElement)
                    Dim oAttribute As System.Xml.XmlAttribute = oNewXML.CreateAttribute("diaryid")
                    oAttribute.Value = nActionID.ToString
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("name")
                    oAttribute.Value = sDocName
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("docname")
                    ' Added code to use brief title if brief
                    If oBrief Is Nothing Then
                        oAttribute.Value = sDocument
                    Else
                        ' An empty brief title falls back to the document title.
                        If String.IsNullOrEmpty(oBrief.TITLE) Then
                            oAttribute.Value = sDocument
                        Else
                            oAttribute.Value = oBrief.TITLE
                        End If
                    End If
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("document")
                    oAttribute.Value = sFilePath
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("type")
                    oAttribute.Value = sFullType
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("docclass")
                    oAttribute.Value = sDocClass
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("dateentered")
                    oAttribute.Value = Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss")
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("enterby")
                    oAttribute.Value = CurrentUser.msCurrentHandler
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("lastaccessed")
                    oAttribute.Value = Format(GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss")
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("lastaccessedby")
                    oAttribute.Value = CurrentUser.msCurrentHandler
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("system")
                    oAttribute.Value = sSystem
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("dictationfile")
                    oAttribute.Value = sDictationFile
                    oRootElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oNewXML.CreateAttribute("source")
                    oAttribute.Value = sSource
                    oRootElement.Attributes.SetNamedItem(oAttribute)

                    ' When FileText yields text it is added as a documenttext child; failures are
                    ' ignored and the attachment is created without it.
                    Try
                        Dim sText As String = String.Empty
                        sText = KHNetworkSecurity.NetworkSecurity.FileText(sFilePath)
                        If Not String.IsNullOrEmpty(sText) Then
                            Dim oRElement As System.Xml.XmlElement = oNewXML.CreateElement("documenttext")
                            oRElement.InnerText = sText
                            oRootElement.AppendChild(oRElement)
                        End If
                    Catch
                    End Try

                    Dim par As New System.Data.OleDb.OleDbParameter("pXML", OleDb.OleDbType.VarWChar, -1)
                    par.Value = oNewXML.OuterXml
                    ' The reply's first row gives the owning CaseCode, the new track reference, a
                    ' path and a UNC path, and an ErrorCode that must be 0 for the file to be
                    ' copied.
                    oResults = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CreateDiaryAttachment"), {(par)}, True)
                Catch
                    oResults = Nothing
                End Try
                If oResults IsNot Nothing AndAlso oResults.Rows.Count = 0 Then
                    oResults.Dispose()
                    oResults = Nothing
                End If
                If oResults IsNot Nothing Then
                    Dim oRwRS As System.Data.DataRow = oResults.Rows(0)

                    sMatter = oRwRS("CaseCode").ToString
                    nTrackRef = oRwRS("NewTrackReference")
                    sPath = oRwRS("Path")
                    sUncPath = oRwRS("UNCPath")
                    nErrorCode = oRwRS("ErrorCode")
                    sErrorMessage = oRwRS("ErrorMessage")
                    oResults.Dispose()
                    oResults = Nothing
                End If
                ' FOL entries get the database row but no file copy and no cleanup.
                If sType <> "FOL" Then
                    If nErrorCode = 0 Then
                        ' The upper-case extension of the UNC target goes to CopyToNewPath.
                        ' Example: a target ending in name.docx gives DOCX, and a target without a
                        ' dot gives an empty string.
                        Dim sShortName As String = sUncPath
                        Dim nPos As Integer = sShortName.LastIndexOf("\")
                        If nPos > -1 Then
                            sShortName = sShortName.Substring(nPos + 1)
                        End If
                        nPos = sShortName.LastIndexOf(".")
                        If nPos > -1 Then
                            sShortName = sShortName.Substring(nPos + 1).ToUpper
                        Else
                            sShortName = ""
                        End If
                        Dim bMovedOK As Boolean = False
                        Try
                            ' The UNC path is tried first and sPath second; if the first attempt
                            ' throws, the Catch tries sPath once more, and only when that also
                            ' throws is the new attachment row deleted and bCheck set.
                            bMovedOK = NSDocItem.CopyToNewPath(sFilePath, sUncPath, sShortName, nTrackRef, 0, sMatter, bIsAttachToMakeReadonly)
                            If bMovedOK = False Then
                                bMovedOK = NSDocItem.CopyToNewPath(sFilePath, sPath, sShortName, nTrackRef, 0, sMatter, bIsAttachToMakeReadonly)
                            End If
                            If bMovedOK Then
                                ' After a successful copy, StoreFile is called with the new
                                ' reference while IManageHandler.bImanageActive is set, and with a
                                ' brief the file is linked through AddBriefAttachment, ignoring a
                                ' failing link.
                                If IManageHandler.bImanageActive Then IManageHandler.StoreFile(nTrackRef.ToString)
                                If oBrief IsNot Nothing Then
                                    Try
                                        Dim BriefParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("BriefID", OleDb.OleDbType.Integer), New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)}
                                        BriefParams(0).Value = oBrief.ID
                                        BriefParams(1).Value = nTrackRef
                                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AddBriefAttachment"), BriefParams, True)
                                    Catch
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            Try
                                bMovedOK = NSDocItem.CopyToNewPath(sFilePath, sPath, sShortName, nTrackRef, 0, sMatter, bIsAttachToMakeReadonly)
                                If bMovedOK Then
                                    If IManageHandler.bImanageActive Then IManageHandler.StoreFile(nTrackRef.ToString)
                                    If oBrief IsNot Nothing Then
                                        Try
                                            Dim BriefParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("BriefID", OleDb.OleDbType.Integer), New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)}
                                            BriefParams(0).Value = oBrief.ID
                                            BriefParams(1).Value = nTrackRef
                                            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AddBriefAttachment"), BriefParams, True)
                                        Catch
                                        End Try
                                    End If
                                End If
                            Catch
                                Try
                                    If nTrackRef <> 0 Then
                                        DBCode.ExecuteNonQueryStayConnected("DeleteDiaryAttachment", {nTrackRef.ToString})
                                    End If
                                Catch
                                End Try
                                bCheck = True
                            End Try
                        End Try

                    Else
                        ' A non-zero ErrorCode removes the attachment row just created, when it
                        ' has a reference.
                        If nTrackRef <> 0 Then
                            DBCode.ExecuteNonQueryStayConnected("DeleteDiaryAttachment", {nTrackRef.ToString})
                        End If
                    End If
                End If
            End If

        Next

        ' Navigation runs only when no file copy failed on both targets and some attachment gave a
        ' matter code; it uses sMatter from the last created attachment.
        If bCheck = False Then
            Select Case nGoTo
                ' Makes the matter current, resets the current action and selects nActionID on the
                ' case diary page.
                Case GoToWhere.CaseDiary
                    If Not String.IsNullOrEmpty(sMatter) Then
                        SetCurrentMatterAndFormFields(sMatter)
                        Globals.oMainWindow.moCurrentAction = New CurrentAction
                        CType(Globals.oMainWindow.MainBottomMenu.SetActive("ClientCase"), CaseDiaryPage).SelectDiaryItem(nActionID)
                    End If
                ' Opens the client-case menu, selects the document manager entry and tells the
                ' case documents page to preselect the action with no particular document; an
                ' existing page is reused before a new one is requested.
                Case GoToWhere.DocManager
                    If Not String.IsNullOrEmpty(sMatter) Then
                        SetCurrentMatterAndFormFields(sMatter)
                        Globals.oMainWindow.moCurrentAction = New CurrentAction
                        Dim oCaseDocs As CaseDocumentsPage = Nothing
                        Globals.oMainWindow.MainBottomMenu.SetItemActive(Globals.oMainWindow.MainBottomMenu.btnBottomMenuClientCaseOptions)
                        Globals.oMainWindow.MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup = Globals.oMainWindow.MainSideMenu.ctrSideMenuClientCase.navBar.Groups(0)
                        Globals.oMainWindow.MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup.SelectedItem = Globals.oMainWindow.MainSideMenu.ctrSideMenuClientCase.smDocumentManager
                        Try
                            oCaseDocs = Globals.oMainWindow.MainCenterForm.GetCaseDocumentsPageNoRemove()
                            If oCaseDocs Is Nothing Then
                                oCaseDocs = Globals.oMainWindow.MainCenterForm.GetCaseDocumentsPage()
                            End If
                        Catch
                        End Try
                        If oCaseDocs IsNot Nothing Then
                            oCaseDocs.PreselectAction = nActionID
                            oCaseDocs.PreselectTrackReference = 0
                            oCaseDocs.PreselectIMDocID = String.Empty
                        End If
                    End If
                Case GoToWhere.Stay
            End Select
        End If
        Return nActionID
    End Function

    ''' <summary>
    ''' Produces a PDF next to a temp-folder copy of the input and returns its path, an empty string
    ''' on failure, or the input path itself for extensions with no branch. strExtension must be
    ''' upper-case without a dot, since every comparison is exact. The LanneVan.Pose converter is
    ''' tried first; OFT, PPT, PPTX and ODC skip it and, with any non-zero converter response, go to
    ''' Office automation through COM.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, ByVal sTempFolder As String, ByVal strExtension As String, ByVal bIncludeTrackChanges As Boolean) As String

        Dim strShortFileNameDoc As String = ""

        If strOriginalFileDoc <> "" Then
            Try
                ' The input is copied into sTempFolder unless already there, and only the copy is
                ' used afterwards, so outputs land in sTempFolder when the copy succeeds. Example:
                ' Report.docx from any folder becomes sTempFolder\Report.docx and gives
                ' sTempFolder\Report.PDF.
                strShortFileNameDoc = strOriginalFileDoc.Substring(strOriginalFileDoc.LastIndexOf("\") + 1)
            Catch ex As Exception
                strShortFileNameDoc = strOriginalFileDoc
            End Try
            Try
                If strOriginalFileDoc <> sTempFolder + "\" + strShortFileNameDoc Then
                    KHNetworkSecurity.NetworkSecurity.FileCopy(strOriginalFileDoc, sTempFolder + "\" + strShortFileNameDoc)
                End If
                strOriginalFileDoc = sTempFolder + "\" + strShortFileNameDoc
            Catch ex As Exception
            End Try
        End If
        ' A converter response of 0 settles the result: the converted file's path if it exists,
        ' otherwise an empty string without trying Office.
        If strExtension <> "OFT" AndAlso strExtension <> "PPT" AndAlso strExtension <> "PPTX" AndAlso strExtension <> "ODC" Then
            Dim oResult As LanneVan.ConverterResult = Nothing
            Try
                ' Only DOC and DOCX pass bIncludeTrackChanges to the converter.
                If strExtension = "DOC" Or strExtension = "DOCX" Then
                    oResult = LanneVan.Pose.ConvertToPDF(strOriginalFileDoc, sTempFolder, bIncludeTrackChanges)
                Else
                    oResult = LanneVan.Pose.ConvertToPDF(strOriginalFileDoc, sTempFolder)
                End If
            Catch ex As Exception
            End Try
            If oResult.Response = 0 Then
                Dim bFileExists As Boolean
                Try
                    bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(oResult.ConvertedFile)
                Catch ex As Exception
                    Return ""
                End Try
                If bFileExists Then
                    Return oResult.ConvertedFile
                Else
                    Return String.Empty
                End If
            End If
        End If
        Select Case strExtension
            ' Mail items are opened in Outlook, saved as RTF next to the input, then opened in
            ' Word and exported; the PDF name replaces the original extension, so Note.msg gives
            ' Note.msg.RTF and Note.PDF.
            Case "MSG", "OFT"
                Dim oolApp As Object = Nothing
                Dim oItem As Object = Nothing
                Dim wdApp As Object = Nothing
                Try
                    oolApp = Nothing
                    Try
                        ' A running Outlook is reused first, then GetObject is tried, and only
                        ' then a new instance; a failure to create one is logged and gives an
                        ' empty string.
                        oolApp = Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                    Catch ex As Exception
                    End Try
                    If oolApp Is Nothing Then
                        Try
                            oolApp = GetObject(, "Outlook.Application")
                        Catch ex As Exception
                            Try
                                oolApp = CreateObject("Outlook.Application")
                            Catch ex2 As Exception
                                Application.LogHandledError(ex2)
                                Return ""
                            End Try
                        End Try
                    End If
                    If oolApp Is Nothing Then
                        Return ""
                    End If

                    Try
                        ' Attributes are reset to Normal before opening, with failures ignored.
                        KHNetworkSecurity.NetworkSecurity.FileSetAttributes(strOriginalFileDoc, IO.FileAttributes.Normal)
                    Catch
                    End Try

                    If strExtension = "OFT" Then
                        ' OFT templates open through CreateItemFromTemplate and MSG files through
                        ' Session.OpenSharedItem; the item is then released before Word is used.
                        oItem = oolApp.CreateItemFromTemplate(strOriginalFileDoc)
                    Else
                        oItem = oolApp.Session.OpenSharedItem(strOriginalFileDoc)
                    End If

                    oItem.SaveAs(strOriginalFileDoc & ".RTF", 1)
                    oItem.Close(1)
                    Try
                        If oItem IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
                        End If
                        oItem = Nothing
                    Catch ex As Exception
                    End Try
                    wdApp = Globals.GetOrCreateCOMObject("Word.Application")
                    ' The count of documents open before the export decides whether Word is quit
                    ' afterwards, so a Word session that already had documents stays open.
                    Dim nWasAlreadyOpen As Integer = 0
                    Try
                        nWasAlreadyOpen = wdApp.Documents.Count
                    Catch
                    End Try
                    Dim nVersion As Integer = 0
                    Try
                        Dim sVersion As String = wdApp.Version
                        ' The major version is the text before the first dot, so 16.0 gives 16;
                        ' below 12, or when the version cannot be read and stays 0, the method
                        ' returns an empty string.
                        nVersion = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    If nVersion < 12 Then
                        If nWasAlreadyOpen = 0 Then
                            wdApp.Quit(0)
                        End If
                        Try
                            If wdApp IsNot Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(wdApp)
                            End If
                            wdApp = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If
                    ' bIncludeTrackChanges chooses export with markup or content only.
                    If bIncludeTrackChanges Then
                        wdApp.Documents.Open(strOriginalFileDoc & ".RTF").ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", ExportFormat:=Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup)
                    Else
                        wdApp.Documents.Open(strOriginalFileDoc & ".RTF").ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", ExportFormat:=Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent)
                    End If

                    If nWasAlreadyOpen = 0 Then
                        wdApp.Quit(0)
                    End If
                    Try
                        If wdApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(wdApp)
                        End If
                        wdApp = Nothing
                    Catch ex As Exception
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        ' Success is judged by the PDF file existing afterwards, not by the export
                        ' call.
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bFileExists Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If wdApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(wdApp)
                        End If
                        wdApp = Nothing
                    Catch ex2 As Exception
                    End Try
                    Return ""
                End Try
            ' Word formats are opened and exported directly; the document is saved before and
            ' after the export and then closed without saving, and Word is quit only when nothing
            ' was open before.
            Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML", "ODT", "MHT", "MHTML"
                Dim wdApp As Microsoft.Office.Interop.Word.Application = Nothing
                Dim wdFile As Microsoft.Office.Interop.Word.Document
                Try
                    wdApp = CType(Globals.GetOrCreateCOMObject("Word.Application"), Microsoft.Office.Interop.Word.Application)
                    wdFile = Nothing
                    Dim nWasAlreadyOpen As Integer = 0
                    Try
                        nWasAlreadyOpen = wdApp.Documents.Count
                    Catch
                    End Try
                    With wdApp.Documents
                        wdFile = .Open(strOriginalFileDoc)
                    End With
                    wdFile.Save()
                    If bIncludeTrackChanges Then
                        wdFile.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF,, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup, False, True, Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    Else
                        wdFile.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF,, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent, False, True, Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    End If
                    wdFile.Save()
                    wdFile.Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                    Try
                        If wdFile IsNot Nothing Then
                            Runtime.InteropServices.Marshal.FinalReleaseComObject(wdFile)
                        End If
                        wdFile = Nothing
                    Catch ex As Exception
                    End Try
                    If nWasAlreadyOpen = 0 Then
                        wdApp.Quit(0)
                    End If
                    Try
                        If wdApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(wdApp)
                        End If
                        wdApp = Nothing
                    Catch ex As Exception
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bFileExists Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If wdApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(wdApp)
                        End If
                        wdApp = Nothing
                    Catch ex2 As Exception
                    End Try
                    Return ""
                End Try
            ' PowerPoint is used only from major version 14; FWDoEvents and the half-second sleeps
            ' pause between open, export, close and quit. PowerPoint is quit at the end even when
            ' it was already running.
            Case "PPT", "PPTX"
                Dim poApp As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim poFile As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                Try
                    poApp = CType(Globals.GetOrCreateCOMObject("PowerPoint.Application"), Microsoft.Office.Interop.PowerPoint.Application)
                    FWDoEvents()
                    Dim nVersion As Integer = 0
                    Try
                        Dim sVersion As String = poApp.Version
                        nVersion = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    If nVersion < 14 Then
                        Try
                            If poApp IsNot Nothing Then
                                poApp.Quit()
                                Runtime.InteropServices.Marshal.ReleaseComObject(poApp)
                            End If
                            poApp = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If

                    poFile = poApp.Presentations.Open(strOriginalFileDoc, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    FWDoEvents()
                    Try
                        ' An export failure is swallowed; the existence test below then returns an
                        ' empty string.
                        poFile.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, Microsoft.Office.Core.MsoTriState.msoFalse, Nothing, Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True)
                    Catch ex As Exception
                    End Try

                    System.Threading.Thread.Sleep(500)
                    FWDoEvents()
                    Try
                        poFile.Close()
                    Catch ex As Exception
                    End Try
                    FWDoEvents()
                    Try
                        poApp.Quit()
                    Catch ex As Exception
                    End Try
                    System.Threading.Thread.Sleep(500)
                    FWDoEvents()
                Catch ex As Exception
                    Try
                        If poFile IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(poFile)
                        End If
                        poFile = Nothing
                    Catch ex2 As Exception
                    End Try
                    Try
                        If poApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(poApp)
                        End If
                        poApp = Nothing
                    Catch ex2 As Exception
                    End Try
                    Return ""
                End Try
                ' On the normal path the presentation and application references are released here
                ' before the PDF is checked.
                Try
                    If poFile IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(poFile)
                    End If
                    poFile = Nothing
                Catch ex As Exception
                End Try
                Try
                    If poApp IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(poApp)
                    End If
                    poApp = Nothing
                Catch ex As Exception
                End Try
                Dim bFileExists As Boolean = False
                Try
                    bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                Catch ex As Exception
                    Return ""
                End Try
                If bFileExists Then
                    Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                Else
                    Return ""
                End If
            ' Spreadsheets, including ODC, are opened in Excel and the workbook exported; Excel is
            ' quit only when no workbook was open beforehand.
            Case "XLS", "XLSX", "CSV", "ODC", "ODS"
                Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim xlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
                Try
                    Dim nAlreadyOpen As Integer = 0
                    xlApp = CType(Globals.GetOrCreateCOMObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)
                    Try
                        nAlreadyOpen = xlApp.Workbooks.Count
                    Catch
                    End Try

                    xlBook = xlApp.Workbooks.Open(strOriginalFileDoc, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)
                    xlBook.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", 0, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)
                    xlBook.Close(False)
                    Try
                        If xlBook IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(xlBook)
                        End If
                        xlBook = Nothing
                    Catch ex As Exception
                    End Try
                    If nAlreadyOpen = 0 Then xlApp.Quit()
                    Try
                        If xlApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(xlApp)
                        End If
                        xlApp = Nothing
                    Catch ex As Exception
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bFileExists Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If xlBook IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(xlBook)
                        End If
                        xlBook = Nothing
                    Catch ex2 As Exception

                    End Try
                    Try
                        If xlApp IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(xlApp)
                        End If
                        xlApp = Nothing
                    Catch ex2 As Exception

                    End Try
                    Return ""
                End Try

            ' Extensions with no branch return the input path, which is the temp copy when copying
            ' succeeded.
            Case Else
        End Select
        Return strOriginalFileDoc
    End Function

    ''' <summary>
    ''' Records an access to this document by the current handler with a reason through the
    ''' LogDocumentAccess statement; errors are ignored so logging does not interrupt the caller. A
    ''' null reason becomes empty, and one over 500 characters is cut to 500 and trimmed to fit the
    ''' parameter size.
    ''' </summary>
    Public Sub LogAccess(ByVal sReason As String)
        Dim pars As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer), New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10), New System.Data.OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, 500)}
        pars(0).Value = TrackReference
        pars(1).Value = CurrentUser.msCurrentHandler
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        ElseIf sReason.Length > 500 Then
            sReason = sReason.Substring(0, 500).Trim
        End If
        pars(2).Value = sReason
        Try
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("LogDocumentAccess"), pars, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shared form for callers holding only a track reference, with the same truncation and error
    ''' handling as the instance method.
    ''' </summary>
    Public Shared Sub LogAccess(ByVal nTrackReference As Integer, ByVal sReason As String)
        Dim pars As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer), New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10), New System.Data.OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, 500)}
        pars(0).Value = nTrackReference
        pars(1).Value = CurrentUser.msCurrentHandler
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        ElseIf sReason.Length > 500 Then
            sReason = sReason.Substring(0, 500).Trim
        End If
        pars(2).Value = sReason
        Try
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("LogDocumentAccess"), pars, True)
        Catch
        End Try
    End Sub

End Class
