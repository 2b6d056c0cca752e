''' <summary>
''' Maps the rows of two named data queries into lists of class mappings. cIManageClassReference
''' links an Evlavel class and its description to an IManage class, folder and sub-class, and
''' cIManageClassFolder links a class and sub-class to a folder. Each shared List method fetches a
''' DataSet with FillDataSetWithoutTransactionStayConnected, checks its first table, builds one
''' object per row, disposes the DataSet and returns the list. No state is shared between calls.
''' </summary>
Public Class cIManageClassReference
    Public Property EvlavelClass As String
    Public Property EvlavelClassDescription As String
    Public Property IManageClass As String
    Public Property IManageFolder As String
    Public Property IManageSubClass As String

    ''' <summary>
    ''' Never returns Nothing. A failed query, a missing EvlavelClass or IManageFolder column, or
    ''' zero rows all give an empty list.
    ''' </summary>
    Public Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
        Dim ds As DataSet = Nothing
        Dim l As New List(Of cIManageClassReference)

        Try
            ' A failing fetch is swallowed and leaves ds as Nothing, so the method goes straight
            ' to returning the empty list.
            ds = FillDataSetWithoutTransactionStayConnected("ListIManageClassReferences")
        Catch
        End Try
        If ds IsNot Nothing Then
            ' Only the first table is read. The check covers just EvlavelClass and IManageFolder,
            ' so the result must also carry the description and IManageClass columns, which are
            ' read unchecked.
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns IsNot Nothing AndAlso ds.Tables(0).Columns.Contains("EvlavelClass") AndAlso ds.Tables(0).Columns.Contains("IManageFolder") AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                For Each r As DataRow In ds.Tables(0).Rows
                    Dim c As New cIManageClassReference
                    c.EvlavelClass = r("EvlavelClass")
                    c.EvlavelClassDescription = r("EvlavelClassDescription")
                    c.IManageClass = r("IManageClass")
                    c.IManageFolder = r("IManageFolder")
                    ' The sub-class column is optional; without it IManageSubClass stays Nothing.
                    ' A null sub-class gives an empty string.
                    If ds.Tables(0).Columns.Contains("IManageSubClass") Then
                        c.IManageSubClass = r("IManageSubClass").ToString()
                    End If
                    l.Add(c)
                Next
            End If
            ' Disposal errors are ignored, so the list already built is still returned.
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Return l
    End Function

End Class

Public Class cIManageClassFolder
    Public Property IManageClass As String
    Public Property IManageSubClass As String
    Public Property IManageFolder As String

    ''' <summary>
    ''' Never returns Nothing: a failed fetch, a missing IManageClass or IManageFolder column, or
    ''' zero rows all give an empty list.
    ''' </summary>
    Public Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
        Dim ds As DataSet = Nothing
        Dim l As New List(Of cIManageClassFolder)

        Try
            ds = FillDataSetWithoutTransactionStayConnected("ListIManageClassFolders")
        Catch
        End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns IsNot Nothing AndAlso ds.Tables(0).Columns.Contains("IManageClass") AndAlso ds.Tables(0).Columns.Contains("IManageFolder") AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                For Each r As DataRow In ds.Tables(0).Rows
                    Dim c As New cIManageClassFolder
                    c.IManageClass = r("IManageClass")
                    c.IManageFolder = r("IManageFolder")
                    ' Without this column IManageSubClass stays Nothing, and a null value becomes
                    ' an empty string.
                    If ds.Tables(0).Columns.Contains("IManageSubClass") Then
                        c.IManageSubClass = r("IManageSubClass").ToString()
                    End If
                    l.Add(c)
                Next
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Return l
    End Function

End Class
