' Describes branches loaded from the database by a named SQL statement, one object per row, with a
' retired flag that defaults to false.
Imports System.Data
Imports System.Collections.Generic
Imports EvlavelData

Public Class BranchItem
    Public Property Code As String
    Public Property Description As String
    Public Property Retired As Boolean
    ''' <summary>A branch that is not retired.</summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return Not Retired
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the main constructor, so the code and description are empty and Retired is
    ''' false.
    ''' </summary>
    Public Sub New()
        Me.New("")
    End Sub
    Public Sub New(ByVal sCode As String, Optional ByVal sDescription As String = "", Optional ByVal bRetired As Boolean = False)
        Me.Code = sCode
        Me.Description = sDescription
        Me.Retired = bRetired
    End Sub

    Public Shared Function GetAllBranches() As List(Of BranchItem)
        Dim oBranches As New List(Of BranchItem)
        Dim DS As DataSet = DBCode.moKHD.FillDataSetFromStatementWithoutTransaction(ResCode.GetSQLStatement("FetchBranch"), True)
        ' Rows are read only when the check returns 0; otherwise the empty list is returned.
        If CommonMethods.DataSetSafeToUse(DS, 0) = 0 Then
            For Each oRow As DataRow In DS.Tables(0).Rows
                Dim oBranch As BranchItem = New BranchItem(oRow("Code"), oRow("Branch"))
                ' A missing Retired column or a DBNull value leaves Retired at the constructor's
                ' False, so the branch counts as active.
                If oRow.Table.Columns.Contains("Retired") Then
                    If Not IsDBNull(oRow("Retired")) Then
                        oBranch.Retired = Convert.ToBoolean(oRow("Retired"))
                    End If
                End If
                oBranches.Add(oBranch)
            Next
        End If
        Return oBranches
    End Function
End Class
