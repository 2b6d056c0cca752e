Imports System.Collections.Generic

Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Plain holder with no behaviour: it carries a document result list, a selected index, two search
''' strings, a GoBackTo value, and a result limit with a flag for exceeding it.
''' </summary>
Public Class DocSearchBackHandler
    Public Property oSource As List(Of DocumentListItem)
    Public Property nSelected As Integer
    Public Property oSearch As String
    Public Property GoBackTo As String
    Public Property SearchString As String
    Public Property bMaxResultsExceeded As Boolean
    Public Property nMaxResults As Integer

End Class
