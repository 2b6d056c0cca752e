Imports System.Data.OleDb
Imports EvlavelData

''' <summary>
''' The connection that the library and its hosts share (one KHData, made on first use) and the calls
''' that run a statement by id with string values as positional parameters. A call that fails gives
''' Nothing (or 0); the error stays in moKHD.KHError.
''' </summary>
Public Class DBCode

    Private Shared moData As KHData

    Public Shared Property moKHD As KHData
        Get
            If moData Is Nothing Then moData = New KHData
            Return moData
        End Get
        Set(ByVal value As KHData)
            moData = value
        End Set
    End Property

    Private Shared Function Parameters(ByVal sValues() As String) As OleDbParameter()
        Return sValues.Select(Function(s) New OleDbParameter With {.ParameterName = "", .Value = s}).ToArray
    End Function

    ''' <summary>True when the shared connection is open (it is opened on first use); False when it cannot be.</summary>
    Public Shared Function OpenDBConnection() As Boolean
        Try
            Return moKHD.EvlavelConnection IsNot Nothing AndAlso moKHD.ConnectionIsOpen
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Runs in a transaction and leaves the connection open.</summary>
    Public Shared Function FillDataSetStayConnected(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Return moKHD.FillDataSet(GetSQLStatement(sSQLID), Parameters(sValues), True)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Runs in a transaction and closes the connection afterwards.</summary>
    Public Shared Function FillDataSet(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Return moKHD.FillDataSet(GetSQLStatement(sSQLID), Parameters(sValues))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function FillDataSetWithoutTransaction(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Return moKHD.FillDataSetWithoutTransaction(GetSQLStatement(sSQLID), Parameters(sValues))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The first column of the first row; Nothing when the statement fails.</summary>
    Public Shared Function ExecuteScalar(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As Object
        Try
            Return moKHD.ExecuteScalar(GetSQLStatement(sSQLID), Parameters(sValues))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function FillDataSetWithoutTransactionStayConnected(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Return moKHD.FillDataSetWithoutTransaction(GetSQLStatement(sSQLID), Parameters(sValues), True)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The rows affected; 0 also when the statement fails.</summary>
    Public Shared Function ExecuteNonQuery(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As Integer
        Try
            Return moKHD.ExecuteNonQuery(GetSQLStatement(sSQLID), Parameters(sValues))
        Catch
            Return 0
        End Try
    End Function

End Class
