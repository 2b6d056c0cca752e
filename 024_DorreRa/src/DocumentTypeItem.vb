''' <summary>
''' Display document types and the file extensions that belong to them
''' </summary>
Public Class DocumentTypeItem

#Region "Methods"

    ''' <summary>
    ''' Determine a short description for the document type for the file extension
    ''' </summary>
    ''' <param name="sExtension">document extension</param>
    ''' <returns>short description string</returns>
    Public Shared Function TypeDescriptionFromExtension(ByVal sExtension As String) As Object
        Try

            ' Nothing and "" both give "Unknown" before ToUpper is reached, so the Select never
            ' sees a null.
            If String.IsNullOrEmpty(sExtension) Then Return "Unknown"

            ' The extension is expected without the leading dot. For example, "pdf" and "PDF" both
            ' give "PDF", but ".pdf" gives "Unknown". The function is declared As Object, yet
            ' every path returns a String.
            Select Case sExtension.ToUpper

                ' These extension groups must stay in step with ListExtensionsForDisplayType. The
                ' category strings must also match ListDisplayTypesForSelection exactly, or a type
                ' and its extensions will not find each other.
                Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                    TypeDescriptionFromExtension = "Image"

                Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                    TypeDescriptionFromExtension = "Multimedia"

                Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                    TypeDescriptionFromExtension = "Audio"

                Case "HTML", "HTM", "XML"
                    TypeDescriptionFromExtension = "Web Page"

                Case "XLS", "XLSX", "CSV", "ODS"
                    TypeDescriptionFromExtension = "Spreadsheet"

                Case "MSG", "EML", "OFT"
                    TypeDescriptionFromExtension = "E-Mail"

                Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                    TypeDescriptionFromExtension = "Document"

                Case "PDF"
                    TypeDescriptionFromExtension = "PDF"

                Case "PPT", "PPTX", "ODP"
                    TypeDescriptionFromExtension = "Presentation"

                Case "XPS"
                    TypeDescriptionFromExtension = "XPS Document"

                Case Else
                    TypeDescriptionFromExtension = "Unknown"

            End Select

        Catch
            ' Any exception during the lookup is treated like an unrecognised extension.
            Return "Unknown"
        End Try
    End Function


    ''' <summary>
    ''' Get list of document types for selection
    ''' </summary>
    ''' <returns>List(Of DocumentTypeItem) - each item with its display type and extensions</returns>
    Public Shared Function ListDisplayTypesForSelection() As List(Of DocumentTypeItem)
        ' The items are added in the order shown to the user. Each DisplayType assignment also
        ' fills that item's Extensions through the property setter.
        Dim u As New List(Of DocumentTypeItem)

        Dim oDTI As New DocumentTypeItem
        oDTI.DisplayType = "Image"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Multimedia"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Audio"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Web Page"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Spreadsheet"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "E-Mail"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Document"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "PDF"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "Presentation"
        u.Add(oDTI)

        oDTI = New DocumentTypeItem
        oDTI.DisplayType = "XPS Document"
        u.Add(oDTI)

        Return u
    End Function

    Public Shared Function ListExtensionsForDisplayType(ByVal sDisplayType As String) As List(Of String)
        Dim d As New List(Of String)

        ' An unknown display type, Nothing or a spelling that differs from these case labels
        ' returns an empty list, not Nothing.
        Select Case sDisplayType
            Case "Image"
                d.Add("BMP")
                d.Add("GIF")
                d.Add("G3N")
                d.Add("JPG")
                d.Add("JPEG")
                d.Add("JPE")
                d.Add("PNG")
                d.Add("TIF")
                d.Add("TIFF")

            Case "Multimedia"
                d.Add("MOV")
                d.Add("MP4")
                d.Add("MPG")
                d.Add("MPEG")
                d.Add("AVI")
                d.Add("WMV")
                d.Add("SWF")

            Case "Audio"
                d.Add("MP3")
                d.Add("3GP")
                d.Add("WAV")
                d.Add("WMA")
                d.Add("OGG")
                d.Add("FLAC")

            Case "Web Page"
                d.Add("HTML")
                d.Add("HTM")
                d.Add("XML")

            Case "Spreadsheet"
                d.Add("XLS")
                d.Add("XLSX")
                d.Add("CSV")
                d.Add("ODS")

            Case "E-Mail"
                d.Add("MSG")
                d.Add("OFT")
                d.Add("EML")

            Case "Document"
                d.Add("DOC")
                d.Add("DOCX")
                d.Add("RTF")
                d.Add("INI")
                d.Add("TXT")
                d.Add("ODT")

            Case "PDF"
                d.Add("PDF")

            Case "Presentation"
                d.Add("PPT")
                d.Add("PPTX")
                d.Add("ODP")

            Case "XPS Document"
                d.Add("XPS")

        End Select

        ' A new list is built on every call, so callers can modify it without affecting other
        ' items.
        Return d
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' user readable name
    ''' </summary>    
    Dim msDisplayType As String
    ''' <summary>
    ''' user readable name
    ''' </summary>
    ''' <remarks>setting the name also picks up the extensions for it</remarks>
    Public Property DisplayType() As String
        Get
            Return msDisplayType
        End Get
        Set(ByVal value As String)
            ' Setting the name always replaces the extension list, so DisplayType and Extensions
            ' cannot drift apart.
            msDisplayType = value

            ' Pick up extensions 
            mExtensions = ListExtensionsForDisplayType(value)
        End Set
    End Property

    ''' <summary>
    ''' List of extensions for display type, read from routine - kept consistent
    ''' </summary>
    Dim mExtensions As List(Of String)
    ''' <summary>
    ''' List of extensions for display type, read from routine - kept consistent
    ''' </summary>
    Public Property Extensions() As List(Of String)
        Get
            ' Only reached when DisplayType was never set. It assigns the property to itself so
            ' that the setter loads the list. A Nothing display type matches no case, so
            ' mExtensions becomes an empty list rather than Nothing, and this branch then does not
            ' run again.
            If IsNothing(mExtensions) Then Me.DisplayType = DisplayType
            Return mExtensions
        End Get
        Set(ByVal value As List(Of String))

        End Set
    End Property

#End Region

End Class

''' <summary>
''' Information about errors to report to user/IA
''' </summary>
Public Class DocumentListIssue

    Private _Issue As String
    Public Property Issue() As String
        Get
            Return _Issue
        End Get
        Set(ByVal value As String)
            _Issue = value
        End Set
    End Property

    Private _Data As String
    Public Property Data() As String
        Get
            Return _Data
        End Get
        Set(ByVal value As String)
            _Data = value
        End Set
    End Property

