' Adds to Globals a PDF-to-Word conversion that hands work to a 64-bit helper program through a
' request XML file and a response XML file in a fixed temp folder, plus a cached lookup of a
' 32-bit folder beside the assembly. It also declares callback delegate types, a KPI parameter
' structure and a private holder for top bar controls. Standalone classes cover a marshalled name
' record and registry-backed logging switches cached per flag name. They also include a
' thread-and-file pair, fixed action codes, and view-friendly forms of the shared Azure blob
' storage setting.
Imports System.Threading
Imports System.Xml
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Controls
Imports EvlavelData.Errors
Imports Ionic
Imports Ionic.Zip
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Bars
Imports Microsoft.Win32
Imports EvlavelData.Constants
Imports DevExpress.Xpf.NavBar
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Management

Partial Public Class Globals
    ''' <summary>
    ''' Cache for S32BitPath; it is only set once a real 32Bit folder has been found.
    ''' </summary>
    Private Shared ms32BitPath As String

#Region "File Conversions"
    ''' <summary>
    ''' Writes PTWRequest.xml naming sPDF, runs the helper with no arguments and waits for it to
    ''' exit, then reads PTWResponse.xml. Only a response for this PDF with response="ok" yields its
    ''' data attribute as the Word path. Every failed step returns an empty string.
    ''' </summary>
    Public Shared Function ConvertPDFToWord64Bit(ByVal sPDF As String) As String
        Dim oCurs As Cursor = Mouse.OverrideCursor
        Dim sEXE As String = String.Empty
        Dim sWordDoc As String = String.Empty
        Dim sRequestFile As String = String.Empty
        Dim sResponseFile As String = String.Empty

        ' The wait cursor stays until the Finally block puts back whatever override was active on
        ' entry.
        Mouse.OverrideCursor = Cursors.Wait
        'Convert PDF to Word
        Try
            'Determine Path of 64Bit executable
            Try
                sEXE = System.Reflection.Assembly.GetExecutingAssembly().Location
                If Not String.IsNullOrEmpty(sEXE) Then
                    sEXE = System.IO.Path.GetDirectoryName(sEXE)
                    ' If the assembly folder is missing, sEXE is left as a folder path, so the
                    ' File.Exists check below fails and the call returns empty.
                    If Directory.Exists(sEXE) Then sEXE = System.IO.Path.Combine(sEXE, "64Bit", "MiriLin.exe")
                End If
            Catch
                Return String.Empty
            End Try
            Try
                If Not System.IO.File.Exists(sEXE) Then
                    Return String.Empty
                End If
            Catch exEXE As Exception
                Return String.Empty
            End Try

            'Set working Files
            Try
                ' Both working files use fixed names in LanneVanTemp under the user temp path;
                ' nothing here creates that folder, so Save fails and returns empty when it is
                ' absent.
                sRequestFile = System.IO.Path.Combine(System.IO.Path.GetTempPath, "LanneVanTemp", "PTWRequest.xml")
            Catch exRequest As Exception
                Return String.Empty
            End Try
            Try
                ' Old files are deleted first so a leftover response from an earlier run cannot be
                ' read as this call's result.
                If System.IO.File.Exists(sRequestFile) Then System.IO.File.Delete(sRequestFile)
            Catch ex As Exception
                Return String.Empty
            End Try

            Try
                sResponseFile = System.IO.Path.Combine(System.IO.Path.GetTempPath, "LanneVanTemp", "PTWResponse.xml")
            Catch exResponse As Exception
                Return String.Empty
            End Try
            Try
                If System.IO.File.Exists(sResponseFile) Then System.IO.File.Delete(sResponseFile)
            Catch ex As Exception
                Return String.Empty
            End Try

            Dim xdocRequest As XmlDocument = Nothing
            Dim xnode As XmlElement = Nothing
            Dim xatr As XmlAttribute = Nothing

            'Create the request file
            Try
                xdocRequest = New XmlDocument
            Catch exDoc As Exception
                Return String.Empty
            End Try
            If xdocRequest Is Nothing Then
                Return String.Empty
            End If
            Try
                xnode = xdocRequest.CreateElement("PTWRequest")
            Catch exNode As Exception
                Return String.Empty
            End Try
            If xnode Is Nothing Then
                Return String.Empty
            End If
            Try
                ' The request document holds one element, e.g. <PTWRequest
                ' pdffile="C:\in\a.pdf"/>; the helper must find it at the fixed temp path because
                ' no arguments are passed.
                xdocRequest.AppendChild(xnode)
            Catch
                Return String.Empty
            End Try

            xatr = Nothing
            Try
                xatr = xdocRequest.CreateAttribute("pdffile")
            Catch exAtr As Exception
                Return String.Empty
            End Try
            Try
                xatr.Value = sPDF
            Catch
                Return String.Empty
            End Try
            Try
                xnode.Attributes.SetNamedItem(xatr)
            Catch exSet As Exception
                Return String.Empty
            End Try
            Try
                xdocRequest.Save(sRequestFile)
            Catch ex As Exception
                Return String.Empty
            End Try

            Dim oPTW As Process
            Try
                ' A failed start or wait is swallowed here; the missing response file below then
                ' turns it into an empty result.
                oPTW = Process.Start(sEXE)
                Try
                    oPTW.WaitForExit()
                Catch
                End Try
                Try
                    oPTW.Dispose()
                Catch
                End Try
                oPTW = Nothing
            Catch
            End Try

            Try
                ' No response file after the helper exits is treated as failure.
                If Not System.IO.File.Exists(sResponseFile) Then
                    'assume this has failed
                    Return String.Empty
                End If
            Catch
                Return String.Empty
            End Try
            xdocRequest = New XmlDocument
            Try
                xdocRequest.Load(sResponseFile)
            Catch
                Return String.Empty
            End Try
            Try
                xnode = Nothing
                ' The response root must be named Response; any other root yields Nothing and an
                ' empty result.
                xnode = xdocRequest.SelectSingleNode("Response")
            Catch ex As Exception
                Return String.Empty
            End Try
            If xnode Is Nothing Then
                Return String.Empty
            End If

            Try
                xatr = Nothing
                xatr = xnode.Attributes.GetNamedItem("file")
            Catch ex As Exception
                Return String.Empty
            End Try
            If xatr Is Nothing Then
                Return String.Empty
            End If

            ' The file attribute must equal the PDF path sent, so a response written for a
            ' different request is rejected.
            If xatr.Value <> sPDF Then
                Return String.Empty
            End If

            Try
                xatr = Nothing
                xatr = xnode.Attributes.GetNamedItem("response")
            Catch ex As Exception
                Return String.Empty
            End Try
            If xatr Is Nothing Then
                Return String.Empty
            End If
            ' Only the exact value "ok" counts as success; any other value, including "OK", goes
            ' to the error branch.
            If xatr.Value = "ok" Then
                Try
                    xatr = Nothing
                    xatr = xnode.Attributes.GetNamedItem("data")
                Catch ex As Exception
                    Return String.Empty
                End Try
                If xatr Is Nothing Then
                    Return String.Empty
                End If

                'Should now be the Word Document Path
                Return xatr.Value
            Else
                ' On failure the data attribute carries the helper's message; if it is absent the
                ' box shows only the fixed text.
                Dim sMessage As String = String.Empty
                Try
                    xatr = xnode.Attributes.GetNamedItem("data")
                    If Not xatr Is Nothing Then sMessage = xatr.Value
                Catch ex As Exception
                End Try
                MsgBox("An unexpected error occurred while trying to Convert this file:" & vbCrLf & vbCrLf & sMessage, MsgBoxStyle.Exclamation, "Cannot OCR this file")
                Return String.Empty
            End If
        Catch ex As Exception
        Finally
            ' Runs on every exit, including the many early Returns inside the Try.
            Mouse.OverrideCursor = oCurs
        End Try
        ' Reached only when an exception escapes to the outer Catch, which discards it.
        Return String.Empty
    End Function
