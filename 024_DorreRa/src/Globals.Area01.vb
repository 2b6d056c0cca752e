Imports System.IO
Imports KHNetworkSecurity

''' <summary>
''' Members of Globals that the shell, ribbon, navigation and search pages (area 01) call and no
''' file holds: LogNavigation (BottomMenu, CenterPage, RibbonBar, SideMenuClientCase,
''' CaseSearchMyViewPage, WaitForProcessToExit and others), InIDE
''' (LoadScreen and others), HideLinkToWindowsLogin and ApplyPasswordPolicy (LogonPage,
''' DatabaseWindow), gLicensedName (Activation), GetEmbeddedResourceBytes (CaseSearchMyViewPage,
''' MaintainCustomViews, ConflictSearch), RunReport (RibbonBarHome, SideMenuTimeCosting, TransactionDetailSAM4).
''' </summary>
Partial Public Class Globals

    ''' <summary>
    ''' Set at logon from the system settings HideLinkWindowsLogin and ApplyPasswordPolicy.
    ''' </summary>
    Public Shared HideLinkToWindowsLogin As Boolean
    Public Shared ApplyPasswordPolicy As Boolean

    Private Shared msNavigationLogFile As String
    Private Shared mlLastNavigationLog As Long

    ''' <summary>
    ''' Writes a step of the navigation to the navigation log when the NavigationLogEnabled flag
    ''' is on, in the same form as the diary log: one file a run under NavigationLog in the
    ''' program's data folder, each entry with the time since the one before. A folder that cannot
    ''' be used turns the log off until the program restarts.
    ''' </summary>
    Public Shared Sub LogNavigation(sMethod As String, sText As String, Optional ex As Exception = Nothing)
        If LoggingFlags.NavigationLogEnabled = False Then Exit Sub
        If msNavigationLogFile = "*cannotlog*" Then Exit Sub
        Try
            If String.IsNullOrEmpty(msNavigationLogFile) Then
                Dim sFolder As String = Path.Combine(EvlavelAppPath, "NavigationLog")
                If NetworkSecurity.DirectoryExists(sFolder) = False Then NetworkSecurity.DirectoryCreate(sFolder)
                msNavigationLogFile = Path.Combine(sFolder, String.Concat("NavigationLog", DateTime.Now.Ticks.ToString, ".log"))
                NetworkSecurity.FileWriteAllText(msNavigationLogFile, "Navigation Logging Started: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                mlLastNavigationLog = DateTime.Now.Ticks
            End If

            Dim lNow As Long = DateTime.Now.Ticks
            Dim sLogText As String = vbCrLf & vbCrLf & "Duration: " & TimeSpan.FromTicks(lNow - mlLastNavigationLog).TotalMilliseconds.ToString & " milliseconds" & vbCrLf
            sLogText &= "          " & sMethod & ": " & sText
            If ex IsNot Nothing Then sLogText &= vbCrLf & "          - error: " & ex.ToString & " - " & ex.Message
            NetworkSecurity.FileAppendAllText(msNavigationLogFile, sLogText)
            mlLastNavigationLog = lNow
        Catch
            msNavigationLogFile = "*cannotlog*"
        End Try
    End Sub

    ''' <summary>
    ''' Runs the report titled sReportName, one of the reports the user may run (system, billing,
    ''' user and partner reports, as the report module lists them), in the report module's
    ''' parameter window: sParameters ("name;value;name;value") fills its values, bAutoRun runs it
    ''' at once, bCanViewAll lets the user pick other fee earners. A title the list lacks is
    ''' reported to the user.
    ''' </summary>
    Public Shared Sub RunReport(oOwner As Window, sReportName As String, sParameters As String, bAutoRun As Boolean, bCanViewAll As Boolean)
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@report_type", "'S','B','U','P'"),
                                                 New OleDb.OleDbParameter("@UserCode", CurrentUser.msCurrentHandler),
                                                 New OleDb.OleDbParameter("@Supervisor", "No")}
        Dim nReportID As Integer = 0
        Dim oReports As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction("ky_NETReports_load_tree", oParams)
        If oReports IsNot Nothing Then
            For Each oRow As DataRow In oReports.Rows
                If nReportID = 0 AndAlso Convert.ToInt32(oRow("rid")) <> 0 AndAlso
                    oRow.ItemArray.Any(Function(oValue) String.Equals(Convert.ToString(oValue).Trim, sReportName, StringComparison.OrdinalIgnoreCase)) Then
                    nReportID = Convert.ToInt32(oRow("rid"))
                End If
            Next
        End If

        If nReportID = 0 Then
            Dim asButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            ShowMessage(oOwner, ResCode.GetResourceString("ReportNotFound", sReportName), sReportName, MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
            Exit Sub
        End If

        Dim oReport As New obdanor.DynamicParameter(nReportID, Nothing, Nothing, Nothing, sParameters, If(bAutoRun, "Y", ""), "", bCanViewAll)
        oReport.Owner = oOwner
        oReport.Show()
    End Sub

    ''' <summary>
    ''' True while the program runs under a debugger.
    ''' </summary>
    Public Shared ReadOnly Property InIDE As Boolean
        Get
            Return Debugger.IsAttached
        End Get
    End Property

    ''' <summary>
    ''' The name the licence is registered to (the RegisteredName of the licence information), or
    ''' an empty string when there is none.
    ''' </summary>
    Public Shared ReadOnly Property gLicensedName As String
        Get
            Try
                Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("FetchLicenseInformation")
                If DBCode.HasDataSetTables(oDS) AndAlso DBCode.HasTableRows(oDS.Tables(0)) AndAlso oDS.Tables(0).Columns.Contains("RegisteredName") Then
                    Return oDS.Tables(0).Rows(0)("RegisteredName").ToString
                End If
            Catch
            End Try
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' The bytes of the file sName embedded in the program, or Nothing when it holds none by that
    ''' name.
    ''' </summary>
    Public Shared Function GetEmbeddedResourceBytes(sName As String) As Byte()
        Dim oAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        For Each sResource As String In oAssembly.GetManifestResourceNames()
            If sResource = sName OrElse sResource.EndsWith("." & sName) Then
                Using oStream As Stream = oAssembly.GetManifestResourceStream(sResource), oMemory As New MemoryStream()
                    oStream.CopyTo(oMemory)
                    Return oMemory.ToArray()
                End Using
            End If
        Next
        Return Nothing
    End Function

End Class
