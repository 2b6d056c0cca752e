''' <summary>
''' Holds one department's code, description and retired flag, and builds lists of these from a
''' database query. The two shortcut functions call GetDepartments with "N", with or without a
''' leading "All Departments" entry. GetDepartments turns "n" in any case into "N" and anything
''' else, null or empty included, into "Y". It then queries "MaintainLoadMaster" with "Departments"
''' and that flag, and reads the first table. A thrown error, a null table or zero rows returns the
''' list as built so far, so callers get at most the "All" entry and no exception. Each row becomes
''' one item, with its Description trimmed.
''' </summary>
Public Class DepartmentItem
    Private _Code As String
    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal value As String)
            Me._Code = value
        End Set
    End Property
    Private _Description As String
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property
    Private _Retired As String
    Public Property Retired() As String
        Get
            Return Me._Retired
        End Get
        Set(ByVal value As String)
            Me._Retired = value
        End Set
    End Property

    Public Shared Function GetActiveDepartmentsWithAllOption() As List(Of DepartmentItem)
        Return GetDepartments("N", True)
    End Function
    Public Shared Function GetActiveDepartments() As List(Of DepartmentItem)
        Return GetDepartments("N", False)
    End Function
    Public Shared Function GetDepartments(ByVal sRetired As String, ByVal bIncludeAllOption As Boolean) As List(Of DepartmentItem)
        Dim oList As New List(Of DepartmentItem)
        If bIncludeAllOption Then
            Dim oNewItem As New DepartmentItem
            oNewItem.Code = ""
            oNewItem.Description = "All Departments"
            oNewItem.Retired = "N"
            oList.Add(oNewItem)
        End If
        If String.IsNullOrEmpty(sRetired) Then
            sRetired = "Y"
        ElseIf sRetired.ToLower = "n" Then
            sRetired = "N"
        Else
            sRetired = "Y"
        End If
        Dim DT As DataTable = Nothing
        Try
            DT = DBCode.FillDataSetWithoutTransactionStayConnected("MaintainLoadMaster", _
                       New String() {"Departments", sRetired}).Tables(0)
        Catch
            Return oList
        End Try
        If DT Is Nothing Then Return oList
        If DT.Rows.Count = 0 Then
            DT.Dispose()
            DT = Nothing
            Return oList
        End If
        For Each oRow As DataRow In DT.Rows
            Dim oItem As New DepartmentItem
            oItem.Code = oRow("Code").ToString
            oItem.Description = oRow("Description").ToString.Trim
            oItem.Retired = oRow("Retired").ToString
            oList.Add(oItem)
        Next
        Return oList
    End Function
End Class
