Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media.Imaging

''' <summary>
''' UI Class
''' </summary>
Public Class BriefSectionItem

    ''' <summary>
    ''' ID from BriefSections table
    ''' </summary>
    Public Property SectionID As Integer

    ''' <summary>
    ''' Cover Page BriefSectionItem
    ''' </summary>
    Public Property IsCoverPage As Boolean

    ''' <summary>
    ''' Basic button visibility 
    ''' </summary>
    Public Property bTypeNormal As Visibility

    ''' <summary>
    ''' Button Visibility for the cover page buttons.
    ''' </summary>
    Public Property bTypeCover As Visibility

    ''' <summary>
    ''' From the belongs table
    ''' </summary>
    Public Property Sequence As Integer

    ''' <summary>
    ''' Section name
    ''' </summary>
    Public Property Section As String

    ''' <summary>
    ''' The brief ID of the Brief
    ''' </summary>
    Public Property BriefID As Integer

    ''' <summary>
    ''' The brief title
    ''' </summary>
    Public Property BriefTitle As String

    ''' <summary>
    ''' Collection of BriefDocInfo for the section
    ''' </summary>
    Public Property SectionDocuments As List(Of BriefDocInfo)

    ''' <summary>
    ''' Show documents on this section..
    ''' </summary>
    Public Property ShowDocuments As Visibility

    ''' <summary>
    ''' Controls button appearance to allow expansion.
    ''' </summary>
    Public Property CanExpand As Visibility

    ''' <summary>
    '''  Controls button appearance to allow collapse
    ''' </summary>
    Public Property CanCollapse As Visibility

    ''' <summary>
    ''' If section is a cover page then we need buttons to allow movement of the section
    ''' </summary>
    Public Property ShowSectionMoveButtons As Visibility

    ''' <summary>
    ''' SectionTOC 
    ''' </summary>
    Public Property SectionTOC As String

    ''' <summary>
    ''' The first section page in the PDF.
    ''' </summary>
    Public Property FirstSectionPage As Integer = 0

    ''' <summary>
    ''' The total number of pages in the section..
    ''' </summary>
    Public Property TotalSectionPages As Integer = 0

    ''' <summary>
    ''' Backing for <see cref="SectionTypeIcon"/>.
    ''' </summary>
    Private moSectionIcon As BitmapImage

    ''' <summary>
    ''' These shared icons are loaded on first use and then kept for the life of the process. The
    ''' culture name in effect at that first read is the one used, so a later culture change does
    ''' not reload them.
    ''' </summary>
    Private Shared moNullIcon As BitmapImage = Nothing
    Public Shared ReadOnly Property NullIcon As BitmapImage
        Get
            If moNullIcon Is Nothing Then
                moNullIcon = ResCode.GetPNGBitmapImage("Null20", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If

            Return moNullIcon
        End Get
    End Property
    Private Shared moCoverPageIcon As BitmapImage = Nothing
    Public Shared ReadOnly Property CoverPageIcon As BitmapImage
        Get
            If moCoverPageIcon Is Nothing Then
                moCoverPageIcon = ResCode.GetPNGBitmapImage("coverpage20", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If

            Return moCoverPageIcon
        End Get
    End Property
    Private Shared moOpenBookIcon As BitmapImage = Nothing
    Public Shared ReadOnly Property OpenBookIcon As BitmapImage
        Get
            If moOpenBookIcon Is Nothing Then
                moOpenBookIcon = ResCode.GetPNGBitmapImage("openBook", System.Globalization.CultureInfo.CurrentCulture.Name)
            End If

            Return moOpenBookIcon
        End Get
    End Property

    ''' <summary>
    ''' Worked out on first read and cached per item, so SectionID and IsCoverPage must be set
    ''' before the icon is first bound. Changing either afterwards leaves the old icon in place.
    ''' </summary>
    Public ReadOnly Property SectionTypeIcon As BitmapImage
        Get
            If moSectionIcon Is Nothing Then
                ' Select Case True takes the first case that matches, so an item with SectionID 0
                ' gets the null icon even when IsCoverPage is also true.
                Select Case True
                    Case SectionID = 0   ' show empty icon for Unassigned Documents
                        moSectionIcon = NullIcon
                    Case IsCoverPage     ' cover pages
                        moSectionIcon = CoverPageIcon
                    Case Else            ' all others
                        moSectionIcon = OpenBookIcon
                End Select
            End If
            Return moSectionIcon
        End Get
    End Property

End Class
