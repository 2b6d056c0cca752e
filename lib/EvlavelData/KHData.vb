Imports Microsoft.Win32

''' <summary>
''' The data layer of every part: one OLE DB connection to the SQL Server database that sam.ini names,
''' the statements that the parts pass to it, and the settings in sam.ini, the console ini and the
''' other ini files beside them.
''' <para>Where things are: the console ini is console.ini in the user's application data folder
''' (Evlavel\console.ini); its [console] ExePath is the program folder (EvlavelExePath), which holds
''' sam.ini; without one there, sam.ini is looked for in the folder of the running program.</para>
''' <para>A statement that is a bare name ("ky_NETGetSettings", "[dbo].[ky_NETGetSettings]", or an
''' SQL id that ResCode sends as it is) runs as a stored procedure with the given parameters; any
''' other text runs as SQL text. The trailing Boolean of the calls keeps the connection open after
''' the call; without it the connection is closed. The calls without "WithoutTransaction" in their
''' name run in a transaction at sam.ini's [database] ISOLATION_LEVEL, committed when they succeed.</para>
''' <para>A failure is recorded in KHErrorCode and KHError: 1 when no server is set, 2 when the
''' connection cannot be opened, 3 when a statement fails (which is then raised to the caller).</para>
''' </summary>
Public Class KHData
    Implements IDisposable

    Public Enum INIFileLocations
        SAM
        KeySearch_ini
        Alternate
    End Enum

    Public Enum ConnectionInfo
        DBType
        ConnectionString
    End Enum

    ''' <summary>The OLE DB providers for SQL Server, newest first, as the launcher probes them.</summary>
    Private Shared ReadOnly maProviders() As String = {"SQLNCLI12", "SQLNCLI11", "SQLNCLI10", "SQLNCLI9", "SQLNCLI", "SQLOLEDB"}

    Private moConnection As OleDbConnection
    Private msApplicationName As String = String.Empty

    Public Property KHErrorCode As Integer
    Public Property KHError As String = String.Empty
    ''' <summary>The handler that the program has logged on.</summary>
    Public Property CurrentHandlerCode As String = String.Empty
    ''' <summary>The address that an Azure database refused, taken from its refusal; empty otherwise.</summary>
    Public Property AzureIP As String = String.Empty

#Region "Settings"

    ''' <summary>The full path of the console ini.</summary>
    Public ReadOnly Property EvlavelConsole As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Evlavel", "console.ini")
        End Get
    End Property

    Public ReadOnly Property KeyhouseConsole As String
        Get
            Return EvlavelConsole
        End Get
    End Property

    ''' <summary>The program folder, as the console ini's [console] ExePath gives it.</summary>
    Public ReadOnly Property EvlavelExePath As String
        Get
            Return GetConsoleValue("console", "ExePath")
        End Get
    End Property

    Public ReadOnly Property KeyhouseExePath As String
        Get
            Return EvlavelExePath
        End Get
    End Property

    Public ReadOnly Property EvlavelServer As String
        Get
            Return GetSAMValue("database", "server")
        End Get
    End Property

    Public ReadOnly Property KeyhouseServer As String
        Get
            Return EvlavelServer
        End Get
    End Property

    Public ReadOnly Property EvlavelDatabase As String
        Get
            Return GetSAMValue("database", "database")
        End Get
    End Property

    Public ReadOnly Property KeyhouseDatabase As String
        Get
            Return EvlavelDatabase
        End Get
    End Property

    ''' <summary>The database logon's name and password as sam.ini keeps them, encrypted; the callers decrypt them.</summary>
    Public ReadOnly Property Evlavel As String
        Get
            Return GetSAMValue("database", "Evlavel")
        End Get
    End Property

    Public ReadOnly Property Keyhouse As String
        Get
            Return Evlavel
        End Get
    End Property

    Public ReadOnly Property TDF As String
        Get
            Return GetSAMValue("database", "TDF")
        End Get
    End Property

    ''' <summary>The Windows logon of the user who runs the program.</summary>
    Public ReadOnly Property CurrentLogon As String
        Get
            Return Environment.UserName
        End Get
    End Property

    Public Function DocumentNamingMethod() As String
        Return GetSAMValue("CASE", "DocumentNamingMethod")
    End Function

    ''' <summary>sam.ini in the program folder, else beside the running program.</summary>
    Private ReadOnly Property SAMFile As String
        Get
            Dim sExePath As String = EvlavelExePath
            If Not String.IsNullOrEmpty(sExePath) AndAlso File.Exists(Path.Combine(sExePath, "sam.ini")) Then
                Return Path.Combine(sExePath, "sam.ini")
            End If
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sam.ini")
        End Get
    End Property

    Public Function GetSAMValue(ByVal sSection As String, ByVal sKey As String) As String
        Return IniFile.GetValue(SAMFile, sSection, sKey)
    End Function

    Public Sub SetSAMValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        IniFile.SetValue(SAMFile, sSection, sKey, sValue)
    End Sub

    Public Function GetConsoleValue(ByVal sSection As String, ByVal sKey As String) As String
        Return IniFile.GetValue(EvlavelConsole, sSection, sKey)
    End Function

    Public Sub SetConsoleValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        IniFile.SetValue(EvlavelConsole, sSection, sKey, sValue)
    End Sub

    ''' <summary>
    ''' The file sName.ini in the folder of sam.ini (SAM, KeySearch_ini) or of the console ini (Alternate).
    ''' </summary>
    Private Function INIFilePath(ByVal eLocation As INIFileLocations, ByVal sName As String) As String
        Dim sFolder As String
        If eLocation = INIFileLocations.Alternate Then
            sFolder = Path.GetDirectoryName(EvlavelConsole)
        Else
            sFolder = Path.GetDirectoryName(SAMFile)
        End If
        Return Path.Combine(sFolder, sName & ".ini")
    End Function

    Public Function GetINIValue(ByVal eLocation As INIFileLocations, ByVal sName As String, ByVal sSection As String, ByVal sKey As String) As String
        Return IniFile.GetValue(INIFilePath(eLocation, sName), sSection, sKey)
    End Function

    Public Sub SetINIValue(ByVal eLocation As INIFileLocations, ByVal sName As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        IniFile.SetValue(INIFilePath(eLocation, sName), sSection, sKey, sValue)
    End Sub

    ''' <summary>
    ''' The database type ("AzureSQL" for a server on *.database.windows.net, else "SQL") or the
    ''' connection string, from this machine's sam.ini.
    ''' </summary>
    Public Shared Function GetDataValue(ByVal sKey As String, ByVal eInfo As ConnectionInfo) As String
        Using oData As New KHData
            If eInfo = ConnectionInfo.DBType Then
                Return If(oData.EvlavelServer.ToLower.Contains(".database.windows.net"), "AzureSQL", "SQL")
            End If
            Return oData.BuildConnectionString()
        End Using
    End Function

#End Region

#Region "Connection"

    ''' <summary>The name that the server shows for this connection.</summary>
    Public Sub ApplicationName(ByVal sName As String)
        msApplicationName = sName
    End Sub

    Private Shared Function ProviderName() As String
        For Each sProvider As String In maProviders
            Try
                Using oKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(sProvider, False)
                    If oKey IsNot Nothing Then Return If(sProvider = "SQLNCLI9", "SQLNCLI", sProvider)
                End Using
            Catch
            End Try
        Next
        Return "SQLOLEDB"
    End Function

    ''' <summary>
    ''' The connection string from sam.ini's [database] server and database; WindowsLogon=1 logs on
    ''' as the Windows user.
    ''' </summary>
    Private Function BuildConnectionString() As String
        Dim oBuilder As New Common.DbConnectionStringBuilder
        oBuilder("Provider") = ProviderName()
        oBuilder("Data Source") = EvlavelServer
        oBuilder("Initial Catalog") = EvlavelDatabase
        If GetSAMValue("database", "WindowsLogon") = "1" Then
            oBuilder("Integrated Security") = "SSPI"
        End If
        If Not String.IsNullOrEmpty(msApplicationName) Then
            oBuilder("Application Name") = msApplicationName
        End If
        Return oBuilder.ConnectionString
    End Function

    ''' <summary>
    ''' The connection, opened if it is not open. Nothing when sam.ini names no server; a connection
    ''' that is not open when the server cannot be reached (see KHError).
    ''' </summary>
    Public ReadOnly Property EvlavelConnection As OleDbConnection
        Get
            If ConnectionIsOpen Then Return moConnection
            If String.IsNullOrEmpty(EvlavelServer) Then
                KHErrorCode = 1
                KHError = "No database server is set in " & SAMFile
                Return Nothing
            End If
            Try
                If moConnection Is Nothing Then
                    moConnection = New OleDbConnection(BuildConnectionString())
                End If
                moConnection.Open()
            Catch ex As Exception
                KHErrorCode = 2
                KHError = "Cannot connect to " & EvlavelServer & ": " & ex.Message
                Dim oMatch = Text.RegularExpressions.Regex.Match(ex.Message, "IP address '([^']+)'")
                If oMatch.Success Then AzureIP = oMatch.Groups(1).Value
            End Try
            Return moConnection
        End Get
    End Property

    Public ReadOnly Property KeyhouseConnection As OleDbConnection
        Get
            Return EvlavelConnection
        End Get
    End Property

    Public ReadOnly Property ConnectionIsOpen As Boolean
        Get
            Return moConnection IsNot Nothing AndAlso moConnection.State = ConnectionState.Open
        End Get
    End Property

    Public Sub CloseConnection()
        If moConnection IsNot Nothing Then moConnection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moConnection IsNot Nothing Then
            moConnection.Dispose()
            moConnection = Nothing
        End If
    End Sub

#End Region

#Region "Statements"

    Private Shared Function IsBareName(ByVal sSQL As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(sSQL.Trim, "^(\[?\w+\]?\.)?\[?\w+\]?$")
    End Function

    ''' <summary>Runs one statement through oWork; see the class notes for names, transactions and errors.</summary>
    Private Function Run(Of T)(ByVal sSQL As String, ByVal aParams() As OleDbParameter, ByVal bTransaction As Boolean,
                               ByVal bStayConnected As Boolean, ByVal nTimeout As Integer, ByVal oWork As Func(Of OleDbCommand, T)) As T
        Dim oConn As OleDbConnection = EvlavelConnection
        If oConn Is Nothing OrElse oConn.State <> ConnectionState.Open Then
            Throw New InvalidOperationException(KHError)
        End If
        Dim oTrans As OleDbTransaction = Nothing
        Dim oCmd As New OleDbCommand(sSQL.Trim, oConn)
        Try
            If IsBareName(sSQL) Then oCmd.CommandType = CommandType.StoredProcedure
            If nTimeout >= 0 Then oCmd.CommandTimeout = nTimeout
            If aParams IsNot Nothing Then
                For Each oParam As OleDbParameter In aParams
                    If oParam IsNot Nothing Then oCmd.Parameters.Add(oParam)
                Next
            End If
            If bTransaction Then
                oTrans = oConn.BeginTransaction(IsolationLevelFromSAM())
                oCmd.Transaction = oTrans
            End If
            Dim oResult As T = oWork(oCmd)
            If oTrans IsNot Nothing Then oTrans.Commit()
            Return oResult
        Catch ex As Exception
            If oTrans IsNot Nothing Then
                Try
                    oTrans.Rollback()
                Catch
                End Try
            End If
            KHErrorCode = 3
            KHError = ex.Message
            Throw
        Finally
            ' The callers' parameters are let go, so that they can be passed again.
            oCmd.Parameters.Clear()
            oCmd.Dispose()
            If Not bStayConnected Then CloseConnection()
        End Try
    End Function

    Private Function IsolationLevelFromSAM() As IsolationLevel
        Dim sLevel As String = GetSAMValue("database", "ISOLATION_LEVEL").Replace(" ", "").Replace("_", "")
        Dim eLevel As IsolationLevel
        If [Enum].TryParse(sLevel, True, eLevel) Then Return eLevel
        Return IsolationLevel.ReadCommitted
    End Function

    Private Shared Function Fill(ByVal oCmd As OleDbCommand) As DataSet
        Dim oDS As New DataSet
        Using oAdapter As New OleDbDataAdapter(oCmd)
            oAdapter.Fill(oDS)
        End Using
        Return oDS
    End Function

    Private Shared Function FirstTable(ByVal oDS As DataSet) As DataTable
        If oDS.Tables.Count = 0 Then Return New DataTable
        Dim oTable As DataTable = oDS.Tables(0)
        oDS.Tables.Remove(oTable)
        Return oTable
    End Function

    Public Function ExecuteNonQuery(ByVal sSQL As String, Optional ByVal aParams() As OleDbParameter = Nothing, Optional ByVal bStayConnected As Boolean = False) As Integer
        Return Run(sSQL, aParams, True, bStayConnected, -1, Function(c) c.ExecuteNonQuery())
    End Function

    Public Function ExecuteNonQuery(ByVal sSQL As String, ByVal bStayConnected As Boolean) As Integer
        Return ExecuteNonQuery(sSQL, Nothing, bStayConnected)
    End Function

    ''' <summary>Runs SQL text outside a transaction.</summary>
    Public Function ExecuteStatement(ByVal sSQL As String, Optional ByVal bStayConnected As Boolean = False) As Integer
        Return Run(sSQL, Nothing, False, bStayConnected, -1, Function(c) c.ExecuteNonQuery())
    End Function

    Public Function ExecuteScalar(ByVal sSQL As String, Optional ByVal aParams() As OleDbParameter = Nothing, Optional ByVal bStayConnected As Boolean = False) As Object
        Return Run(sSQL, aParams, True, bStayConnected, -1, Function(c) c.ExecuteScalar())
    End Function

    Public Function ExecuteScalar(ByVal sSQL As String, ByVal bStayConnected As Boolean) As Object
        Return ExecuteScalar(sSQL, Nothing, bStayConnected)
    End Function

    Public Function FillDataTable(ByVal sSQL As String, Optional ByVal aParams() As OleDbParameter = Nothing, Optional ByVal bStayConnected As Boolean = False) As DataTable
        Return FirstTable(Run(sSQL, aParams, True, bStayConnected, -1, AddressOf Fill))
    End Function

    Public Function FillDataTable(ByVal sSQL As String, ByVal bStayConnected As Boolean) As DataTable
        Return FillDataTable(sSQL, Nothing, bStayConnected)
    End Function

    Public Function FillDataTableWithoutTransaction(ByVal sSQL As String, ByVal ParamArray aParams() As OleDbParameter) As DataTable
        Return FillDataTableWithoutTransaction(sSQL, aParams, False)
    End Function

    Public Function FillDataTableWithoutTransaction(ByVal sSQL As String, ByVal aParams() As OleDbParameter, ByVal bStayConnected As Boolean) As DataTable
        Return FirstTable(Run(sSQL, aParams, False, bStayConnected, -1, AddressOf Fill))
    End Function

    Public Function FillDataSet(ByVal sSQL As String, Optional ByVal aParams() As OleDbParameter = Nothing, Optional ByVal bStayConnected As Boolean = False) As DataSet
        Return Run(sSQL, aParams, True, bStayConnected, -1, AddressOf Fill)
    End Function

    Public Function FillDataSet(ByVal sSQL As String, ByVal bStayConnected As Boolean) As DataSet
        Return FillDataSet(sSQL, Nothing, bStayConnected)
    End Function

    ''' <summary>nTimeout, in seconds, is how long the statement may run.</summary>
    Public Function FillDataSetWithoutTransaction(ByVal sSQL As String, Optional ByVal aParams() As OleDbParameter = Nothing, Optional ByVal bStayConnected As Boolean = False, Optional ByVal nTimeout As Integer = -1) As DataSet
        Return Run(sSQL, aParams, False, bStayConnected, nTimeout, AddressOf Fill)
    End Function

    Public Function FillDataSetWithoutTransaction(ByVal sSQL As String, ByVal bStayConnected As Boolean) As DataSet
        Return FillDataSetWithoutTransaction(sSQL, Nothing, bStayConnected)
    End Function

    Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, Optional ByVal bStayConnected As Boolean = False) As DataSet
        Return FillDataSetWithoutTransaction(sSQL, Nothing, bStayConnected)
    End Function

#End Region

    ''' <summary>
    ''' Writes an error to the database's error log (spInsertErrorLog, as 018 calls it); sExtra is
    ''' added to the message and sAssembly and sVersion name the source. A failure to log is ignored.
    ''' </summary>
    Public Sub LogError(ByVal oError As Exception, Optional ByVal sExtra As String = "", Optional ByVal sAssembly As String = "", Optional ByVal sVersion As String = "")
        Try
            Dim sSource As String = If(String.IsNullOrEmpty(sAssembly), oError.Source, (sAssembly & " " & sVersion).Trim)
            Dim aParams() As OleDbParameter = {
                New OleDbParameter("@CurrentLogOn", If(String.IsNullOrEmpty(CurrentHandlerCode), CurrentLogon, CurrentHandlerCode)),
                New OleDbParameter("@ExceptionMessage", (oError.Message & " " & sExtra).Trim),
                New OleDbParameter("@Source", If(sSource, String.Empty)),
                New OleDbParameter("@MethodName", If(oError.TargetSite Is Nothing, String.Empty, oError.TargetSite.ToString)),
                New OleDbParameter("@StackTrace", If(oError.StackTrace, String.Empty))}
            ExecuteNonQuery("spInsertErrorLog", aParams, True)
        Catch
        End Try
    End Sub

End Class
