' Loads matter codes and descriptions from the database into a shared list that bindings read
' through a property. DataStorageSAM4 cannot be instantiated. Each read of its MatterDetails
' property runs the GetMatters query and refills that same shared list. MatterDetailDataSAM4
' exposes DataStorage.MatterDetails as a DataSource, and MatterCodesSAM4 holds one code and
' description pair whose values are fixed after construction.
Imports System.ComponentModel

Public NotInheritable Class DataStorageSAM4
    Private Sub New()
    End Sub

    Private Shared m_employees As New MatterDetails()

    Public Shared ReadOnly Property MatterDetails() As MatterDetails
        Get
            Return LoadMatters()
        End Get
    End Property

    Public Shared Function LoadMatters() As MatterDetails

        Dim dtMatters As New DataTable()

        dtMatters = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetMatters"))

        ' The one shared instance is cleared and refilled, so every caller holding an earlier
        ' result sees the new rows.
        m_employees.Clear()

        For Each oRow As DataRow In dtMatters.Rows
            m_employees.Add(New MatterCodes(CStr(oRow("MatterCode")), CStr(oRow("Description"))))
        Next

        dtMatters = Nothing

        Return m_employees
    End Function

End Class

Public Class MatterDetailDataSAM4
    Public ReadOnly Property DataSource() As MatterDetails
        Get
            Return DataStorage.MatterDetails
        End Get
    End Property
End Class

Public Class MatterDetailsSAM4
    Inherits List(Of MatterCodes)
End Class

Public Class MatterCodesSAM4
    Sub New()
    End Sub

    Sub New(ByVal mCode As String, ByVal desc As String)
        MatterCode = mCode
        Description = desc

    End Sub

    Private _matterCode As String = String.Empty
    Public Property MatterCode() As String
        Get
            Return _matterCode
        End Get
        Private Set(ByVal value As String)
            _matterCode = value
        End Set
    End Property

    Private _description As String = String.Empty
    Public Property Description() As String
        Get
            Return _description
        End Get
        Private Set(ByVal value As String)
            _description = value
        End Set
    End Property

End Class
