' Tracks and displays the brief-generation wizard's pages and progress. BriefGenPageHandler holds
' the current page and the generator mode. Its setters raise change notifications so that bound
' Visibility, width and indent properties are read again. The wizard methods and the nested
' context classes write progress bar values, counts and names straight into the wizard's controls.
' Each context's copy constructor carries over only its data fields, not Wizard or the actions, so
' Wizard must be assigned before any of its methods run.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Imports System.Linq
Imports System.Windows
Imports System.Windows.Documents

Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Forms

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window
    Implements IDialog, IDisposable

    ''' <summary>
    ''' Clears the add-docs section and document bars and their texts, giving each a range of 0 to 1
    ''' so it starts empty. It then shows the add-docs page with its initial status heading.
    ''' </summary>
    Private Sub InitAddDocsPage()
        pbAddDocsDocuments.Value = 0
        pbAddDocsSectionText.Text = ""
        pbAddDocsSection.Maximum = 1
        pbAddDocsSection.Minimum = 0
        pbAddDocsDocuments.Value = 0
        pbAddDocsDocumentsText.Text = ""
        pbAddDocsDocuments.Maximum = 1
        pbAddDocsDocuments.Minimum = 0
        ' Setting CurrentPage makes the handler raise every page-visibility notification, so this
        ' page becomes the only visible one.
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.AddDocsIntoBriefPage
        BGenAddDocsProgress.Text = "Checking Documents"
    End Sub

    ''' <summary>
    ''' Has the same effect as ReturnToReadyPage: both only switch the handler to the ready page.
    ''' </summary>
    Private Sub ShowReadyPage()
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.ReadyPage
    End Sub

    Private Sub ReturnToReadyPage()
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.ReadyPage
    End Sub

    ''' <summary>
    ''' This status setter and the two after it only replace the add-docs heading text; they change
    ''' no progress bar and no page.
    ''' </summary>
    Private Sub SetAddingDocumentsStatus()
        BGenAddDocsProgress.Text = "Adding Documents to Brief"
    End Sub

    Private Sub SetCreatingTocStatus()
        BGenAddDocsProgress.Text = "Creating Table of Content"
    End Sub

    Private Sub SetCreatingPdfStatus()
        BGenAddDocsProgress.Text = "Creating PDF Version of Brief"
    End Sub

    ''' <summary>
    ''' Carries one section and document for the document check, plus the wizard whose controls its
    ''' methods update. Wizard is dereferenced by every method, so it must be set first.
    ''' </summary>
    Friend NotInheritable Class CheckDocumentsContext
        Public Section As BriefSectionItem
        Public DocInfo As BriefDocInfo
        Public SectionList As List(Of BriefSectionItem)
        Public Wizard As BriefGenerationWizard
        Public ResetCheckProgressAction As Action
        Public AdvanceCheckProgressAction As Action

        ''' <summary>
        ''' Copies Section, DocInfo and SectionList only; Wizard and both actions start as Nothing.
        ''' Passing Nothing leaves every field Nothing.
        ''' </summary>
        Public Sub New(ByVal other As CheckDocumentsContext)
            If other IsNot Nothing Then
                Section = other.Section
                DocInfo = other.DocInfo
                SectionList = other.SectionList
            End If
        End Sub

        ''' <summary>
        ''' Sizes the check bar to the section's document count and empties the current-document
        ''' text. For example, a section with 3 documents gives a range of 0 to 3, and three
        ''' AdvanceCheckProgress calls then fill it. A section with no documents gives a maximum of
        ''' 0.
        ''' </summary>
        Friend Sub ResetCheckProgress()
            Wizard.pbCheckDocuments.Value = 0
            Wizard.pbCheckDocuments.Maximum = Section.SectionDocuments.Count
            Wizard.BGenLoadingCurrentSection.Content = Section.Section
            Wizard.BGenLoadingCurrentDoc.Text = ""
        End Sub

        ''' <summary>
        ''' Moves the bar up by one and shows the current document's name. WPF range controls coerce
        ''' Value to Maximum, so calls beyond the document count leave the bar full.
        ''' </summary>
        Friend Sub AdvanceCheckProgress()
            Wizard.pbCheckDocuments.Value = Wizard.pbCheckDocuments.Value + 1
            Wizard.BGenLoadingCurrentDoc.Text = DocInfo.DocumentName
        End Sub

        ''' <summary>
        ''' The section list is bound to the list view before the page switch, so the preprocessing
        ''' page shows its items when it becomes visible.
        ''' </summary>
        Friend Sub ShowPreprocessingPage()
            Wizard.lvGenPreprocessing.ItemsSource = SectionList
            Wizard.oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.PreprocessingPage
        End Sub
    End Class

    ''' <summary>
    ''' Carries the section and document being processed. Like the other contexts, it needs Wizard
    ''' assigned after construction.
    ''' </summary>
    Friend NotInheritable Class ProcessDocsContext
        Public Section As BriefSectionItem
        Public DocInfo As BriefDocInfo
        Public Wizard As BriefGenerationWizard
        Public ResetProcessDocsAction As Action
        Public AdvanceProcessDocsAction As Action

        ''' <summary>
        ''' Copies only Section and DocInfo from the other context.
        ''' </summary>
        Public Sub New(ByVal other As ProcessDocsContext)
            If other IsNot Nothing Then
                Section = other.Section
                DocInfo = other.DocInfo
            End If
        End Sub

        ''' <summary>
        ''' Called once per section. It advances the section bar by one, using whatever maximum that
        ''' bar already has, and restarts the document bar at 0 with the section's document count as
        ''' its maximum.
        ''' </summary>
        Friend Sub ResetProcessDocsSection()
            Wizard.BGenProcessDocsCurrentSection.Content = Section.Section
            Wizard.BGenProcessDocsCurrentDoc.Text = ""
            Wizard.pbProcessDocsSection.Value = Wizard.pbProcessDocsSection.Value + 1
            ' Builds the count text from the bar itself. For example, a value of 1 and a maximum
            ' of 4 become 2 and "2 of 4" after this call.
            Wizard.pbProcessDocsSectionText.Text = Wizard.pbProcessDocsSection.Value.ToString() & " of " & Wizard.pbProcessDocsSection.Maximum.ToString()
            Wizard.pbProcessDocsCheckDocuments.Value = 0
            Wizard.pbProcessDocsCheckDocuments.Maximum = Section.SectionDocuments.Count
            Wizard.pbProcessDocsCheckDocumentsText.Text = ""
        End Sub

        ''' <summary>
        ''' Shows the document's name and advances the document bar. With 3 documents, the first
        ''' call shows "1 of 3".
        ''' </summary>
        Friend Sub AdvanceProcessDocsDocument()
            Wizard.BGenProcessDocsCurrentDoc.Text = DocInfo.DocumentName
            Wizard.pbProcessDocsCheckDocuments.Value = Wizard.pbProcessDocsCheckDocuments.Value + 1
            Wizard.pbProcessDocsCheckDocumentsText.Text = Wizard.pbProcessDocsCheckDocuments.Value.ToString() & " of " & Wizard.pbProcessDocsCheckDocuments.Maximum.ToString()
        End Sub
    End Class

    ''' <summary>
    ''' Carries the section and document being copied, with the same rule that Wizard must be set
    ''' before use.
    ''' </summary>
    Friend NotInheritable Class CopyDocsContext
        Public Section As BriefSectionItem
        Public DocInfo As BriefDocInfo
        Public Wizard As BriefGenerationWizard
        Public ResetCopyDocsAction As Action
        Public AdvanceCopyDocsAction As Action

        Public Sub New(ByVal other As CopyDocsContext)
            If other IsNot Nothing Then
                Section = other.Section
                DocInfo = other.DocInfo
            End If
        End Sub

        ''' <summary>
        ''' Updates only the section and document labels and leaves pbCopyDocsDocuments alone, so
        ''' the copy bar keeps counting across sections.
        ''' </summary>
        Friend Sub ResetCopyDocs()
            Wizard.BGenCopyDocsCurrentDoc.Text = ""
            Wizard.BGenCopyDocsCurrentSection.Content = Section.Section
        End Sub

        ''' <summary>
        ''' Each copied document adds one to the copy bar, whose range is not set in this class.
        ''' </summary>
        Friend Sub AdvanceCopyDocs()
            Wizard.BGenCopyDocsCurrentDoc.Text = DocInfo.DocumentName
            Wizard.pbCopyDocsDocuments.Value = Wizard.pbCopyDocsDocuments.Value + 1
        End Sub
    End Class

    ''' <summary>
    ''' Carries only the document being added into the brief.
    ''' </summary>
    Friend NotInheritable Class AddDocsContext
        Public DocInfo As BriefDocInfo
        Public Wizard As BriefGenerationWizard
        Public AdvanceAddDocsAction As Action

        Public Sub New(ByVal other As AddDocsContext)
            If other IsNot Nothing Then
                DocInfo = other.DocInfo
            End If
        End Sub

        ''' <summary>
        ''' Advances the add-docs bar and writes its count text. After InitAddDocsPage the range is
        ''' 0 to 1, so the first call shows "1 of 1" unless the maximum has been changed before
        ''' then.
        ''' </summary>
        Friend Sub AdvanceAddDocs()
            Wizard.pbAddDocsDocuments.Value = Wizard.pbAddDocsDocuments.Value + 1
            Wizard.pbAddDocsDocumentsText.Text = Wizard.pbAddDocsDocuments.Value.ToString() & " of " & Wizard.pbAddDocsDocuments.Maximum.ToString()
            Wizard.BGenAddDocsCurrentDoc.Text = DocInfo.DocumentName
        End Sub
    End Class
