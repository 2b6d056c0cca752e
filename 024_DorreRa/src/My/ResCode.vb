Namespace My.Resources

    ''' <summary>
    ''' The texts that the billing narratives view names as the program's resource strings
    ''' ({x:Static My.Resources.ResCode.X}): each is the UI text under its own key.
    ''' </summary>
    Public Class ResCode

        Private Shared Function Text(ByVal sKey As String) As String
            Return Global.DorreRa.ResCode.GetResourceString(sKey)
        End Function

        Public Shared ReadOnly Property Add As String
            Get
                Return Text("Add")
            End Get
        End Property

        Public Shared ReadOnly Property AddToolTip As String
            Get
                Return Text("AddToolTip")
            End Get
        End Property

        Public Shared ReadOnly Property BillNumber As String
            Get
                Return Text("BillNumber")
            End Get
        End Property

        Public Shared ReadOnly Property Change As String
            Get
                Return Text("Change")
            End Get
        End Property

        Public Shared ReadOnly Property ChangeToolTip As String
            Get
                Return Text("ChangeToolTip")
            End Get
        End Property

        Public Shared ReadOnly Property Delete As String
            Get
                Return Text("Delete")
            End Get
        End Property

        Public Shared ReadOnly Property DeleteToolTip As String
            Get
                Return Text("DeleteToolTip")
            End Get
        End Property

        Public Shared ReadOnly Property Description As String
            Get
                Return Text("Description")
            End Get
        End Property

        Public Shared ReadOnly Property Retired As String
            Get
                Return Text("Retired")
            End Get
        End Property

        Public Shared ReadOnly Property Search As String
            Get
                Return Text("Search")
            End Get
        End Property

        Public Shared ReadOnly Property xcRTF As String
            Get
                Return Text("xcRTF")
            End Get
        End Property

    End Class

End Namespace
