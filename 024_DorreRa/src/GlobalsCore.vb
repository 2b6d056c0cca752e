Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Threading

''' <summary>
''' The Globals members that the program's files use and no file declared: the Windows calls that
''' Globals makes, the dispatcher pump, the navigation log, the logon settings, the narrative list
''' and task view that the pages share, and the program's embedded files.
''' </summary>
Partial Public Class Globals

#Region "Windows calls"
    Private Const GWL_Style As Integer = -16
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_SYSMENU As Integer = &H80000

    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As UInteger, ByVal idAttachTo As UInteger, ByVal fAttach As Boolean) As Boolean
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As UInteger
    ''' <summary>A value of an INI file, written into the lpReturnedString buffer; the count of its characters.</summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>The network path of a mapped drive ("H:"), written into the lpszRemoteName buffer.</summary>
    Private Declare Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer
    ''' <summary>A UNIVERSAL_NAME_INFO (dwInfoLevel 1) for a path on a mapped drive.</summary>
    <DllImport("mpr.dll", CharSet:=CharSet.Auto)>
    Private Shared Function WNetGetUniversalName(ByVal lpLocalPath As String, ByVal dwInfoLevel As Integer, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    End Function
#End Region

#Region "Dispatcher"
    ''' <summary>Lets the dispatcher run what is queued above background priority (input, layout, rendering).</summary>
    Public Shared Sub FWDoEvents()
        Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background, New Action(AddressOf DummySub))
    End Sub

    ''' <summary>Brings a window to the front, with this thread's input attached to the window's thread meanwhile.</summary>
    Private Shared Sub BringWindowToFront(ByVal hWnd As IntPtr)
        Dim nWindowThread As UInteger = Convert.ToUInt32(GetWindowThreadProcessId(hWnd, 0))
        AttachThreadInput(nWindowThread, GetCurrentThreadId(), True)
        FWDoEvents()
        SetForegroundWindow(hWnd)
        AttachThreadInput(nWindowThread, GetCurrentThreadId(), False)
    End Sub

    ''' <summary>Does nothing: a dispatcher call runs it to wait for the work queued before it.</summary>
    Public Shared Sub DummySub()
    End Sub

    Public Shared ReadOnly Property InIDE As Boolean
        Get
            Return Debugger.IsAttached
        End Get
    End Property
#End Region

