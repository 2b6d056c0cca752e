''' <summary>
''' What the document processor (DocumentProcessor, area 05) calls on Globals and no piece held.
''' </summary>
Partial Public Class Globals

    ''' <summary>
    ''' Reads a value of an INI file (the e-mail settings beside console.ini).
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

End Class
