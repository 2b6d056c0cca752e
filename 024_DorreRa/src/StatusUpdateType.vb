''' <summary>
''' What the diary item window (DiaryActionWindow) opens to add or show: the kind of diary item.
''' </summary>
Public Enum StatusUpdateType
    Action
    PhoneMessage
    Note
    Appointment
    Reminder
    CourtDate
    CriticalDate
    StatuteDate
    ShowAssignment
    AssignAction
End Enum
