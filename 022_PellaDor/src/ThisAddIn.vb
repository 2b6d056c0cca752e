Imports SelvaFenDocs

<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents Application As Global.Microsoft.Office.Interop.PowerPoint.Application

	''' <summary>
	''' Object holding document to connect to Case
	''' </summary>
    Private moCaseDoc As CaseDoc

#Region " Add-in infrastructure "

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Factory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' Factory must be set here, because InitializeControls uses Globals.Factory to create the
        ' task pane collection.
        Globals.Factory = factory
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Application and Globals.ThisAddIn are set before the controls and data steps, which may
        ' read them.
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.PowerPoint.Application)(GetType(Global.Microsoft.Office.Interop.PowerPoint.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no data host there is no cached data to restore.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' These caching helpers assume DataHost is set. If it is Nothing they throw
        ' NullReferenceException.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        ' BeginInit runs outer first, then on the panes. EndInitialization closes them in reverse
        ' order.
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        ' The collection must exist before BeginInitialization calls its BeginInit.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' Task panes are disposed before the base shutdown runs.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

#End Region ' Add-in infrastructure

#Region " Ribbon routines "

	''' <summary>
	''' Displays an About box with information on this application
	''' </summary>
    Public Sub About()
        If Not CaseDoc.IsDBCompatible Then Exit Sub

        ' Product name and version come from the assembly info of this add-in.
        Dim oFrm As New SelvaFenDocs.fAbout(Me.Application, My.Application.Info.ProductName, My.Application.Info.Version.ToString)
        oFrm.ShowDialog()
        oFrm = Nothing
    End Sub

	''' <summary>
	''' Saves the document as a new version of the same document in Case. If the original document was not saved in Case yet, a new document container will be created with the document as it's content
	''' </summary>
	''' <remarks>This makes the 1st revision of the document in Case.</remarks>
    Public Sub SaveToCase()
        ' Every ribbon routine first checks database compatibility. It then exits silently when no
        ' CaseDoc was created at startup.
        If Not CaseDoc.IsDBCompatible Then Exit Sub

        Dim bErr = True
        Try
            bErr = moCaseDoc Is Nothing
        Catch ex As Exception
        End Try
        If bErr Then Exit Sub

        If bErr Then Exit Sub
        Dim nRet = moCaseDoc.SaveToCase()
        ' A non-zero result means failure, and the raw code is shown to the user.
        If nRet <> 0 Then
            MsgBox("Error saving document to Case. Save To Result: " + nRet.ToString)
        End If
    End Sub

	''' <summary>
	''' Finds the document in Case if it is already saved in Case. 
	''' </summary>
	''' <remarks>If the document has not been saved to Case, then a message is displayed to the user that the document could not be located
	'''</remarks>
    Public Sub FindInCase()
        If Not CaseDoc.IsDBCompatible Then Exit Sub

        Dim bErr = True
        Try
            bErr = moCaseDoc Is Nothing
        Catch ex As Exception
        End Try
        If bErr Then Exit Sub

        If bErr Then Exit Sub
        Dim nRet As CaseDoc.FindInCaseReturnCodes = moCaseDoc.FindInCase
        Select Case nRet
            Case CaseDoc.FindInCaseReturnCodes.DocNotInCase
                MsgBox("This document does not appear to exist in Case. You can try to find this document by Searching in Case", MsgBoxStyle.Information, "Cannot find document")
            Case CaseDoc.FindInCaseReturnCodes.NoBookmarkSupport
                MsgBox("This application does not support Find in Case", MsgBoxStyle.Information, "Cannot find document")
            ' On success nothing is shown. Unlisted codes are shown by their enum name.
            Case CaseDoc.FindInCaseReturnCodes.Success
            Case Else
                MsgBox("Error: " + nRet.ToString, MsgBoxStyle.Information, "Cannot find document")
        End Select
    End Sub

	''' <summary>
	''' Saves the current document to Case as a later version in the same document container
	''' </summary>
	''' <remarks>If the document was not saved to Case yet, then a new document container is created with the current document as it's contents</remarks>
    Public Sub SaveAsVersion()
        If Not CaseDoc.IsDBCompatible Then Exit Sub

        Dim bErr = True
        Try
            bErr = moCaseDoc Is Nothing
        Catch ex As Exception
        End Try
        If bErr Then Exit Sub

        If bErr Then Exit Sub
        Dim nRet = moCaseDoc.SaveAsVersion()
        If nRet <> 0 Then
            MsgBox("Error saving document to Case. Save To Result: " + nRet.ToString)
        End If
    End Sub


#End Region ' Ribbon Routines

#Region " Shutdown and Startup"

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' The search path is set before CaseDoc is built and before any ribbon routine runs.
        SetAddinLocation()
        Try
            moCaseDoc = New CaseDoc
        Catch ex As Exception
            MsgBox(ex.ToString + " - " + ex.Message)
        End Try
        ' If construction failed, moCaseDoc is Nothing. The ribbon routines then exit without a
        ' message.
        Try
            moCaseDoc.moPowerPointApp = Me.Application
        Catch ex As Exception
            MsgBox(ex.ToString + " - " + ex.Message)
        End Try
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
        ' Clearing the field lets CaseDoc be collected by the GC.Collect below, if nothing else
        ' holds it. The DoEvents calls on either side let pending window messages run.
        Try
            'release my Case Document
            moCaseDoc = Nothing
        Catch ex As Exception
        End Try
        Try
            'release everything
            System.GC.Collect()
        Catch ex As Exception
        End Try
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

	''' <summary>
	''' Adds the location this add-in is running from to the environment path statement so that VBA and executables can find the dlls
	''' </summary>
	''' <remarks>Called from ThisAddIn members</remarks>
    Public Sub SetAddinLocation()
        Dim sPath = ""

        Dim sAddIn = ""
        Try
            sAddIn = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            If String.IsNullOrEmpty(sAddIn) Then sAddIn = ""
            If sAddIn.IndexOf(",") >= 0 Then
                sAddIn = sAddIn.Substring(0, sAddIn.IndexOf(","))
            End If
            Dim oAssembly = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sPath = oAssembly.LocalPath
            Dim nAt = sPath.LastIndexOf("\")
            If nAt >= 0 Then
                sPath = sPath.Substring(0, nAt)
            End If
        Catch ex As Exception
        End Try

        ' The fallbacks run in order, install folder, then current directory, then the 32-bit
        ' system folder. The first non-empty one is used and the registry search is skipped.
        If sPath = "" Then
            Try
                sPath = System.IO.Directory.GetCurrentDirectory
            Catch ex As Exception
            End Try
        End If
        If sPath = "" Then
            Try
                sPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SystemX86)
            Catch ex As Exception
                sPath = ""
            End Try
        End If

        If sPath <> "" Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        'Try looking in the registry for the manifest file location, parse out the file path, and add that to the path
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' This walks HKCU\Software\Microsoft\Office\PowerPoint\Addins read-only. A missing key
            ' gives Nothing and ends the search.
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sPath)
            Exit Sub
        End Try
        If reg Is Nothing Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        Try
            reg = reg.OpenSubKey("Microsoft", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sPath)
            Exit Sub
        End Try
        If reg Is Nothing Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        Try
            reg = reg.OpenSubKey("Office", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sPath)
            Exit Sub
        End Try
        If reg Is Nothing Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        Try
            reg = reg.OpenSubKey("PowerPoint", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sPath)
            Exit Sub
        End Try
        If reg Is Nothing Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        Try
            reg = reg.OpenSubKey("Addins", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sPath)
            Exit Sub
        End Try
        If reg Is Nothing Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        ' With no add-ins registered there is no manifest to read.
        If reg.GetSubKeyNames.Length = 0 Then
            AddPathToEnvPath(sPath)
            Exit Sub
        End If

        Dim reg2 As Microsoft.Win32.RegistryKey
        For Each sAddInName As String In reg.GetSubKeyNames
            reg2 = Nothing
            Try
                reg2 = reg.OpenSubKey(sAddInName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
            End Try
            If reg2 IsNot Nothing Then
                Dim regVal As Object = Nothing
                Try
                    regVal = reg2.GetValue("manifest")
                Catch ex As Exception
                End Try
                If regVal IsNot Nothing Then
                    Dim sVal = ""
                    Try
                        sVal = regVal.ToString
                    Catch ex As Exception
                    End Try
                    If String.IsNullOrEmpty(sVal) Then sVal = ""
                    ' This matches any add-in whose manifest value holds this assembly's name plus
                    ' ".vsto", ignoring case. With several matches, each matching folder is
                    ' added to the process PATH in turn.
                    If sVal.IndexOf(sAddIn + ".vsto", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                        'This is my add-in
                        If sVal.IndexOf("file:///", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            sVal = sVal.Substring(8).Replace("/", "\")
                        End If
                        ' This keeps the folder only, so "C:\Apps\X\Foo.vsto" becomes "C:\Apps\X".
                        sVal = sVal.Substring(0, sVal.LastIndexOf("\"))
                        AddPathToEnvPath(sVal)
                    Else
                        sVal = ""
                    End If
                End If
            End If
        Next

        AddPathToEnvPath(sPath)
    End Sub

	''' <summary>
	''' Adds a specific path to the environment path statement
	''' </summary>
	''' <param name="sPath">Full path of directory to add to environment path</param>
	''' <remarks>Called from SetAddinLocation</remarks>
    Private Sub AddPathToEnvPath(ByVal sPath As String)
        Try
            If sPath = "" Then Exit Sub
            Dim sEnvPaths As String = System.Environment.GetEnvironmentVariable("PATH", System.EnvironmentVariableTarget.Process)
            ' With no process PATH the result is just ";", so the new value becomes ";" plus the
            ' folder. The trailing ";" also lets the check below match the last entry.
            sEnvPaths = sEnvPaths & ";"
            ' Each call starts from the current process PATH, so folders added by earlier calls
            ' are kept. Only this process sees the change. For example, process PATH "C:\A;C:\B"
            ' and folder "D:\X" give
            ' "C:\A;C:\B;D:\X".
            If sEnvPaths.ToLower.IndexOf((sPath + ";").ToLower) >= 0 Then Exit Sub
            sEnvPaths = sEnvPaths & sPath
            System.Environment.SetEnvironmentVariable("PATH", sEnvPaths, EnvironmentVariableTarget.Process)
        Catch ex As Exception
        End Try
    End Sub

#End Region ' Shutdown and Startup

End Class
