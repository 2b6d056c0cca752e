' Loads the mapping from Evlavel classes to folder details through a stored procedure.
' ListIManageClassReferences fills a DataSet and checks two column names on the first table. It
' then builds one object per row, copying four columns, and returns the list. Each failure before
' the loop gives an empty list rather than an error.
Imports System.Data

Friend Class cIManageClassReference

    Public Property EvlavelClass As String
    Public Property EvlavelClassDescription As String
    Public Property IManageClass As String
    Public Property IManageFolder As String
    Public Property IManageSubClass As String

    Public Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
        Dim oDS As DataSet = Nothing
        Dim rv As New List(Of cIManageClassReference)

        ' If the fill throws, the exception is swallowed and oDS stays Nothing, so the method
        ' returns an empty list.
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("[dbo].[ky_NETSPListIManageClassReferences]")
        Catch
        End Try
        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    If Not oDS.Tables(0).Columns Is Nothing Then
                        ' Only EvlavelClass and IManageFolder are checked, so a missing
                        ' EvlavelClassDescription or IManageClass column throws inside the loop.
                        If oDS.Tables(0).Columns.Contains("EvlavelClass") Then
                            If oDS.Tables(0).Columns.Contains("IManageFolder") Then
                                If Not oDS.Tables(0).Rows Is Nothing Then
                                    If oDS.Tables(0).Rows.Count > 0 Then
                                        ' Rows are added in table order, and duplicate rows are
                                        ' kept as separate entries.
                                        For Each oDR As DataRow In oDS.Tables(0).Rows()
                                            Dim t As New cIManageClassReference()
                                            ' Each assignment converts a cell to String. No Try
                                            ' wraps the loop, so a DBNull cell throws to the
                                            ' caller, and the DataSet is then not disposed.
                                            t.EvlavelClass = oDR("EvlavelClass")
                                            t.EvlavelClassDescription = oDR("EvlavelClassDescription")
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
            ' Disposal happens only when a DataSet was returned, after all rows have been copied.
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
        End If

        Return rv
    End Function

End Class
