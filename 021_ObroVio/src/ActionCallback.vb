''' <summary>A step that the update's background work hands to the window's dispatcher.</summary>
Public Delegate Sub ActionCallback()
