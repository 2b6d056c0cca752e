Imports System.Data

Public NotInheritable Class DataStorage
    Private Shared m_employees As MatterDetails = New MatterDetails

    Private Sub New()
    End Sub

    ' This method gets the current DataStorage and lets us access & use it.
    Public Shared ReadOnly Property MatterDetails() As MatterDetails
        Get
            ' Each read queries the database again and refills the shared list.
            Return LoadMatters()
        End Get
    End Property

    ' Loads the matters from the database into the shared list.
    Public Shared Function LoadMatters() As MatterDetails
        Dim dt As DataTable = New DataTable
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetMatters"))

        ' Clearing the one shared list also changes any list handed out earlier.
        m_employees.Clear()
        For Each row As DataRow In dt.Rows
            ' A null column makes CStr throw.
            m_employees.Add(New MatterCodes(CStr(row("MatterCode")), CStr(row("Description"))))
        Next

        dt = Nothing
        Return m_employees
    End Function
End Class