End Class

''' <summary>
''' Representation of a stored version of a document
''' </summary>
Public Class DocumentVersioningItem

#Region "Methods"

    ''' <summary>
    ''' Get a list of all shadow copies of this document
    ''' </summary>
    ''' <param name="oDLI">DocumentListItem in question</param>
    ''' <returns>List of DocumentVersioningItem</returns>
    Public Shared Function GetDocumentHistory(ByVal oDLI As DocumentListItem) As List(Of DocumentVersioningItem)
        Dim results As New List(Of DocumentVersioningItem)

        Dim oDT As DataTable = Nothing

        Try
            ' oDLI is dereferenced inside the Try, so a Nothing item, a failed call or a result
            ' with no tables all reach the Catch below, which passes the exception on.
            oDT = DBCode.FillDataSetWithoutTransactionStayConnected("GetDocumentVersioning",
                                                                    oDLI.TrackReference.ToString,
                                                                    oDLI.RowIMDocID).Tables(0)
        Catch
            ' Any failure is passed on to the caller, so an error is not mistaken for a document
            ' with no stored versions.
            Throw
        End Try

        If oDT Is Nothing Then Return results

        ' This early exit disposes the table in the same way as the normal path at the end.
        If oDT.Rows.Count = 0 Then
            oDT.Dispose()
            oDT = Nothing
            Return results
        End If

        For Each dr As DataRow In oDT.Rows
            Dim oAdd As New DocumentVersioningItem
            ' Rows with a null DAVID are skipped entirely. Every item returned has a real ID, but
            ' the list can be shorter than the row count.
            If Not IsDBNull(dr.Item("DAVID")) Then   'don't add unless real row
                oAdd.ID = dr.Item("DAVID")
                If Not IsDBNull(dr.Item("TrackReference")) Then
                    oAdd.Trackreference = dr.Item("TrackReference")
                Else
                    ' A null TrackReference or Version becomes 0, so 0 means "not recorded" as
                    ' well as any real zero.
                    oAdd.Trackreference = 0
                End If
                ' ToString turns a DBNull into an empty string, so the string columns here are
                ' never Nothing. Only the Integer and Date columns need the explicit DBNull
                ' checks.
                oAdd.IMDocID = dr.Item("IMDocID").ToString
                If Not IsDBNull(dr.Item("Version")) Then
                    oAdd.Version = dr.Item("Version")
                Else
                    oAdd.Version = 0
                End If
                oAdd.FilePath = dr.Item("FilePath").ToString
                oAdd.ShortComments = dr.Item("ShortComments").ToString
                oAdd.Comments = dr.Item("Comments").ToString
                If Not IsDBNull(dr.Item("Timestamp")) Then
                    oAdd.Timestamp = dr.Item("Timestamp")
                Else
                    ' Timestamp is a DateTime, so Nothing stores DateTime.MinValue rather than an
                    ' empty value. Callers must test for MinValue to detect a missing upload time.
                    oAdd.Timestamp = Nothing
                End If
                oAdd.Handler = dr.Item("Handler").ToString
                oAdd.HandlerName = dr.Item("HandlerName").ToString
                ' Every returned item points at the same DocumentListItem instance that was passed
                ' in.
                oAdd.oDLI = oDLI
                results.Add(oAdd)
            End If
        Next

        oDT.Dispose()
        oDT = Nothing

        Return results
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Associated DocumentListItem, contains previous and useful content
    ''' </summary>
    Private _oDLI As DocumentListItem
    ''' <summary>
    ''' Associated DocumentListItem, contains previous and useful content
    ''' </summary>
    Public Property oDLI() As DocumentListItem
        Get
            Return _oDLI
        End Get
        Set(ByVal value As DocumentListItem)
            _oDLI = value
        End Set
    End Property

    ''' <summary>
    ''' Document Archive ID for shadow uploads
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' Document Archive ID for shadow uploads
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Document Archive history trackbacks / matter
    ''' </summary>
    Private _Trackreference As Integer
    ''' <summary>
    ''' Document Archive history trackbacks / matter
    ''' </summary>
    Public Property Trackreference() As Integer
        Get
            Return _Trackreference
        End Get
        Set(ByVal value As Integer)
            _Trackreference = value
        End Set
    End Property

    ''' <summary>
    ''' Document Archive global id
    ''' </summary>
    Private _IMDocID As String
    ''' <summary>
    ''' Document Archive global id
    ''' </summary>
    Public Property IMDocID() As String
        Get
            Return _IMDocID
        End Get
        Set(ByVal value As String)
            _IMDocID = value
        End Set
    End Property

    ''' <summary>
    ''' Version number
    ''' </summary>
    Private _Version As Integer
    ''' <summary>
    ''' Version number
    ''' </summary>
    Public Property Version() As Integer
        Get
            Return _Version
        End Get
        Set(ByVal value As Integer)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' FilePath and Filename
    ''' </summary>
    Private _FilePath As String
    ''' <summary>
    ''' FilePath and Filename
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return _FilePath
        End Get
        Set(ByVal value As String)
            _FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Initial short comments
    ''' </summary>
    Private _ShortComments As String
    ''' <summary>
    ''' Initial short comments
    ''' </summary>
    Public Property ShortComments() As String
        Get
            Return _ShortComments
        End Get
        Set(ByVal value As String)
            _ShortComments = value
        End Set
    End Property

    ''' <summary>
    ''' Initial comments
    ''' </summary>
    Private _Comments As String
    ''' <summary>
    ''' Initial comments
    ''' </summary>
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' Timestamp of upload
    ''' </summary>
    Private _Timestamp As DateTime
    ''' <summary>
    ''' Timestamp of upload
    ''' </summary>
    Public Property Timestamp() As DateTime
        Get
            Return _Timestamp
        End Get
        Set(ByVal value As DateTime)
            _Timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' Scanner or uploader
    ''' </summary>
    Private _Handler As String
    ''' <summary>
    ''' Scanner or uploader
    ''' </summary>
    Public Property Handler() As String
        Get
            Return _Handler
        End Get
        Set(ByVal value As String)
            _Handler = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the handler to be used for descriptions
    ''' </summary>
    Private _HandlerName As String
    ''' <summary>
    ''' Name of the handler to be used for descriptions
    ''' </summary>
    Public Property HandlerName() As String
        Get
            Return _HandlerName
        End Get
        Set(ByVal value As String)
            _HandlerName = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Representation of a Search Index 
''' </summary>
Public Class DTSearchIndex

