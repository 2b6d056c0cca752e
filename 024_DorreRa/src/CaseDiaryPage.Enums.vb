Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports DevExpress.Xpf.Grid
Imports KHPreviewControl

Partial Public Class CaseDiaryPage
    Inherits UserControl
    Implements ICenterForm
    Implements IDisposable
    Implements ICanGoBack

#Region "Controls"

#End Region

#Region "Enumerations"
#Region "Enum AfterFetchAction"

    ''' <summary>
    ''' The single member takes the implicit value 0, which is also the default of the type. A
    ''' variable of this type that is never assigned therefore already holds SelectID. Adding a
    ''' member before it would change that default to the new member.
    ''' </summary>
    Public Enum AfterFetchAction
        SelectID
        ''' <summary>
        ''' The same request as SelectID (value 0): FetchAndSelectAction and moTDP_Finished name it
        ''' None where no other request is pending.
        ''' </summary>
        None = 0
    End Enum

#End Region
#Region "Enum CaseDiaryRetrievalMode"
    ''' <summary>
    ''' Each member carries an explicit value, so members can be reordered or added without
    ''' renumbering the existing ones. Any code that stores or compares the mode as an integer
    ''' relies on 0 to 3 keeping their present meaning. Interactive is 0, the default of the
    ''' type, so a field of this type that is never assigned reads as Interactive.
    ''' </summary>
    Public Enum CaseDiaryRetrievalMode
        ''' <summary>
        ''' Retrieve will affect the UI.
        ''' </summary>
        Interactive = 0
        ''' <summary>
        ''' Matters retrieval will not be fired in another thread:
        ''' used for pages that genuinely only need to update 
        ''' temporarily for the selected item on the diary page.
        ''' </summary>
        ThreadedForPage = 1
        ''' <summary>
        ''' Initial Matters retrieval for this case only fired in another thread
        ''' </summary>
        NewMatterSelected = 2
        ''' <summary>
        ''' A new Diary item has been created, so we retrieve the matters only and 
        ''' perform selection after data retrieved
        ''' </summary>
        NewItemCreated = 3
    End Enum
#End Region
#End Region

End Class
