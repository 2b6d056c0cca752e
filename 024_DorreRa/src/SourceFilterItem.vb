''' <summary>
''' Holds one source name with a selection flag, and loads a matter's diary sources. GetDiarySources
''' runs the "GetDiarySources" statement with the matter code as its only parameter, then turns each
''' row of the first table into an unticked item. A failed query or an empty result gives an empty
''' list instead of raising an error.
''' </summary>
Public Class SourceFilterItem
	Public Property Selected As Boolean
	Public Property Source As String

	Public Shared Function GetDiarySources(sMatterCode As String) As List(Of SourceFilterItem)

		'Function to get document sources from the matrix
		Dim oList As New List(Of SourceFilterItem)

		Dim oDs As DataSet = Nothing

		' The matter code is sent as a VarChar parameter of size 20.
		Dim oParam As New OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
		oParam.Value = sMatterCode

		Dim params() As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter() {oParam}

		Try
			oDs = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetDiarySources"), params, True)

		Catch
			Return oList
		End Try

		If oDs Is Nothing Then Return oList
		If oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows IsNot Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
			'Loop through each row in datatable
			For Each oRow As DataRow In oDs.Tables(0).Rows

				Dim oSource As New SourceFilterItem()
				' ToString turns a DBNull Source into an empty string.
				oSource.Source = oRow.Item("Source").ToString

				oList.Add(oSource)

			Next

		End If

		' Any error while disposing is ignored, because the list has already been built.
		Try
			oDs.Dispose()
		Catch
		End Try

		oDs = Nothing
		Return oList


	End Function

End Class
