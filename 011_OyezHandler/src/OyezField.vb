''' <summary>
''' Holds one field's label, page and value as read from a template, and builds the full list. It
''' runs Oyez.ListOyezFormFields while a shared WithEvents handler adds each ListField event to a
''' shared list.
''' </summary>
Public Class OyezField
    Public Property OyezFieldName As String
    Public Property OyezPageNumber As Integer

    Public Property Ignore As Boolean = False

    Public Property OyezFieldValue As String

    Private Shared WithEvents oOyez As Oyez
    Private Shared oFields As List(Of OyezField)
    Public Shared Function GetOyezFieldsFromTemplate(ByVal sTemplatePath As String) As List(Of OyezField)
        oOyez = New Oyez
        oFields = New List(Of OyezField)
        oOyez.ListOyezFormFields(sTemplatePath)
        ' Hands back the collected list, then clears both shared references so the next call
        ' starts empty.
        Dim oReturn = oFields
        oFields = Nothing
        oOyez = Nothing
        Return oReturn
    End Function
    Private Shared Sub oOyez_ListField(ByVal sFieldName As String, ByVal sFieldValue As String, ByVal nPageNumber As Integer) Handles oOyez.ListField
        Dim oField As New OyezField
        oField.OyezFieldName = sFieldName
        oField.OyezFieldValue = sFieldValue
        oField.OyezPageNumber = nPageNumber
        ' Creates a list if an event arrives when none exists.
        If oFields Is Nothing Then oFields = New List(Of OyezField)
        oFields.Add(oField)
    End Sub
End Class