#End Region

    ''' <summary>
    ''' Private holder pairing a display text and enabled state with the Grid, column and TextBlocks
    ''' that show it. The properties keep references to the caller's controls, not copies.
    ''' </summary>
    Private Class TopBarField
        Public Property Enabled As Boolean = False
        Public Property DisplayText As String = Nothing
        Public Property Grid As Grid = Nothing
        Public Property Column As ColumnDefinition = Nothing
        Public Property TextField As TextBlock = Nothing
        Public Property Label As TextBlock = Nothing
        Public Property OverrideLabel As String = Nothing
        Public Property GridTooltip As String = Nothing
        ''' <summary>
        ''' OverrideLabel defaults to an empty string and GridTooltip to "(Double click to modify)"
        ''' when omitted.
        ''' </summary>
        Public Sub New(ByVal Enabled As Boolean, ByVal DisplayText As String, ByRef Grid As Grid, ByRef Column As ColumnDefinition, ByRef TextField As TextBlock, ByRef Label As TextBlock, Optional ByVal OverrideLabel As String = "", Optional ByVal GridTooltip As String = "(Double click to modify)")
            Me.Enabled = Enabled
            Me.DisplayText = DisplayText
            Me.Grid = Grid
            Me.Column = Column
            Me.TextField = TextField
            Me.Label = Label
            Me.OverrideLabel = OverrideLabel
            Me.GridTooltip = GridTooltip
        End Sub
    End Class

    ''' <summary>
    ''' Returns the 32Bit folder beside the executing assembly, else the 32Bit folder under
    ''' EvlavelExePath. If neither exists, the cache stays unset and the search repeats on the next
    ''' read.
    ''' </summary>
    Public Shared ReadOnly Property S32BitPath As String
        Get
            'Convert PDF to Word
            If String.IsNullOrEmpty(ms32BitPath) = False Then Return ms32BitPath

            Dim sPath As String = String.Empty
            Try
                sPath = System.Reflection.Assembly.GetExecutingAssembly().Location
                If Not String.IsNullOrEmpty(sPath) Then
                    sPath = System.IO.Path.GetDirectoryName(sPath)
                    ' If the assembly folder itself is missing, sPath stays that folder, and the
                    ' next line clears it because it does not exist.
                    If Directory.Exists(sPath) Then sPath = System.IO.Path.Combine(sPath, "32Bit")
                    If Not Directory.Exists(sPath) Then sPath = String.Empty
                End If
                ' Falls back to the 32Bit folder under EvlavelExePath when there is none beside
                ' this assembly.
                If String.IsNullOrEmpty(sPath) Then
                    sPath = DBCode.moKHD.EvlavelExePath
                    If Directory.Exists(sPath) Then
                        sPath = System.IO.Path.Combine(sPath, "32Bit")
                        If Not Directory.Exists(sPath) Then sPath = String.Empty
                    End If
                End If
                ' Caching only an existing folder means a folder created later is still found by a
                ' later read.
                If Directory.Exists(sPath) Then ms32BitPath = sPath
            Catch
            End Try
            ' Any exception is swallowed, so callers get the cached value, which may be empty or
            ' Nothing.
            Return ms32BitPath
        End Get
    End Property

    Public Delegate Sub ChangeCopyProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub CloseCopyProgressEventHandler()
    Public Delegate Sub LogonAzureHandlerEventHandler()
    Public Delegate Sub ShowCopyProgressEventHandler()
    Public Delegate Sub ShowTemporaryMessageEventHandler(ByVal sTitle As String, ByVal sMessage As String, ByVal nSeconds As Integer)
    ''' <summary>
    ''' bQuit and bRemoved are ByRef so the handler can tell the caller to stop or that the document
    ''' was removed.
    ''' </summary>
    Public Delegate Sub VerifyBriefNotFoundEventHandler(ByVal oBDI As BriefDocInfo, ByRef bQuit As Boolean, ByRef bRemoved As Boolean)
    Public Delegate Sub VerifyBriefNotSuitableEventHandler(ByVal oBDI As BriefDocInfo, ByRef bQuit As Boolean, ByRef bRemoved As Boolean)
    Public Delegate Sub VerifyBriefProgressEventHandler(ByVal sSection As String, ByVal sDocument As String, ByVal nSection As Integer, ByVal nSections As Integer, ByVal nDocument As Integer, ByVal nDocuments As Integer)

    ''' <summary>
    ''' A default instance has Defined False, all dates at Date.MinValue and zero Period and Year.
    ''' </summary>
    Public Structure structureKPIParameters
        Public Defined As Boolean
        Public YearStart As Date
        Public PeriodStart As Date
        Public PeriodEnd As Date
        Public Period As Integer
        Public Year As Integer
        Public MonthToDate As Date
    End Structure

