''' <summary>
''' Reads the rows of the ListDocumentClasses query into DocumentClass objects carrying a code,
''' description and retired flag, and returns only those not marked retired.
''' </summary>
Class DocumentClass

    Public Shared Function ListDocumentClasses() As List(Of DocumentClass)
        Dim Items As New List(Of DocumentClass)
        Dim DS As DataSet = Nothing
        ' A failed query is swallowed, leaving DS as Nothing so the caller gets an empty list
        ' rather than an exception.
        Try
            DS = DBCode.FillDataSetWithoutTransaction("ListDocumentClasses")
        Catch
        End Try
        If DS IsNot Nothing AndAlso DS.Tables IsNot Nothing AndAlso DS.Tables.Count <> 0 AndAlso DS.Tables(0).Rows IsNot Nothing AndAlso DS.Tables(0).Rows.Count <> 0 Then
            For Each R As DataRow In DS.Tables(0).Rows
                Dim DC As New DocumentClass
                DC.ClassCode = R.Item("ClassCode")
                DC.ClassDescription = R.Item("ClassDescription")
                ' Only a Retired value equal to "Y" marks a class retired; any other value keeps
                ' it in the result.
                If R.Item("Retired") = "Y" Then DC.Retired = True Else DC.Retired = False
                If DC.Retired = False Then
                    Items.Add(DC)
                End If
            Next
        End If
        ' Cleanup errors are ignored so they cannot prevent the built list from being returned.
        Try
            If DS IsNot Nothing Then DS.Dispose()
        Catch
        End Try
        Try
            DS = Nothing
        Catch
        End Try
        ' Order follows the rows as the query returns them.
        Return Items
    End Function

    Private _ClassCode As String
    Public Property ClassCode() As String
        Get
            Return _ClassCode
        End Get
        Set(ByVal value As String)
            _ClassCode = value
        End Set
    End Property

    Private _ClassDescription As String
    Public Property ClassDescription() As String
        Get
            Return _ClassDescription
        End Get
        Set(ByVal value As String)
            _ClassDescription = value
        End Set
    End Property

    Private _Retired As Boolean
    Public Property Retired() As Boolean
        Get
            Return _Retired
        End Get
        Set(ByVal value As Boolean)
            _Retired = value
        End Set
    End Property
End Class