#Region "Navigation log"
    Private Shared msNavigationLogFile As String

    ''' <summary>
    ''' While LoggingFlags.NavigationLogEnabled is set, appends "time method: text" (and the error)
    ''' to NavigationLog\yyyyMMdd.log in the program's folder; a log that cannot be written is left
    ''' off for the run.
    ''' </summary>
    Public Shared Sub LogNavigation(ByVal sMethod As String, ByVal sText As String, Optional ByVal ex As Exception = Nothing)
        If Not LoggingFlags.NavigationLogEnabled OrElse msNavigationLogFile = "*cannotlog*" Then Exit Sub
        Try
            If String.IsNullOrEmpty(msNavigationLogFile) Then
                Dim sFolder As String = Path.Combine(EvlavelAppPath, "NavigationLog")
                Directory.CreateDirectory(sFolder)
                msNavigationLogFile = Path.Combine(sFolder, Date.Now.ToString("yyyyMMdd") & ".log")
            End If
            File.AppendAllText(msNavigationLogFile, Date.Now.ToString("HH:mm:ss.fff") & " " & sMethod & ": " & sText & If(ex Is Nothing, "", " - " & ex.Message) & vbCrLf)
        Catch
            msNavigationLogFile = "*cannotlog*"
        End Try
    End Sub
#End Region

#Region "Licence"
    ''' <summary>The name the program is licensed to (the system configuration's LicenseName), set at the start.</summary>
    Public Shared gLicensedName As String
#End Region

#Region "Logon settings"
    ''' <summary>Hides the logon page's "Link to Windows login" (system setting HideLinkWindowsLogin).</summary>
    Public Shared HideLinkToWindowsLogin As Boolean
    ''' <summary>The system setting ApplyPasswordPolicy, read when the logon page opens.</summary>
    Public Shared ApplyPasswordPolicy As Boolean
#End Region

#Region "Connections"
    ''' <summary>Tags a connection with the current handler, under whom its errors are logged.</summary>
    Public Shared Sub SetCurrentHandler(ByVal oData As EvlavelData.KHData)
        oData.CurrentHandlerCode = CurrentUser.msCurrentHandler
    End Sub

#End Region

#Region "Document properties"
    ''' <summary>
    ''' Stamps an opened Word, Excel or PowerPoint document (late-bound) with the program's tracking
    ''' properties: EvlavelSiteID, EvlavelTrackReference, EvlavelVersionNumber and
    ''' EvlavelFileLocation. True when one of them was added or changed, so the document must be
    ''' saved.
    ''' </summary>
    Public Shared Function SetDocPropsTrackReferenceAndFileLocation(ByVal oDoc As Object, ByVal sSiteGuid As String, ByVal nTrackReference As Integer, ByVal nCurrentVersion As Integer, ByVal sFileLocation As String) As Boolean
        Dim oProperties As Object = oDoc.CustomDocumentProperties
        Dim bChanged As Boolean = False
        bChanged = SetDocProp(oProperties, "EvlavelSiteID", sSiteGuid) Or bChanged
        bChanged = SetDocProp(oProperties, "EvlavelTrackReference", nTrackReference.ToString) Or bChanged
        bChanged = SetDocProp(oProperties, "EvlavelVersionNumber", nCurrentVersion.ToString) Or bChanged
        bChanged = SetDocProp(oProperties, "EvlavelFileLocation", sFileLocation) Or bChanged
        Marshal.ReleaseComObject(oProperties)
        Return bChanged
    End Function

    ''' <summary>Adds the custom property or changes its value; True when either happened.</summary>
    Private Shared Function SetDocProp(ByVal oProperties As Object, ByVal sName As String, ByVal sValue As String) As Boolean
        Dim oType As Type = oProperties.GetType
        Dim oProperty As Object = Nothing
        Try
            oProperty = oType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oProperties, New Object() {sName})
        Catch
        End Try
        If oProperty Is Nothing Then
            oType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oProperties, New Object() {sName, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, If(sValue, "")})
            Return True
        End If
        Dim bChanged As Boolean = CStr(oProperty.Value) <> If(sValue, "")
        If bChanged Then oProperty.Value = If(sValue, "")
        Marshal.ReleaseComObject(oProperty)
        Return bChanged
    End Function
#End Region

#Region "Shared by the pages"
    ''' <summary>The narratives offered while typing a diary note; the narrative statements return it.</summary>
    Public Shared dtNarratives As DataTable
    ''' <summary>Set by the diary item window when its e-mail's subject and attachments are to be updated.</summary>
    Public Shared UpdateSubjectAndAttachment As Boolean
    ''' <summary>How the task list shows: "GridView" or "CalendarView".</summary>
    Public Shared CurrentTaskViewType As String = "GridView"

    ''' <summary>
    ''' The program's embedded file sName (a template or a report part); Nothing where it has none.
    ''' </summary>
    Public Shared Function GetEmbeddedResourceBytes(ByVal sName As String) As Byte()
        Dim oAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        For Each sResource As String In oAssembly.GetManifestResourceNames
            If sResource.EndsWith("." & sName, StringComparison.OrdinalIgnoreCase) OrElse sResource.Equals(sName, StringComparison.OrdinalIgnoreCase) Then
                Using oStream As Stream = oAssembly.GetManifestResourceStream(sResource), oBytes As New MemoryStream
                    oStream.CopyTo(oBytes)
                    Return oBytes.ToArray
                End Using
            End If
        Next
        Return Nothing
    End Function
#End Region

End Class
