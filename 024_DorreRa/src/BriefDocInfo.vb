' Holds the descriptive fields of one document in a brief (names, dates, file and mirror
' locations, section, ordering and page numbers) and turns its file extension into a display type
' and a list icon. Setting DocumentType runs the DocumentTypeItem lookup, DocumentDisplayType
' falls back to that same lookup when empty, and DisplayType maps the stored description to one of
' the shared icons. Each icon is loaded from resources through ResCode the first time it is asked
' for and then shared by every instance. Each instance also keeps the icon it picked first.
Imports System.Windows

Public Class BriefDocInfo
    Public Property recordid As Integer
    Public Property DocumentName As String
    Public Property DocumentDate As String
    Public Property DocumentDateTime As Date
    Public Property TrackReference As Integer
    Public Property IMDocID As String
    Public Property FileLocation As String
    Public Property DocumentClass As String
    ''' <summary>
    ''' Defaults to Visible, so the move buttons show for every document unless a caller hides them.
    ''' </summary>
    Public Property ShowDocMoveButtons As Visibility = Visibility.Visible
    Public Property SectionID As Integer
    Public Property MatterUniqueID As Integer
    Public Property MirrorOriginal As String
    Public Property MirrorPath As String
    Public Property MirrorUpToDate As Boolean
    Public Property MirrorRegenerate As Boolean
    Public Property SortOrder As Integer
    Public Property LocalCopy As String
    Public Property BriefPageNumber As Integer
    Public Property BriefTOCPageNumber As Integer
    Public Property BriefBookmark As String
    Public Property TotalDocPages As Integer
    Public Property Section As String
    Public Property SectionNameOnly As String
    Public Property SectionObject As BriefSectionItem
    Public Property ActionType As String
    Public Property Priority As String

    ''' <summary>
    ''' The class never creates this dictionary, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Public Property FilePages As Dictionary(Of Integer, String)

#Region "File Icon Handling"
    Public Property DocumentType As String
        Set(value As String)
            msDocumentType = value
            msDocumentDisplayType = "Unknown"
            msDocumentDisplayType = CStr(DocumentTypeItem.TypeDescriptionFromExtension(msDocumentType))
        End Set
        Get
            ' Nothing is turned into an empty string and stored, so this getter never returns
            ' Nothing.
            If String.IsNullOrEmpty(msDocumentType) Then
                msDocumentType = ""
            End If
            Return msDocumentType
        End Get
    End Property
    Public Property DocumentDisplayType As String
        Set(value As String)
            msDocumentDisplayType = value
        End Set
        Get
            ' A non-empty value set directly is kept. An empty one is replaced by the lookup on
            ' the current type and stored, so the lookup runs again only if the field is emptied.
            If String.IsNullOrEmpty(msDocumentDisplayType) Then
                msDocumentDisplayType = CStr(DocumentTypeItem.TypeDescriptionFromExtension(msDocumentType))
            End If
            Return msDocumentDisplayType
        End Get
    End Property

    ''' <summary>
    ''' Per-instance cache of the chosen icon. Once filled, DisplayType returns it even if
    ''' DocumentType or DocumentDisplayType change later.
    ''' </summary>
    Private moDocumentIcon As Windows.Media.Imaging.BitmapImage
    Public ReadOnly Property DisplayType As Windows.Media.Imaging.BitmapImage
        Get
            If moDocumentIcon IsNot Nothing Then
                Return moDocumentIcon
            Else
                ' Reads the backing field rather than DocumentDisplayType. If no display type has
                ' been set or derived yet, the Unknown icon is chosen and cached without running
                ' the lookup.
                If String.IsNullOrEmpty(msDocumentDisplayType) Then
                    moDocumentIcon = UnknownIcon
                    Return moDocumentIcon
                Else
                    ' Each known description maps to one shared icon. Any other text, such as
                    ' "Unknown", falls through to the Unknown icon.
                    Select Case msDocumentDisplayType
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
                        Case "XPS Document"
                            moDocumentIcon = XPSIcon
                        Case "Document"
                            moDocumentIcon = WordIcon
                        Case Else
                            moDocumentIcon = UnknownIcon
                    End Select

                    Return moDocumentIcon
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' One shared cache per icon, empty at start and filled on first use by the matching property
    ''' below. All instances reuse the same BitmapImage objects.
    ''' </summary>
    Private Shared moUnknownIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moWordIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moImageIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moAudioIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moExcelIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moWebPageIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moMailIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moMovieIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moPDFIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moXPSIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moPowerpointIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Private msDocumentDisplayType As String
    Private msDocumentType As String
    ''' <summary>
    ''' Every icon property follows the same pattern: load once by resource name with the current
    ''' culture's name, then return the cached image on later calls.
    ''' </summary>
    Public Shared ReadOnly Property PowerpointIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moPowerpointIcon Is Nothing Then
                ' The culture is read only at first load, so a later change of CurrentCulture does
                ' not reload an icon that is already cached.
                moPowerpointIcon = ResCode.GetPNGBitmapImage("LISTICONPowerpoint", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moPowerpointIcon
        End Get
    End Property
    Public Shared ReadOnly Property XPSIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moXPSIcon Is Nothing Then
                moXPSIcon = ResCode.GetPNGBitmapImage("LISTICONXPS", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moXPSIcon
        End Get
    End Property
    Public Shared ReadOnly Property PDFIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = ResCode.GetPNGBitmapImage("LISTICONPDF", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moPDFIcon
        End Get
    End Property
    Public Shared ReadOnly Property MailIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = ResCode.GetPNGBitmapImage("LISTICONMail", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moMailIcon
        End Get
    End Property
    Public Shared ReadOnly Property ExcelIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = ResCode.GetPNGBitmapImage("LISTICONExcel", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moExcelIcon
        End Get
    End Property
    Public Shared ReadOnly Property WebPageIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = ResCode.GetPNGBitmapImage("LISTICONHTML", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moWebPageIcon
        End Get
    End Property
    Public Shared ReadOnly Property AudioIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = ResCode.GetPNGBitmapImage("LISTICONAudio", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moAudioIcon
        End Get
    End Property
    Public Shared ReadOnly Property MovieIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = ResCode.GetPNGBitmapImage("LISTICONMovie", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moMovieIcon
        End Get
    End Property
    Public Shared ReadOnly Property ImageIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = ResCode.GetPNGBitmapImage("LISTICONImage", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moImageIcon
        End Get
    End Property
    Public Shared ReadOnly Property WordIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = ResCode.GetPNGBitmapImage("LISTICONWord", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moWordIcon
        End Get
    End Property
    ''' <summary>
    ''' DisplayType also uses this icon as the fallback for empty or unmatched display types.
    ''' </summary>
    Public Shared ReadOnly Property UnknownIcon As Windows.Media.Imaging.BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = ResCode.GetPNGBitmapImage("LISTICONUnknown", Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return moUnknownIcon
        End Get
    End Property

#End Region
End Class