End Class

''' <summary>
''' Serves as the binding source for the wizard's page and generator-mode display. Every derived
''' property is computed from two fields, and setters raise notifications for each property that
''' depends on them.
''' </summary>
Public Class BriefGenPageHandler
    Implements INotifyPropertyChanged

#Region "Global Variables"
    ''' <summary>
    ''' Numbering starts at 1. Blank has no visibility property of its own, so selecting it
    ''' collapses every page.
    ''' </summary>
    Public Enum BriefGenWizardPages
        LoadingPage = 1
        PreprocessingPage = 2
        RenderSettingsPage = 3
        ProcessDocsPage = 4
        OutputSettingsPage = 5
        CopyDocsPage = 6
        ReadyPage = 7
        AddDocsIntoBriefPage = 8
        BriefProgramSelector = 9
        Blank = 10
    End Enum

#End Region

#Region "Constructors"


#End Region

#Region "Properties"
    ''' <summary>
    ''' A new handler starts in classic-generator mode, showing the loading page.
    ''' </summary>
    Private mbClassicGenerator As Boolean = True
    Private mnCurrentPage As BriefGenWizardPages = BriefGenWizardPages.LoadingPage


    ''' <summary>
    ''' The visibility, width and indent properties are derived from this flag, so the setter
    ''' raises a change for each of them as well.
    ''' </summary>
    Public Property ClassicGenerator As Boolean
        Get
            Return mbClassicGenerator
        End Get
        Set(value As Boolean)
            ' The setter has no equality check, so assigning the same value still raises all five
            ' notifications.
            mbClassicGenerator = value
            RaisePropertyChanged("ClassicGenerator")
            RaisePropertyChanged("ClassicGeneratorVisibility")
            RaisePropertyChanged("ClassicGeneratorAllCheckboxWidth")
            RaisePropertyChanged("ClassicGeneratorGridIndent")
            RaisePropertyChanged("AsposeGeneratorVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Always the inverse of ClassicGeneratorVisibility, so exactly one of the two generator
    ''' layouts is shown.
    ''' </summary>
    Public ReadOnly Property AsposeGeneratorVisibility As Visibility
        Get
            If mbClassicGenerator = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property ClassicGeneratorVisibility As Visibility
        Get
            If mbClassicGenerator = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The 50 here matches the 50 left margin of ClassicGeneratorGridIndent, so the checkbox column
    ''' and the grid indent appear and disappear together.
    ''' </summary>
    Public ReadOnly Property ClassicGeneratorAllCheckboxWidth As Double
        Get
            If mbClassicGenerator = True Then
                Return 50
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ClassicGeneratorGridIndent As Thickness
        Get
            If mbClassicGenerator = True Then
                Return New Thickness(50, 0, 0, 0)
            Else
                Return New Thickness(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every assignment raises a notification for all nine page-visibility properties, even for
    ''' pages whose visibility does not change.
    ''' </summary>
    Public Property CurrentPage As BriefGenWizardPages
        Get
            Return mnCurrentPage
        End Get
        Set(ByVal value As BriefGenWizardPages)
            mnCurrentPage = value
            RaisePropertyChanged("CurrentPage")
            RaisePropertyChanged("LoadingPageVisible")
            RaisePropertyChanged("PreprocessingPageVisible")
            RaisePropertyChanged("RenderSettingsPageVisible")
            RaisePropertyChanged("ProcessDocsPageVisible")
            RaisePropertyChanged("OutputSettingsPageVisible")
            RaisePropertyChanged("CopyDocsPageVisible")
            RaisePropertyChanged("ReadyPageVisible")
            RaisePropertyChanged("AddDocsIntoBriefPageVisible")
            RaisePropertyChanged("BriefProgramSelectorPageVisible")
        End Set
    End Property

    ''' <summary>
    ''' Each page-visibility property below returns Visible only when CurrentPage equals its own
    ''' page, so at most one page is ever visible.
    ''' </summary>
    Public ReadOnly Property LoadingPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.LoadingPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property PreprocessingPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.PreprocessingPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property RenderSettingsPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.RenderSettingsPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property ProcessDocsPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.ProcessDocsPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property OutputSettingsPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.OutputSettingsPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property CopyDocsPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.CopyDocsPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property ReadyPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.ReadyPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property AddDocsIntoBriefPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.AddDocsIntoBriefPage
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property BriefProgramSelectorPageVisible As Visibility
        Get
            Select Case mnCurrentPage
                Case BriefGenWizardPages.BriefProgramSelector
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        End Get
    End Property

#End Region

#Region "Events"


#End Region

    'Implement INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' PropertyChangedEvent is the backing field Visual Basic generates for the event, and it is
    ''' Nothing while no handler is attached. Each fieldName passed in must match a property name
    ''' exactly, or bindings to that property will not refresh.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal fieldName As String)
        If Not PropertyChangedEvent Is Nothing Then

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(fieldName))
        End If
    End Sub
End Class
