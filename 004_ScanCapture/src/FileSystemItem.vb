''' <summary>
''' Plain data record for one file-system entry shown in the UI. The constructor copies its nine
''' arguments onto the matching properties. Size is held as text that is already formatted rather
''' than as a number.
''' </summary>
Public Class FileSystemItem
    Public Property Name As String
    Public Property ItemType As String
    Public Property Size As String
    Public Property FullName As String
    Public Property ModifyDate As DateTime
    Public Property CreatedOn As Date
    Public Property LastAccessedOn As Date
    Public Property FileName As String
    Public Property FileType As String

    ''' <summary>
    ''' Many parameters are strings next to each other, such as name, type, size and fullName.
    ''' Passing them in the wrong order still compiles and silently swaps fields.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal type As String, ByVal size As String, ByVal fullName As String, ByVal modifyDate As Date, ByVal createdOn As Date, ByVal lastAccessedOn As Date, ByVal fileName As String, ByVal fileType As String)
        Me.Name = name
        Me.ItemType = type
        Me.Size = size
        Me.FullName = fullName
        Me.ModifyDate = modifyDate
        Me.CreatedOn = createdOn
        Me.LastAccessedOn = lastAccessedOn
        Me.FileName = fileName
        Me.FileType = fileType
    End Sub
End Class
