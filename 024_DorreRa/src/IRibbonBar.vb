''' <summary>
''' A tab of the main window's ribbon (RibbonBar.gRibbonBar); RibbonBar.RefreshDataContext refreshes
''' every tab that implements it.
''' </summary>
Public Interface IRibbonBar
    Sub RefreshDataContext()
End Interface
