''' <summary>
''' UI Class to show templates
''' </summary>
Public Class BriefTemplateItem

    ''' <summary>
    ''' ID of the Template
    ''' </summary>
    Public Property ID As Integer

    ''' <summary>
    ''' Template Title
    ''' </summary>
    Public Property Title As String

    ''' <summary>
    ''' Author (Full Name)
    ''' </summary>
    Public Property Author As String

    ''' <summary>
    ''' Description
    ''' </summary>
    Public Property Description As String
End Class
