''' <summary>
''' Implementers expose only a parameterless RefreshDataContext action, with no other members.
''' </summary>
Public Interface IMainBar
    Sub RefreshDataContext()
End Interface
