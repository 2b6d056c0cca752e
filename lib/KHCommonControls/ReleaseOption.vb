''' <summary>
''' When an assigned action is released to its new handler: BEFORE keeps it as a delegation, AFTER
''' releases it (the action assignment dialog's ReleaseAction, 0 or 1).
''' </summary>
Public Enum ReleaseOption
    BEFORE = 0
    AFTER = 1
End Enum
