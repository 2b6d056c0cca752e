''' <summary>
''' A section's side menu inside the main window's side-menu container (MainSideMenu), which
''' refreshes every one that implements it.
''' </summary>
Public Interface ISideBar
    Sub RefreshDataContext()
End Interface