End Class

''' <summary>
''' Fields are marshalled as string pointers in declared order, so their order and types must match
''' the native layout.
''' </summary>
<Serializable()>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
Friend Class UNIVERSAL_NAME_INFO
    <MarshalAs(UnmanagedType.LPTStr)> Public UniversalName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public ConnectionName As String
    <MarshalAs(UnmanagedType.LPTStr)> Public RemainingPath As String
End Class

''' <summary>
''' Reads on/off switches from the application registry key, keeping each flag's first-read value in
''' a shared dictionary for the life of the process.
''' </summary>
Public Class LoggingFlags
    Private Shared LogFlags As New System.Collections.Generic.Dictionary(Of String, Boolean)
    ''' <summary>
    ''' A cached answer wins, so registry edits made elsewhere after the first read are not seen. A
    ''' missing value reads as "False". Only True, true, 1, Yes, yes, Y and y give True. For
    ''' example, "TRUE" or "yes " gives False, and that False is cached.
    ''' </summary>
    Private Shared Function GetFlag(ByVal sFlag As String) As Boolean
        If LogFlags.ContainsKey(sFlag) Then Return LogFlags(sFlag)
        Dim sValue As String = String.Empty
        sValue = RegCode.GetAppRegistryKey.GetValue(sFlag, "False")
        If sValue = "True" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "true" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "1" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "Yes" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "yes" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "Y" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        If sValue = "y" Then
            LogFlags.Add(sFlag, True)
            Return True
        End If
        ' Every other value, including empty, is cached as False.
        LogFlags.Add(sFlag, False)
        Return False
    End Function
    ''' <summary>
    ''' Updates the cache before writing, so GetFlag returns the new value even without re-reading
    ''' the registry.
    ''' </summary>
    Private Shared Sub SetFlag(ByVal sFlag As String, ByVal bValue As Boolean)
        Dim oreg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        If Not LogFlags.ContainsKey(sFlag) Then
            LogFlags.Add(sFlag, bValue)
        Else
            LogFlags(sFlag) = bValue
        End If
        ' Stored as the string "True" or "False", both of which GetFlag maps back correctly.
        oreg.SetValue(sFlag, bValue.ToString, Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Public Shared Property DiaryLogEnabled As Boolean
        Get
            Return GetFlag("DiaryLogEnabled")
        End Get
        Set(value As Boolean)
            SetFlag("DiaryLogEnabled", value)
        End Set
    End Property
    Public Shared Property NavigationLogEnabled As Boolean
        Get
            Return GetFlag("NavigationLogEnabled")
        End Get
        Set(value As Boolean)
            SetFlag("NavigationLogEnabled", value)
        End Set
    End Property
End Class
''' <summary>
''' Pairs a thread with the file path it works on.
''' </summary>
Public Class KHLaunchThread
    Public Property oThread As Thread = Nothing
    Public Property sFile As String = Nothing
