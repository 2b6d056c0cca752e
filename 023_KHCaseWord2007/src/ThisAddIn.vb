Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Win32
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents VstoSmartTags As Global.Microsoft.Office.Tools.SmartTagCollection

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Friend WithEvents Application As Global.Microsoft.Office.Interop.Word.Application

    ''' <summary>
    ''' Object holding document to connect to Case
    ''' </summary>
    Private moCaseDoc As KHCaseDocs.CaseDoc

    ''' <summary>
    ''' Factory is stored here, before Initialize runs, because InitializeControls reads
    ''' Globals.Factory to build the task pane and smart tag collections.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Word.ApplicationFactory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    ''' <summary>
    ''' Order matters: Application and Globals.ThisAddIn are set first, and InitializeControls
    ''' creates the collections that BeginInitialization later calls BeginInit on.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Word.Application)(GetType(Global.Microsoft.Office.Interop.Word.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which ThisAddIn_Startup handles.
        Me.OnStartup()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub InitializeDataBindings()
        ' BindToData runs between BeginInit and EndInit. EndInitialization closes the three in the
        ' reverse of the order they were opened.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeCachedData()
        ' Without a data host there is no cache, and nothing is filled.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    ''' <summary>
    ''' The collections are disposed in the reverse of their creation order, before the base
    ''' shutdown runs.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        CType(Me.VstoSmartTags, Global.System.IDisposable).Dispose()
        CType(Me.CustomTaskPanes, Global.System.IDisposable).Dispose()
        MyBase.OnShutdown()
    End Sub


    Public Sub About()

        ' Every command in this class does nothing when the database is not compatible.
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub
        End If

        Dim f As New KHCaseDocs.fAbout(Globals.ThisAddIn.Application, My.Application.Info.ProductName, _
                    My.Application.Info.Version.ToString)
        f.ShowDialog()
        f = Nothing

    End Sub

    ''' <summary>
    ''' Passes False to DocumentVersionInfo. InsertTrackRefAndVersion is the same except that it
    ''' passes True.
    ''' </summary>
    Public Sub InsertTrackRef()

        '***************************
        '*** Not an active method.
        '***************************

        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub
        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            ' bNothing starts as True, so an exception while reading moCaseDoc leaves it True and
            ' the method returns without touching moCaseDoc.
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in DocumentVersionInfo, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub

            If bNothing Then
                Exit Sub
            End If


            moCaseDoc.DocumentVersionInfo(False)
            moCaseDoc.UpdateDocFields()

    End Sub
    Public Sub InsertTrackRefAndVersion()

        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub
        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in DocumentVersionInfo, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub


            If bNothing Then
                Exit Sub
            End If


            ' True here is the only difference from InsertTrackRef.
            moCaseDoc.DocumentVersionInfo(True)
            moCaseDoc.UpdateDocFields()

    End Sub

    Public Sub UpdateDocFields()
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub
        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in DocumentVersionInfo, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub

            If bNothing Then
                Exit Sub
            End If

            moCaseDoc.UpdateDocFields()

    End Sub
    Public Sub ShowDocInfo()
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub
        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in DocumentVersionInfo, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub

            If bNothing Then
                Exit Sub
            End If
            moCaseDoc.ShowDocInfo()

    End Sub

    ''' <summary>
    ''' Returns 0 on success, -1 when there is no CaseDoc, and otherwise the nonzero code from
    ''' CaseDoc.SaveToCase. Exit Function on an incompatible database also returns the Integer
    ''' default 0.
    ''' </summary>
    Public Function SaveToCase() As Integer
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Function

        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in SaveToCase, then an error message will be presented.
        End Try

        If bNothing Then Return -1

            If bNothing Then
                Return -1
            End If


            Dim iReturn As Integer = moCaseDoc.SaveToCase()

            If iReturn <> 0 Then
                ' 2007 10 17 - not documented, but SaveToCase may throw a VersionMetadataException
                ' when trying to save to library versions - if latest version of the XML is not newer 
                ' than a library version 
                ' 2008 02 12 - turn off this notifcation, as of 2008 11 when doing "Save Version As,
                ' which also calls docinfosave. Setting disabled.
                If iReturn <> -3999 Then

                    Dim sMsg As String = "Error saving document to Case. Save To Result: " & iReturn.ToString

                    ' The extra error text is cleared after it is shown, so it is not added to the
                    ' message for a later failure.
                    If moCaseDoc.sKHDErrorString <> "" Then
                        sMsg &= vbCrLf & vbCrLf & moCaseDoc.sKHDErrorString
                        moCaseDoc.sKHDErrorString = ""
                    End If

                    MsgBox(sMsg, MsgBoxStyle.OkOnly)
                End If
                Return iReturn
            Else
                Return 0
            End If

    End Function

    Public Sub FindInCase()
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub

        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in FindInCase, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub

            If bNothing Then
                Exit Sub
            End If


            Dim iretcode As KHCaseDocs.CaseDoc.FindInCaseReturnCodes
            iretcode = moCaseDoc.FindInCase()
            ' iRetNoError shows nothing. Codes not listed here are shown by their enum name, or by
            ' their number if the value is not defined in the enum.
            Select Case iretcode
                Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.iRetNotFound
                    MsgBox("This document does not appear to exist in Case. You can try to find this document by Searching in Case", vbInformation, "Cannot find document")
                Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.iRetCloudNotSupported
                    MsgBox("This application does not support Find in Case", vbInformation, "Cannot find document")
                Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.iRetNoError
                    ' Do nothing when there is no error.
                Case Else
                    MsgBox("Error: " & iretcode.ToString, vbInformation, "Cannot find document")

            End Select

    End Sub

    Public Sub SaveAsVersion()

        Dim iReturn As Integer
        If KHCaseDocs.CaseDoc.IsDBCompatible = False Then
            Exit Sub

        End If
        Dim bNothing As Boolean = True
        'Since this macro unloads the main form, the value of moCaseDoc is "Nothing" after running this.
        'In stead of checking for "Not moCaseDoc Is Nothing", check the length of sDocumentID, or something else.
        ' Also wrap this section in a Try..Catch, since just checking if something is nothing will fail
        ' if an error occurs.
        Try
            bNothing = moCaseDoc Is Nothing
        Catch ex As Exception
            ' 2009 11 03 don't do anything here. If error happens in SaveToCase, then an error message will be presented.
        End Try

        If bNothing Then Exit Sub

            If bNothing Then
                Exit Sub
            End If


            ' Any nonzero result is shown. Unlike SaveToCase there is no -3999 exception and no
            ' extra error text.
            iReturn = moCaseDoc.SaveAsVersion()

            If iReturn <> 0 Then
                MsgBox("Error saving document to Case. Save To Result: " & iReturn.ToString, MsgBoxStyle.OkOnly)
            End If

    End Sub


    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' The log in the temp folder is removed at each startup. A failed delete, such as when the
        ' file is locked, is ignored so the add-in still loads.
        If File.Exists(System.IO.Path.GetTempPath & "KHCaseWordLog.txt") Then
            Try
                File.Delete(System.IO.Path.GetTempPath & "KHCaseWordLog.txt")
            Catch
                ' Do nothing, ignore.
            End Try
        End If
        ' Runs before CaseDoc is constructed, so the add-in folder is already on the process PATH
        ' at that point.
        SetAddinLocation()


        ' Each step has its own Try, so a failure is shown in a message box and the add-in still
        ' finishes loading.
        Try

            moCaseDoc = New KHCaseDocs.CaseDoc


        Catch ex As Exception
            MsgBox(ex.ToString & " - " & ex.Message)
        End Try
        Try

            ' Hands the host Word Application to the CaseDoc.
            moCaseDoc.moWordApp = Me.Application

        Catch ex As Exception
            MsgBox(ex.ToString & " - " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Each step is wrapped separately, so a failure in one does not skip the rest. Pending
    ''' messages are processed before and after the CaseDoc reference is dropped and a collection is
    ''' forced.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Try

            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try
        Try

            moCaseDoc = Nothing
        Catch
        End Try
        Try

            GC.Collect()
        Catch
        End Try
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try

    End Sub

    ' Adds the folder of this add-in to the PATH of the process.
    ' If no folder can be determined, it looks in the registry for installations of this add-in and adds their folders.
    Public Sub SetAddinLocation()
        Dim iLastSlashLoc As Integer
        Dim rkAdnGHK As RegistryKey
        Dim rkAdn As RegistryKey
        Dim uriVstoLoc As System.Uri
        Dim oMft As Object
        Dim sAdn As String
        Dim sVer As String = ""
        Dim sAsmName As String = ""
        Dim sMft As String
        Dim sAdns As String()

        Try
            sAsmName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            If String.IsNullOrEmpty(sAsmName) Then sAsmName = ""
            If sAsmName.IndexOf(",") >= 0 Then
                sAsmName = sAsmName.Substring(0, sAsmName.IndexOf(","))
            End If

            uriVstoLoc = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sVer = uriVstoLoc.LocalPath
            iLastSlashLoc = sVer.LastIndexOf("\")
            If iLastSlashLoc >= 0 Then
                sVer = sVer.Substring(0, iLastSlashLoc)
            End If
        Catch ex As Exception
        End Try
        ' Fallbacks, in order: the current directory, then the 32-bit system folder.
        If sVer = "" Then
            Try
                sVer = System.IO.Directory.GetCurrentDirectory
            Catch ex As Exception
            End Try
        End If
        If sVer = "" Then
            Try
                sVer = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SystemX86)
            Catch ex As Exception
                sVer = ""
            End Try
        End If

        ' Any nonempty folder ends the method here. The registry search below runs only when all
        ' three lookups came back empty, so sVer is empty there and the AddPathToEnvPath(sVer)
        ' calls below add nothing.
        If sVer <> "" Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If

        rkAdnGHK = Nothing
        Try
            ' Opens HKCU\Software\Microsoft\Office\Word\Addins one level at a time, reusing the
            ' same variable. Any missing or unreadable level stops the search.
            rkAdnGHK = Registry.CurrentUser.OpenSubKey( _
                                               "Software", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sVer)
            Exit Sub
        End Try

        ' Find all "Add-ins" entries in registry, look for the product name.
        ' If found, determine the path, and add that path to the PATH of the process.
        If rkAdnGHK Is Nothing Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If
        Try
            rkAdnGHK = rkAdnGHK.OpenSubKey("Microsoft", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sVer)
            Exit Sub
        End Try
        If rkAdnGHK Is Nothing Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If
        Try
            rkAdnGHK = rkAdnGHK.OpenSubKey("Office", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sVer)
            Exit Sub
        End Try
        If rkAdnGHK Is Nothing Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If
        Try
            rkAdnGHK = rkAdnGHK.OpenSubKey("Word", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sVer)
            Exit Sub
        End Try
        If rkAdnGHK Is Nothing Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If
        Try
            rkAdnGHK = rkAdnGHK.OpenSubKey("Addins", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(sVer)
            Exit Sub
        End Try
        If rkAdnGHK Is Nothing Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If

        If rkAdnGHK.GetSubKeyNames.Length = 0 Then
            AddPathToEnvPath(sVer)
            Exit Sub
        End If

        ' Each add-in key is checked for a "manifest" value. Keys that cannot be opened or have no
        ' manifest are skipped.
        sAdns = rkAdnGHK.GetSubKeyNames
        For Each sAdn In sAdns
            rkAdn = Nothing
            Try

                rkAdn = rkAdnGHK.OpenSubKey(sAdn, RegistryKeyPermissionCheck.ReadSubTree)

            Catch ex As Exception
            End Try
            If rkAdn Is Nothing Then Continue For


            oMft = Nothing
            Try
                oMft = rkAdn.GetValue("manifest")
            Catch ex As Exception
                ' Cannot read manifest
            End Try
            If oMft Is Nothing Then Continue For


            sMft = ""
            Try
                sMft = oMft.ToString
            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(sMft) Then
                sMft = ""
            End If

            ' Matches "<assembly name>.vsto" anywhere in the value, ignoring case. With an empty
            ' assembly name, any manifest that contains ".vsto" matches.
            If sMft.IndexOf(sAsmName & ".vsto", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then

                If sMft.IndexOf("file:///", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then

                    sMft = sMft.Substring(8).Replace("/", "\")
                End If
                sMft = sMft.Substring(0, sMft.LastIndexOf("\"))
                AddPathToEnvPath(sMft)
            Else
                sMft = ""
            End If

        Next
        AddPathToEnvPath(sVer)
    End Sub
    ''' <summary>
    ''' Builds the new value from the current process PATH, and writes it to the process only.
    ''' Each call therefore appends this one folder to the process PATH
    ''' when it is not already listed. An empty folder is ignored, and any exception is swallowed.
    ''' </summary>
    Private Sub AddPathToEnvPath(ByVal sPath As String)
        Try
            If sPath <> "" Then
                Dim sPath1 As String = Environment.GetEnvironmentVariable("PATH", System.EnvironmentVariableTarget.Process)
                ' In VB a Nothing PATH concatenates as empty, giving ";". The trailing semicolon
                ' also lets the last entry match below.
                sPath1 &= ";"
                ' A case-insensitive match on "folder;" means a folder already listed is not added
                ' again. For example, with a process PATH of "C:\A;C:\B" and folder "C:\B", the
                ' text "c:\a;c:\b;" already contains "c:\b;" and nothing is written.
                If sPath1.ToLower.IndexOf((sPath & ";").ToLower) < 0 Then
                    sPath1 &= sPath
                    Environment.SetEnvironmentVariable("PATH", sPath1, System.EnvironmentVariableTarget.Process)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