#Region "Properties"

    Private _ID As Integer
    ''' <summary>
    ''' local fingerprint
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _IndexName As String
    ''' <summary>
    ''' unique name
    ''' </summary>
    Public Property IndexName() As String
        Get
            Return _IndexName
        End Get
        Set(ByVal value As String)
            _IndexName = value
        End Set
    End Property

    Private _IndexPath As String
    ''' <summary>
    ''' server path without the index name
    ''' </summary>
    Public Property IndexPath() As String
        Get
            Return _IndexPath
        End Get
        Set(ByVal value As String)
            _IndexPath = value
        End Set
    End Property

    ''' <summary>
    ''' Evlavel, Web, Folder, others
    ''' </summary>
    Private _IndexType As String
    ''' <summary>
    ''' Evlavel, Web, Folder, others
    ''' </summary>
    Public Property IndexType() As String
        Get
            Return _IndexType
        End Get
        Set(ByVal value As String)
            _IndexType = value
        End Set
    End Property

    ''' <summary>
    ''' whether to show the index to the end user by default
    ''' </summary>
    Private _IncludeByDefault As Integer
    ''' <summary>
    ''' whether to show the index to the end user by default
    ''' </summary>
    Public Property IncludeByDefault() As Integer
        Get
            Return _IncludeByDefault
        End Get
        Set(ByVal value As Integer)
            _IncludeByDefault = value
        End Set
    End Property

    ''' <summary>
    ''' default to on in the search index checkboxes at the beginning of the session
    ''' </summary>
    Private _Include As Integer
    ''' <summary>
    ''' default to on in the search index checkboxes at the beginning of the session
    ''' </summary>
    Public Property Include() As Integer
        Get
            Return _Include
        End Get
        Set(ByVal value As Integer)
            _Include = value
        End Set
    End Property

    ''' <summary>
    ''' Local server path to the index, i.e. C:\Temp
    ''' </summary>
    Private _LocalIndexPath As String
    ''' <summary>
    ''' Local server path to the index, i.e. C:\Temp
    ''' </summary>
    Public Property LocalIndexPath() As String
        Get
            Return _LocalIndexPath
        End Get
        Set(ByVal value As String)
            _LocalIndexPath = value
        End Set
    End Property

    ''' <summary>
    ''' Local client path to search as needed, like Y:\Helpers\dtSearchSearch.exe
    ''' </summary>
    Private _LocalDTSearch As String
    ''' <summary>
    ''' Local client path to search as needed, like Y:\Helpers\dtSearchSearch.exe
    ''' </summary>
    Public Property LocalDTSearch() As String
        Get
            Return _LocalDTSearch
        End Get
        Set(ByVal value As String)
            _LocalDTSearch = value
        End Set
    End Property

    ''' <summary>
    ''' original name of the index
    ''' </summary>
    Public msOriginalName As String

    ''' <summary>
    ''' original path of the index
    ''' </summary>
    Public msOriginalPath As String

    ''' <summary>
    ''' original type of the index
    ''' </summary>
    Public msOriginalType As String

    ''' <summary>
    ''' private containing the list of index types
    ''' </summary>
    Private Shared moIndexTypes As DataTable

    ''' <summary>
    ''' index types listing
    ''' </summary>
    Public Shared ReadOnly Property DTIndexTypes() As DataTable
        Get
            ' Built once per process and cached. Later reads return the same DataTable object, not
            ' a copy.
            If Not moIndexTypes Is Nothing Then
                Return moIndexTypes
            End If

            moIndexTypes = New DataTable
            moIndexTypes.Columns.Add("IndexType")
            moIndexTypes.Rows.Add("Evlavel")
            moIndexTypes.Rows.Add("Web")
            moIndexTypes.Rows.Add("Folder")
            moIndexTypes.Rows.Add("Other")
            Return moIndexTypes
        End Get
    End Property

    ''' <summary>
    ''' list of index types
    ''' </summary>
    Public ReadOnly Property IndexTypes() As DataTable
        Get
            ' This shares the same Shared table as DTIndexTypes. Whichever property is read first
            ' builds it, and every caller afterwards gets that same instance, so rows changed
            ' through one property show up through the other.
            If Not moIndexTypes Is Nothing Then
                Return moIndexTypes
            End If

            moIndexTypes = New DataTable
            moIndexTypes.Columns.Add("IndexType")
            moIndexTypes.Rows.Add("Evlavel")
            moIndexTypes.Rows.Add("Web")
            moIndexTypes.Rows.Add("Folder")
            moIndexTypes.Rows.Add("Other")
            Return moIndexTypes
        End Get
    End Property

    ''' <summary>
    ''' This passes straight through to the current KHSkin value on every read and caches nothing,
    ''' so an index row always reflects the active skin.
    ''' </summary>
    Public ReadOnly Property DevExpressTheme As String
        Get
            Return KHSkins.KHSkin.DevExpressTheme
        End Get
    End Property

    ''' <summary>
    '''   skins changing depending on the value
    ''' </summary>
    Public ReadOnly Property bgHighlightBrushKey As String
        Get
            ' Read fresh from KHSkin on each access, like DevExpressTheme.
            Return KHSkins.KHSkin.bgHighlightBrushKey
        End Get
    End Property

#End Region

End Class
