' Reads single named settings from the database and exposes wording labels and the culture's short
' date pattern as instance properties that wrap shared values. GetSystemSettings passes the key as
' the @keyname parameter to a stored procedure through DBCode.moKHD and returns KeyValue from the
' first row.
Imports System.Data.OleDb
Imports EvlavelData
Friend Class CommonMethods


    Public Shared Function GetSystemSettings(ByVal Keyname As String) As String
        ' An empty string is returned when no row comes back or any exception occurs, because both
        ' of those paths exit without setting another value.
        GetSystemSettings = String.Empty
        Dim oDT As DataTable = Nothing
        Dim oParams() As OleDbParameter

        Try
            oParams = New OleDbParameter() {New System.Data.OleDb.OleDbParameter("@keyname", Keyname)}

            oDT = DBCode.moKHD.FillDataTable("[dbo].[ky_NETGetSettings]", oParams, True)

            If oDT.Rows.Count > 0 Then
                Return oDT.Rows(0)("KeyValue").ToString
            End If
            Exit Function
        Catch ex As Exception
            Exit Function
        Finally
            ' Finally disposes the table on every path, including the early Return from the first
            ' row.
            If oDT IsNot Nothing Then
                oDT.Dispose()
            End If
            oParams = Nothing
        End Try
    End Function
    Public ReadOnly Property AssociateLabel As String
        Get
            Return Globals.AssociateLabel
        End Get
    End Property
    Public ReadOnly Property PartnerLabel As String
        Get
            Return Globals.PartnerLabel
        End Get

    End Property
    Public ReadOnly Property CaseMatterLabel As String
        Get
            Return Globals.CaseMatterLabel
        End Get
    End Property
    Public ReadOnly Property FeeEarnerLabel As String
        Get
            Return KHCommonControls.SharedProc.FeeEarnerLabel
        End Get
    End Property
    Public ReadOnly Property CaseLabel() As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property

    Public ReadOnly Property MatterLabel() As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property
    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property
    ''' <summary>
    ''' This untyped property returns Object. It is read from the current culture each time, so it
    ''' gives for example "M/d/yyyy" under en-US.
    ''' </summary>
    Public ReadOnly Property ShortDatePattern
        Get
            Return System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        End Get
    End Property
End Class
