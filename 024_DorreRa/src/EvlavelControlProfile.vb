' Reads control profiles through the "ListControlProfiles" data call and turns each row of the
' first result table into an ID/code/name object. Any failure or missing data gives an empty list,
' not an exception.
Imports System.Data.SqlClient
Imports EvlavelData
Imports KHButtons

Public Class EvlavelControlProfile
    Public Property ProfileID As Integer
    Public Property ProfileCode As String
    Public Property ProfileName As String

    ''' <summary>
    ''' lists is the evlavel control profiles in the database
    ''' </summary>
    Public Shared Function ListEvlavelControlProfiles() As List(Of EvlavelControlProfile)
        Dim results As New List(Of EvlavelControlProfile)

        Dim ds As DataSet = Nothing
        Try
            ' The empty Catch swallows any fetch error, so ds stays Nothing and the checks below
            ' skip straight to returning the empty list.
            ds = FillDataSetWithoutTransactionStayConnected("ListControlProfiles")
        Catch

        End Try
        If IsNothing(ds) = False Then
            If IsNothing(ds.Tables) = False Then
                If ds.Tables.Count > 0 Then
                    Dim row As DataRow
                    Dim i As EvlavelControlProfile
                    For Each row In ds.Tables(0).Rows
                        i = New EvlavelControlProfile
                        i.ProfileID = row("id")
                        ' ToString makes a DBNull Code or Name an empty string, while id is
                        ' converted implicitly.
                        i.ProfileCode = row("Code").ToString
                        i.ProfileName = row("Name").ToString
                        results.Add(i)
                    Next
                End If
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If

        ' Always a list, possibly empty, never Nothing.
        Return results
    End Function
End Class
