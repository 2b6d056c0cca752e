' Holds one pairing of a class and a folder, and loads the whole list of pairings from a stored
' procedure. ListIManageClassFolders fills a DataSet and checks that the first table has both
' columns. It then copies each row into a new object and appends it in table order.
Imports System.Data

Friend Class cIManageClassFolder

    Public Property IManageClass As String
    Public Property IManageFolder As String

    Public Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
        Dim oDS As DataSet = Nothing
        Dim rv As New List(Of cIManageClassFolder)

        ' A failed fill is swallowed and leaves oDS as Nothing, so the caller gets an empty list
        ' instead of an exception.
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("[dbo].[ky_NETSPListIManageClassFolders]")
        Catch
        End Try
        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    If Not oDS.Tables(0).Columns Is Nothing Then
                        If oDS.Tables(0).Columns.Contains("IManageClass") Then
                            If oDS.Tables(0).Columns.Contains("IManageFolder") Then
                                If Not oDS.Tables(0).Rows Is Nothing Then
                                    If oDS.Tables(0).Rows.Count > 0 Then
                                        For Each oDR As DataRow In oDS.Tables(0).Rows()
                                            Dim t As New cIManageClassFolder()
                                            ' Assigning a cell converts it to String, so a DBNull
                                            ' cell throws here, outside any Try.
                                            t.IManageClass = oDR("IManageClass")
                                            t.IManageFolder = oDR("IManageFolder")

                                            rv.Add(t)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Disposal runs only when the fill returned a DataSet.
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
        End If

        Return rv
    End Function

End Class
