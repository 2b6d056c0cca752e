''' <summary>
''' The icon of a message, in the order of the message dialogs' own IconType.
''' </summary>
Public Enum IconType
    Information = 0
    Question = 1
    Warning = 2
    Exclamation = 3
    Critical = 4
End Enum
