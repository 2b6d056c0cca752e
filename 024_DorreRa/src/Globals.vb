' Declares application-wide shared settings, a COM message filter and the Windows networking
' interop types for mapping network resources. DBOControlData is a holder of shared fields that
' any code can read or write. MessageFilterImpl answers COM's busy and retry callbacks with fixed
' codes. Networking mirrors the native NETRESOURCE layout so that it can be passed by reference to
' mpr.dll.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports DevExpress.Xpf.Charts
Imports DevExpress.Data.Filtering
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

''' <summary>
''' Shared fields keep one process-wide value for each setting; this class only stores them and does
''' no loading or validation.
''' </summary>
Public Class DBOControlData
    Public Shared DefaultOutlayNominal As String
    Public Shared DefaultMISCFENominal As String
    Public Shared DefaultVAT As String
    Public Shared ExcludeVAT As String
    Public Shared RoundupUnits As Boolean
    Public Shared MinutesPerUnit As Decimal
    Public Shared DefaultMISCOUTLAY As String
    Public Shared DefaultVATCODE As String
    Public Shared IsAnimationEnabled As Boolean
End Class

''' <summary>
''' Follows the COM message filter contract so that outgoing COM calls to a busy server are retried
''' instead of failing at once.
''' </summary>
Public Class MessageFilterImpl
    Implements IOleMessageFilter

    ''' <summary>
    ''' Returning 0 (SERVERCALL_ISHANDLED) accepts every incoming call, whatever its type or caller.
    ''' </summary>
    Public Function HandleInComingCall(dwCallType As Integer, hTaskCaller As IntPtr, dwTickCount As Integer, lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
        Return 0
    End Function

    ''' <summary>
    ''' Returning 2 (PENDINGMSG_WAITDEFPROCESS) lets default message processing continue while a
    ''' call is outstanding.
    ''' </summary>
    Public Function MessagePending(hTaskCallee As IntPtr, dwTickCount As Integer, dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
        Return 2
    End Function

    ''' <summary>
    ''' A reject type of 2 (SERVERCALL_RETRYLATER) asks COM to retry after 99 ms; any other
    ''' rejection returns -1, which cancels the call.
    ''' </summary>
    Public Function RetryRejectedCall(hTaskCallee As IntPtr, dwTickCount As Integer, dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
        Return If(dwRejectType = 2, 99, -1)
    End Function
End Class

Public Class Networking
    Public Enum ResourceType As UInteger
        Any = &H0
        Disk = &H1
        Print = &H2
        Reserved = &H8
        Unknown = &HFFFFFFFFUI
    End Enum
    Public Enum ResourceScope As UInteger
        Connected = &H1
        GlobalNet = &H2
        Remembered = &H3
        Recent = &H4
        Context = &H5
    End Enum
    Public Enum ResourceDisplayType As UInteger
        Generic = &H0
        Domaim = &H1
        Server = &H2
        Share = &H3
        File = &H4
        Group = &H5
        Network = &H6
        Root = &H7
        ShareAdmin = &H8
        Directory = &H9
        Tree = &HA
        NDSContainer = &HB
    End Enum
    <Flags()>
    Public Enum ResourceUsage As UInteger
        Connectable = &H1
        Container = &H2
        NoLocalDevice = &H4
        Sibling = &H8
        Attached = &H10
        ''' <summary>
        ''' Combines Connectable, Container and Attached: &amp;H1 Or &amp;H2 Or &amp;H10 = &amp;H13.
        ''' </summary>
        All = (Connectable Or Container Or Attached)
        Reserved = &H80000000UI
    End Enum
    ''' <summary>
    ''' Sequential layout keeps the field order identical to the native structure, so the order of
    ''' these members must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NetResource
        Public dwScope As ResourceScope
        Public dwType As ResourceType
        Public dwDisplayType As ResourceDisplayType
        Public dwUsage As ResourceUsage
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure
    <DllImport("mpr.dll")>
    Public Shared Function WNetAddConnection3(ByVal hWndOwner As IntPtr, ByRef lpNetResource As NetResource, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    End Function
    ''' <summary>
    ''' The alias binds the ANSI export, so lpName is marshalled as an ANSI string.
    ''' </summary>
    Declare Function WNetCancelConnection2 Lib "mpr" Alias "WNetCancelConnection2A" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer
End Class
