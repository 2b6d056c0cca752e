' Holds application-wide shared state and two event channels. DoMatterSearch is an instance event,
' so listeners must subscribe on the single object returned by EventOwner, and code in the same
' assembly raises it through RaiseDoMatterSearch. LaunchDocument is a shared event that anyone can
' raise through RaiseLaunchDocument. DataTableSafeToUse checks a table before its rows are read.
Imports System.Data
Imports System.Data.OleDb

Public Class Globals
    Public Shared DynamicPageOpen As Integer = 0
    Public Shared CurrentHandler As String = ""
    Public Shared IsSupervisor As Boolean = True

    ''' <summary>
    ''' sMatter is ByRef, so a handler can assign a value that the code calling RaiseDoMatterSearch
    ''' sees after the call returns.
    ''' </summary>
    Public Event DoMatterSearch(ByVal oOwner As Windows.Window, ByRef sMatter As String)

    Friend Sub RaiseDoMatterSearch(ByVal oOwner As Windows.Window, ByRef sMatter As String)
        RaiseEvent DoMatterSearch(oOwner, sMatter)
    End Sub

#Region "Return Singleton instance of this class"
    Private Shared moGlob As Globals
    ''' <summary>
    ''' The instance is created on first access and then reused, so subscribers and raisers of
    ''' DoMatterSearch work on the same object.
    ''' </summary>
    Public Shared ReadOnly Property EventOwner() As Globals
        Get
            If moGlob Is Nothing Then
                moGlob = New Globals()
            End If
            Return moGlob
        End Get
    End Property
#End Region

    Public Shared Event LaunchDocument(ByVal sFile As String, oWindow As Windows.Window)

    Public Shared Sub RaiseLaunchDocument(ByVal sFile As String, ByVal oOwner As Windows.Window)
        RaiseEvent LaunchDocument(sFile, oOwner)
    End Sub

#Region "TABLE LEVEL FUNCTIONS"

    ''' <summary>
    ''' Determin if DataTable has rows and columns before handling data.
    ''' </summary>
    ''' <param name="dtTable">DataTable to check.</param>
    ''' <returns>0 if table is usable, Otherwise non zero</returns>
    ''' <remarks></remarks>
    Public Shared Function DataTableSafeToUse(ByRef dtTable As DataTable) As Integer
        ' Returns 0 only when the table has at least one row and at least one column; codes 1 to 5
        ' name the first check that failed, in order.
        If dtTable Is Nothing Then
            Return 1
        ElseIf dtTable.Rows Is Nothing Then
            Return 2
        ElseIf dtTable.Rows.Count <= 0 Then
            Return 3
        ElseIf dtTable.Columns Is Nothing Then
            Return 4
        ElseIf dtTable.Columns.Count <= 0 Then
            Return 5
        Else
            Return 0
        End If
    End Function

#End Region

End Class
