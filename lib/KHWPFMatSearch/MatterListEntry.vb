Public Class MatterListEntry

    Public Property Matter As String
    Public Property ClientCode As String
    Public Property Name As String
    Public Property Address As String
    Public Property Description As String
    Public Property FE As String
    Public Property Team As String
    Public Property Dept As String
    Public Property User1 As String
    Public Property OldRef As String
    Public Property User2 As String
    Public Property User3 As String
    Public Property FEDescription As String
    Public Property TeamDescription As String
    Public Property DeptDescription As String
    ''' <summary>
    ''' New entries count as open until a row sets Closed to something else.
    ''' </summary>
    Public Property Closed As String = "N"
    Public Property IsMatterClosed As System.Windows.Visibility

End Class
