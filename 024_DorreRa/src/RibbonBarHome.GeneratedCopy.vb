' Declares the control references for one part of a partial WPF user control. Each is a Friend
' WithEvents field, so handlers anywhere in the class can bind to its events with Handles clauses.
' No field is created or assigned here, and each stays Nothing until it is set. Assigning a new
' object to a field detaches the Handles-bound handlers from the old object and attaches them to
' the new one.
Partial Public Class RibbonBarHome
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Renaming or removing a WithEvents field breaks every Handles clause that refers to it by
    ''' name.
    ''' </summary>
    Friend WithEvents bdrDocumentManagerPreview As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManager_Preview As System.Windows.Controls.DockPanel

    ''' <summary>
    ''' Unlike the buttons around it, this is a ComboBox, so code reading its choice must allow for
    ''' SelectedItem being Nothing when no item is selected.
    ''' </summary>
    Friend WithEvents cmAdobe As System.Windows.Controls.ComboBox

    ''' <summary>
    ''' The IsChecked property of a WPF CheckBox is a nullable Boolean and can be Nothing on a
    ''' three-state box.
    ''' </summary>
    Friend WithEvents chkShowPreview As System.Windows.Controls.CheckBox

    Friend WithEvents lblShowPreview As System.Windows.Controls.Label

    Friend WithEvents bdrOtherCaseDetails As System.Windows.Controls.Border

    Friend WithEvents dpOtherCaseDetails As System.Windows.Controls.DockPanel

    Friend WithEvents dpOtherCaseDetails_Add As ImageButton

    Friend WithEvents dpOtherCaseDetails_ClearAll As ImageButton

    Friend WithEvents dpOtherCaseDetails_DeleteAll As ImageButton

    Friend WithEvents dpOtherCaseDetails_Import As ImageButton

    Friend WithEvents bdrDocumentManagerBriefSections As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManagerBriefSections As System.Windows.Controls.DockPanel

    Friend WithEvents dpDocumentManager_BriefSectionAdd As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefSectionName As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefSectionDelete As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefSectionToggle As RibbonImageButton

    Friend WithEvents bdrDocumentManagerBriefMove As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManagerBriefMove As System.Windows.Controls.DockPanel

    Friend WithEvents dpDocumentManagerBriefMoveLabel As System.Windows.Controls.Label

    Friend WithEvents gDocumentManagerBriefMoveTop As RibbonImageButton

    Friend WithEvents gDocumentManagerBriefMoveUp As RibbonImageButton

    Friend WithEvents gDocumentManagerBriefMoveDown As RibbonImageButton

    Friend WithEvents gDocumentManagerBriefMoveBottom As RibbonImageButton

    Friend WithEvents bdrDocumentManagerBriefTemplates As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManagerBriefTemplates As System.Windows.Controls.DockPanel

    Friend WithEvents dpDocumentManager_BriefTemplateSave As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefTemplateList As RibbonImageButton

    Friend WithEvents bdrDocumentManagerBriefMaintenance As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManagerBriefMaintenance As System.Windows.Controls.DockPanel

    Friend WithEvents dpDocumentManager_BriefMaintenanceNewBrief As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceSelectBrief As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceProperties As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceReorder As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceVerifyDocuments As RibbonImageButton

    ''' <summary>
    ''' This field is an ImageButton while its neighbours are RibbonImageButton fields, so changing
    ''' its type changes which events and members can be reached through it.
    ''' </summary>
    Friend WithEvents dpDocumentManager_BriefMaintenanceRegenerate As ImageButton

    ''' <summary>
    ''' This field is a Grid, a layout panel with no Click event, so a click handler has to be bound
    ''' to the buttons declared after it.
    ''' </summary>
    Friend WithEvents dpDocumentManager_BriefMaintenanceOpen As System.Windows.Controls.Grid

    Friend WithEvents gDocumentManagerBriefOpenWord As RibbonImageButton

    Friend WithEvents gDocumentManagerBriefOpenPDF As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceFinalise As RibbonImageButton

    Friend WithEvents dpDocumentManager_BriefMaintenanceUnlock As RibbonImageButton

    Friend WithEvents bdrDocumentManagerBriefStay As System.Windows.Controls.Border

    Friend WithEvents dpDocumentManager_BriefStay As System.Windows.Controls.DockPanel

    Friend WithEvents chkBriefStay As System.Windows.Controls.CheckBox

    Friend WithEvents bdrTimeCosting As System.Windows.Controls.Border

    Friend WithEvents dpTimeCosting As System.Windows.Controls.DockPanel

    Friend WithEvents dpDaybook_Add As ImageButton

    Friend WithEvents dpDaybook_StartTime As ImageButton

    Friend WithEvents dpDaybook_StartBlankTimer As ImageButton

    Friend WithEvents dpDaybook_Post As ImageButton

    Friend WithEvents dpDaybook_Backlog As ImageButton

    Friend WithEvents bdrCompare As System.Windows.Controls.Border

    Friend WithEvents dpCompare As System.Windows.Controls.DockPanel

    Friend WithEvents dpCompareWithWord As ImageButton

    Friend WithEvents dpCompareWithWorkshare As ImageButton

    Friend WithEvents dpCompareWithLitera As ImageButton

    Friend WithEvents bdrDTSearch As System.Windows.Controls.Border

    Friend WithEvents dpDTSearch As System.Windows.Controls.DockPanel

    ''' <summary>
    ''' A border, panel and buttons are declared in sequence for each group here, but that order
    ''' does not define how the controls are nested.
    ''' </summary>
    Friend WithEvents dpDTSearchSelectIndices As ImageButton

End Class
