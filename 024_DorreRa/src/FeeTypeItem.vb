''' <summary>
''' Holds one fee type and builds the full list from the FetchFeeTypes statement. ID and Description
''' come from every row. Retired is read only where that column exists and is not null; otherwise it
''' stays False.
''' </summary>
Public Class FeeTypeItem

    Public Property ID As Integer
    Public Property Description As String
    Public Property Retired As Boolean

    Public Sub New()
        ' Passes Nothing rather than the optional empty default, so a parameterless instance has a
        ' null Description.
        Me.New(0, Nothing, False)
    End Sub

    Public Sub New(ByVal nID As Integer, Optional ByVal sDescription As String = "", Optional ByVal bRetired As Boolean = False)
        ID = nID
        Description = sDescription
        Retired = bRetired
    End Sub

    Public Shared Function GetAllTypes() As List(Of FeeTypeItem)

        Dim aRet As New List(Of FeeTypeItem)

        Dim odsTypes As DataSet = moKHD.FillDataSetFromStatementWithoutTransaction(ResCode.GetSQLStatement("FetchFeeTypes"), True)
        ' Rows are read only when DataSetSafeToUse reports 0 for table 0; otherwise the list comes
        ' back empty.
        If CommonMethods.DataSetSafeToUse(odsTypes, 0) = 0 Then
            For Each oDR As DataRow In odsTypes.Tables(0).Rows
                Dim oFTI As New FeeTypeItem(CInt(oDR.Item("ID")), CStr(oDR.Item("Description")))
                If oDR.Table.Columns.Contains("Retired") AndAlso Not IsDBNull(oDR.Item("Retired")) Then
                    oFTI.Retired = Convert.ToBoolean(oDR.Item("Retired"))
                End If
                aRet.Add(oFTI)
            Next
        End If

        Return aRet

    End Function

End Class
