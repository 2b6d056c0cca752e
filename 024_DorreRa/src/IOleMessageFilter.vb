Imports System.Runtime.InteropServices

''' <summary>
''' The COM message filter (Windows' IMessageFilter), which MessageFilterImpl implements to retry
''' calls that a busy Office application rejects.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000016-0000-0000-C000-000000000046")>
Public Interface IOleMessageFilter
    <PreserveSig()> Function HandleInComingCall(dwCallType As Integer, hTaskCaller As IntPtr, dwTickCount As Integer, lpInterfaceInfo As IntPtr) As Integer
    <PreserveSig()> Function RetryRejectedCall(hTaskCallee As IntPtr, dwTickCount As Integer, dwRejectType As Integer) As Integer
    <PreserveSig()> Function MessagePending(hTaskCallee As IntPtr, dwTickCount As Integer, dwPendingType As Integer) As Integer
End Interface
