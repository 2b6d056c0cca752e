' Runs a list of SQL update scripts against the configured database through SQLCMD, then rechecks
' each handler's supervisor flag. The caller passes an XML element whose File children describe
' the scripts. The OK click walks them in order: it resolves each script path, runs it, reads its
' temp log for error messages and adds one row per script to a result grid. Failures and
' cancellations set Failure and append a numbered line to Errors, which the caller reads after the
' dialog closes. When all scripts succeed the button becomes Finished, and a second click closes
' the dialog as accepted.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports KHNetworkSecurity
Imports System.Xml

Imports System.Windows.Media

Public Class UpdateScriptsDialog
    Inherits Window
    Implements IDialog
    ''' <summary>
    ''' Element whose File children list the scripts, each with path and seq attributes and optional
    ''' forhotfix, samversion, closedonly and promptafter attributes.
    ''' </summary>
    Private moUpdatePath As System.Xml.XmlElement
    Private msAssemblyPath As String
    Private mbFailure As Boolean = False
    ''' <summary>
    ''' Accumulated error lines, each prefixed with a four-digit code and separated from the
    ''' previous one by a blank line.
    ''' </summary>
    Private msErrors As String
    ''' <summary>
    ''' Set only after every script and the supervisor pass have completed, so the next OK click
    ''' closes the dialog instead of running the scripts again.
    ''' </summary>
    Private mbFinished As Boolean
    Private mbForHotfixOnly As Boolean

    Public ReadOnly Property Failure As Boolean
        Get
            Failure = mbFailure
        End Get
    End Property

    Public ReadOnly Property Errors As String
        Get
            Errors = msErrors
        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' While scripts run, both buttons are disabled, so a cancel request only resets
        ' dcLoad.FormClosed and leaves the dialog open.
        If (btnCancel.IsEnabled = False) Then
            dcLoad.FormClosed = False
        Else
            mbFailure = True
            ' The blank-line separator is added only when earlier errors exist, so the first entry
            ' has no leading gap.
            If (msErrors <> "") Then msErrors &= vbCrLf & vbCrLf
            msErrors &= "0099 - Operator cancelled"
            Me.Cancelled = True
            Me.Close()
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub New(ByVal oUpdatePath As XmlElement, ByVal sAssemblyPath As String, ByVal sErrors As String, bForHotfixOnly As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        moUpdatePath = oUpdatePath
        msAssemblyPath = sAssemblyPath
        mbForHotfixOnly = bForHotfixOnly

        Dim i As Integer = 0
        Try
            ' Strips the file name off an executable path, so "C:\App\RENTARA.exe" becomes
            ' "C:\App". A failure here is swallowed and leaves the path as it was given.
            i = msAssemblyPath.LastIndexOf(".exe", StringComparison.CurrentCultureIgnoreCase)
            If (i >= 0) Then
                i = msAssemblyPath.LastIndexOf("\")
                If (i >= 0) Then msAssemblyPath = msAssemblyPath.Substring(0, i)
            End If
        Catch
        End Try

        msErrors = sErrors
        ' Turns Nothing into an empty string so later comparisons with "" and appends with &=
        ' behave the same for a missing or empty starting value.
        If (String.IsNullOrEmpty(msErrors) = True) Then msErrors = ""

        tbServerName.Text = DBCode.moKHD.EvlavelServer()
        tbDatabase.Text = DBCode.moKHD.EvlavelDatabase()
        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        Dim oAtt As XmlAttribute
        ' A second click after a successful run only accepts and closes.
        If (mbFinished = True) Then
            Me.HandleAccepted()
            Exit Sub
        End If

        ' Both buttons stay disabled for the whole run, and HandleCancel checks
        ' btnCancel.IsEnabled to ignore cancels during that time.
        btnOk.IsEnabled = False
        btnCancel.IsEnabled = False

        ' The decrypted values are used only in the SQL-login branch below, where the first
        ' becomes the -U argument and the second the password environment variable.
        Dim sUser As String = Encryption.Decrypt(DBCode.moKHD.Evlavel)
        Dim sPass As String = Encryption.Decrypt(DBCode.moKHD.TDF)
        Dim iCount As Integer
        If (mbForHotfixOnly = True) Then
            ' In hotfix mode only File elements with forhotfix="1" count, so with four such files
            ' out of ten the progress bar runs from 0 to 4.
            iCount = moUpdatePath.SelectNodes("File[@forhotfix=""1""]").Count
        Else
            iCount = moUpdatePath.SelectNodes("File").Count
        End If
        pbScripts.Minimum = 0
        pbScripts.Maximum = iCount
        pbScripts.Value = 0
        Dim ix As Integer
        For ix = 0 To iCount - 1
            Dim oFileEl As XmlElement
            If (mbForHotfixOnly = True) Then
                ' The node list is queried again on each pass with the same filter, so index ix
                ' refers to the same element that was counted above.
                oFileEl = moUpdatePath.SelectNodes("File[@forhotfix=""1""]").Item(ix)
            Else
                oFileEl = moUpdatePath.SelectNodes("File").Item(ix)
            End If

            Dim sAltBuild As String = String.Empty, sUpdateScriptFile As String = String.Empty

            Try
                ' For "D:\x\Build_12\bin" this cuts after the folder following "\Build_", giving
                ' "D:\x\Build_12\Release\DorreRa". With no backslash at all Substring throws,
                ' and sAltBuild stays empty.
                sAltBuild = Path.Combine(msAssemblyPath.Substring(0, msAssemblyPath.IndexOf("\", msAssemblyPath.LastIndexOf("\Build_") + 1)), "Release\DorreRa")
            Catch
            End Try


            oAtt = oFileEl.Attributes.GetNamedItem("path")
            ' Paths are tried in order: beside the assembly, under the alternate build folder,
            ' under the fixed deployment folder, and finally the attribute value as given.
            If (NetworkSecurity.FileExists(msAssemblyPath & "\" & oAtt.Value)) Then
                sUpdateScriptFile = msAssemblyPath & "\" & oAtt.Value
            Else

                If (NetworkSecurity.FileExists(Path.Combine(sAltBuild, oAtt.Value))) Then
                    sUpdateScriptFile = Path.Combine(sAltBuild, oAtt.Value)
                Else
                    If NetworkSecurity.FileExists("C:\GitSC\Framework\Deployment\Release\FullRelease\" & oAtt.Value) Then
                        sUpdateScriptFile = "C:\GitSC\Framework\Deployment\Release\FullRelease\" & oAtt.Value
                    Else
                        sUpdateScriptFile = oAtt.Value
                    End If
                End If
            End If

            ' GetTempPath ends with a separator, so seq "7" gives a log file named "7.log"
            ' directly in the temp folder.
            Dim sLogFile As String = Path.GetTempPath()
            oAtt = oFileEl.Attributes.GetNamedItem("seq")
            sLogFile &= oAtt.Value & ".log"
            ' Deleting any earlier log keeps a previous run's output from being read as this
            ' script's result, and means a skipped script leaves no log and therefore no grid row.
            If (NetworkSecurity.FileExists(sLogFile)) Then
                NetworkSecurity.DeleteFileHard(sLogFile)
            End If

            oAtt = Nothing
            oAtt = oFileEl.Attributes.GetNamedItem("samversion")
            Dim iVersion As Integer = 0
            If (oAtt Is Nothing) Then
                iVersion = 0
            Else
                If (String.IsNullOrEmpty(oAtt.Value) = True) Then
                    iVersion = 0
                Else
                    ' A missing or empty samversion or closedonly attribute counts as 0, which
                    ' never causes a skip.
                    iVersion = CInt(oAtt.Value)
                End If
            End If

            oAtt = Nothing
            oAtt = oFileEl.Attributes.GetNamedItem("closedonly")
            Dim iClosedOnly As Integer = 0
            If (oAtt Is Nothing) Then
                iClosedOnly = 0
            Else
                If (String.IsNullOrEmpty(oAtt.Value) = True) Then
                    iClosedOnly = 0
                Else
                    iClosedOnly = CInt(oAtt.Value)
                End If
            End If

            Dim bDoIt As Boolean = True
            ' A script is skipped when samversion is 3 and Globals.IsSAM4 is set, or when
            ' closedonly is 1 and Globals.HasClosed is not set.
            If (iVersion = 3) Then
                If (Globals.IsSAM4 = True) Then
                    bDoIt = False
                End If
            End If

            If (iClosedOnly = 1) Then
                If (Globals.HasClosed = False) Then
                    bDoIt = False
                End If
            End If

            Dim oProc As Process = Nothing
            If (bDoIt = True) Then
                oProc = New Process()
                oProc.StartInfo.FileName = "SQLCMD"
                oProc.StartInfo.UseShellExecute = False
                oProc.StartInfo.RedirectStandardOutput = False
                ' When WindowsLogon is "1" no -U is passed, so SQLCMD uses the current Windows
                ' account. Otherwise the password goes through the SQLCMDPASSWORD environment
                ' variable instead of the command line.
                If (DBCode.moKHD.GetSAMValue("database", "WindowsLogon") = "1") Then
                    oProc.StartInfo.Arguments = "-S " & DBCode.moKHD.EvlavelServer() & " -d " & DBCode.moKHD.EvlavelDatabase() & " -i """ & sUpdateScriptFile & """ -o """ & sLogFile & """"
                Else
                    oProc.StartInfo.EnvironmentVariables("SQLCMDPASSWORD") = sPass
                    oProc.StartInfo.Arguments = "-S " & DBCode.moKHD.EvlavelServer() & " -d " & DBCode.moKHD.EvlavelDatabase() & " -U """ & sUser & """ -i """ & sUpdateScriptFile & """ -o """ & sLogFile & """"
                End If
                oProc.StartInfo.CreateNoWindow = True
                ' The script name is shown and FWDoEvents is called before launch so the display
                ' updates while the wait below runs.
                tbScript.Text = sUpdateScriptFile
                Globals.FWDoEvents()
                Try
                    If (oProc.Start = True) Then
                        WaitForProcessToExit.DoWaitForProcessToExit(oProc, Window.GetWindow(sender))
                    End If
                    Try
                        oProc.Close()
                    Catch
                    End Try
                    Try
                        oProc.Dispose()
                    Catch
                    End Try
                    oProc = Nothing
                Catch ex As Exception
                    Try
                        oProc.Close()
                    Catch
                    End Try
                    Try
                        oProc.Dispose()
                    Catch
                    End Try
                    oProc = Nothing
                    ' A launch failure, such as SQLCMD not being found, stops the loop with
                    ' Failure set but adds no line to Errors.
                    MsgBox("Could not launch upgrade scripts." & vbCrLf & vbCrLf & "Please ensure that the first time this software is run after an upgrade it is run on a machine with SQL Server installed on it.", MsgBoxStyle.Critical, "Cannot update database")
                    mbFailure = True
                    Exit For
                End Try
            End If

            If (NetworkSecurity.FileExists(sLogFile) = True) Then
                Dim sCheck As String = NetworkSecurity.FileReadAllText(sLogFile)
                ' Only output containing both "Msg " and ", Level " is treated as an error. A "Msg
                ' " without a level still gets a grid row, marked OK because mbFailure is still
                ' False at that point.
                If (sCheck.IndexOf("Msg ") > -1) Then
                    If (sCheck.IndexOf(", Level ") > -1) Then
                        'SQLCMD doesn't always report an error via errorlevel even for 20+ messages so check here too
                        Dim oWin3 As New ScriptOutputDialog
                        oWin3.sScriptName = sUpdateScriptFile
                        oWin3.sLogFile = sLogFile
                        oWin3.sOutput = sCheck
                        oWin3.bError = True
                        oWin3.sMessage = ResCode.GetResourceString("UpdateScriptError")
                        oWin3.sMessageDetails = ResCode.GetResourceString("UpdateScriptErrorDetail")
                        oWin3.bShowButtons = False
                        oWin3.ShowDialog()
                        oWin3 = Nothing
                        If (msErrors <> "") Then msErrors &= vbCrLf & vbCrLf
                        msErrors &= "0002 - Database Version is out of date"
                        mbFailure = True
                    End If

                    If (String.IsNullOrEmpty(sCheck) = False AndAlso String.IsNullOrEmpty(sCheck.Trim()) = False) Then
                        ' Whitespace-only output adds no row for this branch.
                        Me.AddScriptLogLineToGrid(sUpdateScriptFile, sLogFile, sCheck, mbFailure)
                    End If
                Else
                    Dim oAttr As XmlAttribute = Nothing
                    Try
                        oAttr = oFileEl.Attributes.GetNamedItem("promptafter")
                    Catch
                    End Try

                    ' When a promptafter attribute is present, a script with any output shows that
                    ' output together with the attribute text. Cancelling that prompt fails the
                    ' run with the same 0002 code.
                    If (oAttr Is Nothing = False) Then
                        If (String.IsNullOrEmpty(oAttr.Value) = False) Then
                            If (String.IsNullOrEmpty(sCheck) = False) Then
                                Dim oWin3 As New ScriptOutputDialog
                                oWin3.sScriptName = sUpdateScriptFile
                                oWin3.sLogFile = sLogFile
                                oWin3.sOutput = sCheck
                                oWin3.bError = False
                                oWin3.sMessage = ResCode.GetResourceString("UpdateScriptNote")
                                oWin3.sMessageDetails = oAttr.Value
                                oWin3.bShowButtons = True
                                oWin3.ShowDialog()
                                If (oWin3.bCancelled = True) Then
                                    oWin3 = Nothing
                                    If (msErrors <> "") Then msErrors &= vbCrLf & vbCrLf
                                    msErrors &= "0002 - Database Version is out of date"
                                    mbFailure = True
                                End If
                                oWin3 = Nothing
                            End If
                        End If
                    End If


                    ' The row is always added here, even after a cancelled prompt, and is shown as
                    ' OK because the false flag is passed directly.
                    Me.AddScriptLogLineToGrid(sUpdateScriptFile, sLogFile, sCheck, False)
                End If
            End If
            ' The first failing script ends the loop, so later scripts never run and the progress
            ' bar stays at the count reached so far.
            If (mbFailure = True) Then Exit For
            pbScripts.Value = ix + 1
        Next
        If (mbFailure = True) Then
            ' After a failure OK is hidden and Cancel is enabled again. Closing through Cancel
            ' then also appends the 0099 line.
            btnOk.Visibility = Visibility.Collapsed
            btnCancel.IsEnabled = True
            Exit Sub
        End If

        Dim oDR As DataRow, dt As DataTable = Nothing
        dt = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerActivations").Tables(0)
        ' Columns are made writable so the Supervisor values below can be overwritten in the
        ' loaded table.
        For Each dc As DataColumn In dt.Columns
            dc.ReadOnly = False
        Next
        For Each oDR In dt.Rows
            ' A null Supervisor value is set to "No" and the handler's privileges are removed,
            ' with errors in either step ignored.
            If IsDBNull(oDR.Item("Supervisor")) Then
                Try
                    oDR.Item("Supervisor") = "No"
                Catch
                End Try
                Try
                    DBCode.ExecuteNonQueryStayConnected("RemoveHandlerSupervisorPrivileges", oDR.Item("HandlerCode"))
                Catch
                End Try
            Else
                ' A stored value counts as Yes only when it equals the hash of "Yes" keyed by the
                ' handler code plus "Supervisor". Any other value is reset to No and privileges
                ' are removed, with errors passed on to the caller.
                If (oDR.Item("Supervisor") = Globals.HashString("Yes", oDR.Item("HandlerCode") + "Supervisor")) Then
                    oDR.Item("Supervisor") = "Yes"
                Else
                    oDR.Item("Supervisor") = "No"
                    DBCode.ExecuteNonQueryStayConnected("RemoveHandlerSupervisorPrivileges", oDR.Item("HandlerCode"))
                End If
            End If
        Next
        mbFinished = True
        btnOk.IsEnabled = True
        btnOk.Content = "Finished"
        btnCancel.Visibility = Visibility.Collapsed

        ' The 500 ms timer first minimizes the window and then restores it on the next tick, after
        ' which it stops itself.
        dtRepaint = New Forms.Timer
        dtRepaint.Interval = 500
        dtRepaint.Start()
    End Sub

    Private Sub AddScriptLogLineToGrid(ByVal sScriptPath As String, ByVal sScriptLog As String, ByVal sScriptLogData As String, bError As Boolean)
        ' The last row definition is the current empty row. It shrinks to Auto for this entry, and
        ' a fresh star-sized row is appended at the end, so the grid needs at least one row
        ' definition beforehand.
        gResult.RowDefinitions(gResult.RowDefinitions.Count - 1).Height = GridLength.Auto
        Dim oTB As New TextBlock()
        oTB.SetValue(Grid.RowProperty, gResult.RowDefinitions.Count - 1)
        ' Columns 1, 3 and 5 hold the status, the script path and the optional log button.
        oTB.SetValue(Grid.ColumnProperty, 1)
        If (bError = True) Then
            oTB.Text = "Error"
            oTB.FontWeight = FontWeights.Bold
            oTB.Foreground = Media.Brushes.Red
        Else
            oTB.Text = "OK"
        End If
        oTB.Margin = New Thickness(0, 5, 0, 5)
        gResult.Children.Add(oTB)

        oTB = New TextBlock()
        oTB.SetValue(Grid.RowProperty, gResult.RowDefinitions.Count - 1)
        oTB.SetValue(Grid.ColumnProperty, 3)
        oTB.Text = sScriptPath
        oTB.Margin = New Thickness(0, 5, 0, 5)
        gResult.Children.Add(oTB)

        ' The button appears only when the log had content and the log path is not blank. Its Tag
        ' carries the log path to ShowLogClick.
        If (String.IsNullOrEmpty(sScriptLogData) = False AndAlso sScriptLog.Trim() <> "") Then
            Dim oBTN As New Button()
            Dim oAT As New AccessText()
            oAT.Text = "Show Log"
            oBTN.Content = oAT
            oBTN.Tag = sScriptLog
            oBTN.SetValue(Grid.RowProperty, gResult.RowDefinitions.Count - 1)
            oBTN.SetValue(Grid.ColumnProperty, 5)
            oBTN.VerticalAlignment = System.Windows.VerticalAlignment.Center
            oBTN.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
            AddHandler oBTN.Click, AddressOf ShowLogClick
            gResult.Children.Add(oBTN)
        End If

        gResult.RowDefinitions.Add(New RowDefinition())
        gResult.RowDefinitions(gResult.RowDefinitions.Count - 1).Height = New GridLength(1, GridUnitType.Star)
    End Sub

    Private Sub ShowLogClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oBTN As Button = Nothing
        Try
            oBTN = TryCast(sender, Button)
        Catch
        End Try
        If (oBTN IsNot Nothing) Then
            Dim sLogFile As String = ""
            Try
                sLogFile = TryCast(oBTN.Tag, String)
            Catch
            End Try
            ' Opens the log in Notepad. Any launch failure is ignored and the process object is
            ' disposed right away without waiting.
            If (String.IsNullOrEmpty(sLogFile) = False) Then
                Dim oProc As New Process()
                oProc.StartInfo.FileName = "Notepad"
                oProc.StartInfo.UseShellExecute = False
                oProc.StartInfo.RedirectStandardOutput = False
                oProc.StartInfo.Arguments = sLogFile
                Try
                    oProc.Start()
                Catch
                End Try
                oProc.Dispose()
            End If
        End If
    End Sub

    Private WithEvents dtRepaint As Forms.Timer
    Private Sub dtRepaint_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtRepaint.Tick
        ' Each tick flips between minimized and normal, so a full cycle takes two ticks, about one
        ' second. The timer is released once the window is back to normal.
        If Window.GetWindow(Me).WindowState <> WindowState.Minimized Then
            Window.GetWindow(Me).WindowState = WindowState.Minimized
        Else
            Window.GetWindow(Me).WindowState = WindowState.Normal
            dtRepaint.Stop()
            dtRepaint.Enabled = False
            dtRepaint = Nothing
            Exit Sub
        End If
    End Sub
End Class
