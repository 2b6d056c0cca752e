''' <summary>
''' The texts that the know-your-client view names as ResCode's members ({x:Static ResCode.X}): each is
''' the UI text under its own key.
''' </summary>
Partial Public Class ResCode

    Public Shared ReadOnly Property ActionID As String
        Get
            Return GetResourceString("ActionID")
        End Get
    End Property

    Public Shared ReadOnly Property ActionText1 As String
        Get
            Return GetResourceString("ActionText1")
        End Get
    End Property

    Public Shared ReadOnly Property ActionText2 As String
        Get
            Return GetResourceString("ActionText2")
        End Get
    End Property

    Public Shared ReadOnly Property ActionType As String
        Get
            Return GetResourceString("ActionType")
        End Get
    End Property

    Public Shared ReadOnly Property CaseReference As String
        Get
            Return GetResourceString("CaseReference")
        End Get
    End Property

    Public Shared ReadOnly Property [Date] As String
        Get
            Return GetResourceString("Date")
        End Get
    End Property

    Public Shared ReadOnly Property Description As String
        Get
            Return GetResourceString("Description")
        End Get
    End Property

    Public Shared ReadOnly Property DiaryStartTime As String
        Get
            Return GetResourceString("DiaryStartTime")
        End Get
    End Property

    Public Shared ReadOnly Property DocumentDetails As String
        Get
            Return GetResourceString("DocumentDetails")
        End Get
    End Property

    Public Shared ReadOnly Property LoginInfoFileRID As String
        Get
            Return GetResourceString("LoginInfoFileRID")
        End Get
    End Property

    Public Shared ReadOnly Property OtherCases As String
        Get
            Return GetResourceString("OtherCases")
        End Get
    End Property

    Public Shared ReadOnly Property TypeOfRecord As String
        Get
            Return GetResourceString("TypeOfRecord")
        End Get
    End Property

    Public Shared ReadOnly Property UDFColForm As String
        Get
            Return GetResourceString("UDFColForm")
        End Get
    End Property

    Public Shared ReadOnly Property UDFGroupBox1 As String
        Get
            Return GetResourceString("UDFGroupBox1")
        End Get
    End Property

End Class
