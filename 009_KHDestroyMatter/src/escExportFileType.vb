''' <summary>
''' The formats that a grid is exported to; Excel (3) is the default of SaveFile.
''' </summary>
Public Enum escExportFileType
    PDF = 0
    TEXT = 1
    RTF = 2
    EXCEL = 3
End Enum