End Class

''' <summary>
''' Fixed four-character action codes; NotInheritable with only constants.
''' </summary>
Public NotInheritable Class SystemActionCodes
    Public Const DraftBill As String = "DB01"
    Public Const ChequeRequest As String = "CH01"
    Public Const LodgementTransfer As String = "LT01"
End Class

''' <summary>
''' Exposes the shared Globals.UseAzureBlobStorage setting as instance properties, with inverted and
''' Visibility forms. It raises no change notification, so a bound view reads the setting when the
''' binding is evaluated.
''' </summary>
Public Class AzureSettings

    Public ReadOnly Property UseAzureBlobStorage As Boolean
        Get
            Return Globals.UseAzureBlobStorage
        End Get
    End Property
    Public ReadOnly Property ReverseUseAzureBlobStorage As Boolean
        Get
            Return Not Globals.UseAzureBlobStorage
        End Get
    End Property
    ''' <summary>
    ''' Collapsed rather than Hidden, so a hidden element takes up no layout space.
    ''' </summary>
    Public ReadOnly Property AzureBlobStorageVisibility As System.Windows.Visibility
        Get
            If Globals.UseAzureBlobStorage Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property ReverseAzureBlobStorageVisibility As System.Windows.Visibility
        Get
            If Globals.UseAzureBlobStorage Then
                Return System.Windows.Visibility.Collapsed
            Else
                Return System.Windows.Visibility.Visible
            End If
        End Get
    End Property

End Class
