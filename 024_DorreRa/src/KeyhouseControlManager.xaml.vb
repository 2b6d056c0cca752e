' Shows a grid of control items whose friendly name, configurable flag and disable mode can be
' edited, plus a context menu that adds control groups, sets a form friendly name and writes SQL
' scripts. Cell edits are debounced: the first change records the row handle and row object and
' starts a 200 ms WinForms timer, and the tick handler applies a rule to that row and saves it.
' The mbOverridingValues flag keeps the handler's own value resets from starting another timer.
' Column editing, shared groups and script generation are enabled only on one particular server
' and database, and AfterLoad reloads the grid after a group is added.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity
Imports KHSkins

Public Class KeyhouseControlManagerDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Shared across all dialog instances and filled on the first read of DisableModes. The empty
    ''' entry is the value the tick handler writes when it clears a mode.
    ''' </summary>
    Private Shared mDisableModes As List(Of String)
    ReadOnly Property DisableModes As List(Of String)
        Get
            If mDisableModes Is Nothing Then
                Dim oNew As New List(Of String) From {"", "Disable", "Hide", "Collapse"}
                mDisableModes = oNew
                Return oNew
            End If
            Return mDisableModes
        End Get

    End Property
    ''' <summary>
    ''' -1 means no edit is pending. The tick handler copies this and resets it to -1 before doing
    ''' any work, and it acts only on values of 0 or above.
    ''' </summary>
    Private mnChangedRowHandle As Integer = -1
    ''' <summary>
    ''' The row that was edited, taken when the edit happens, so the save does not depend on
    ''' which row is selected when the tick fires.
    ''' </summary>
    Private moChangedRow As EvlavelControlItem
    ''' <summary>
    ''' Non-null while a save is waiting. While it is set, later CellValueChanging events do not
    ''' replace the recorded row.
    ''' </summary>
    Private WithEvents mdtRowChanged As Forms.Timer
    ''' <summary>
    ''' Set while the tick handler writes values back, so CellValueChanging ignores those changes
    ''' instead of treating them as a new edit.
    ''' </summary>
    Private mbOverridingValues As Boolean = False

    Sub AfterLoad() Implements IDialog.AfterLoad
        BusyOrNot.SetBusy()


        ' The names are lowercased, so the test ignores case. On any other server or database
        ' these columns keep whatever focus setting the markup gives them.
        If DBCode.moKHD.KeyhouseServer.ToLower = "dbhost2.example" AndAlso DBCode.moKHD.KeyhouseDatabase.ToLower = "keyhousemaster" Then
            gKHControls.Columns("FriendlyName").AllowFocus = True
            gKHControls.Columns("IsConfigurable").AllowFocus = True
            gKHControls.Columns("DisableMode").AllowFocus = True
        End If


        ' Reloads the whole list from ControlList, so calling AfterLoad again, as the group
        ' commands do, also refreshes the grid.
        gKHControls.ItemsSource = EvlavelControlItem.ControlList()
        gKHControlsView.AutoWidth = True
    End Sub
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Tells the caller which way the dialog was closed: False through HandleAccepted, True through
    ''' HandleCancel.
    ''' </summary>
    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled

    Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' PostEditor pushes the editor's value into the row straight away, so the later save sees the
    ''' new value.
    ''' </summary>
    Private Sub gKHControlsView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles gKHControlsView.CellValueChanging
        If mbOverridingValues = False Then
            gKHControlsView.PostEditor()
            ' Only the first change starts a timer and records its row; changes made before the
            ' tick do not move the recorded row.
            If mdtRowChanged Is Nothing Then
                mnChangedRowHandle = e.RowHandle
                ' TryCast gives Nothing for a row that is not a control item, and the tick handler
                ' then saves nothing.
                moChangedRow = TryCast(gKHControls.GetRow(e.RowHandle), EvlavelControlItem)
                mdtRowChanged = New Forms.Timer()
                ' A WinForms timer ticks on the UI thread, so the save can touch the grid
                ' directly.
                mdtRowChanged.Interval = 200
                mdtRowChanged.Start()
            End If
        End If
    End Sub

    Private Sub mdtRowChanged_Tick(sender As Object, e As EventArgs) Handles mdtRowChanged.Tick

        ' Stopping and clearing the timer makes each tick one-shot and lets the next edit start a
        ' fresh timer.
        If mdtRowChanged IsNot Nothing Then
            Try
                mdtRowChanged.[Stop]()
            Catch
            End Try
            Try
                mdtRowChanged = Nothing
            Catch
            End Try
        End If

        Dim nChangedRowHandle As Integer = mnChangedRowHandle
        mnChangedRowHandle = -1
        Dim oItems = gKHControls.ItemsSource
        If oItems IsNot Nothing Then
            If nChangedRowHandle >= 0 Then
                Dim oChangedRow As EvlavelControlItem = Nothing
                Try
                    ' The row is the one taken when the edit happened; the stored handle shows
                    ' which row to refresh.
                    oChangedRow = moChangedRow
                Catch
                End Try


                If oChangedRow IsNot Nothing Then
                    If oChangedRow.FriendlyName Is Nothing Then oChangedRow.FriendlyName = ""
                    ' Rule: a control without a friendly name cannot be configurable or have a
                    ' disable mode. For example, a FriendlyName of two spaces with IsConfigurable
                    ' True trims to empty, so IsConfigurable becomes False and DisableMode becomes
                    ' "" before the save.
                    If oChangedRow.FriendlyName.ToString.Trim = "" AndAlso (oChangedRow.IsConfigurable Or oChangedRow.DisableMode <> "") Then
                        ' The flag keeps these assignments from re-entering CellValueChanging as a
                        ' new edit.
                        mbOverridingValues = True
                        gKHControls.Focus()
                        oChangedRow.IsConfigurable = False
                        oChangedRow.DisableMode = ""
                        ' The stored handle is used only here, to redraw the overridden cells.
                        gKHControls.RefreshRow(nChangedRowHandle)
                        mbOverridingValues = False
                    End If
                    ' Save runs for every recorded row, whether or not the rule changed it.
                    oChangedRow.Save()
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' If the form dialog is accepted, the list is reloaded so the grid shows the new form friendly
    ''' name.
    ''' </summary>
    Private Sub cmSetFriendlyName_Click(sender As Object, e As RoutedEventArgs) Handles cmSetFriendlyName.Click
        If gKHControls.ItemsSource IsNot Nothing Then
            If gKHControls.SelectedItems IsNot Nothing Then
                If gKHControls.SelectedItems.Count = 1 Then
                    Dim kItem As EvlavelControlItem = TryCast(gKHControls.SelectedItem, EvlavelControlItem)
                    Dim diag As New EvlavelControlFormDialog()
                    diag.Owner = Window.GetWindow(Me)
                    diag.tbFormName.Text = kItem.FileName
                    diag.tbFormFriendlyName.Text = kItem.FormFriendlyName
                    diag.ShowDialog()
                    If diag.Cancelled = False Then
                        BusyOrNot.SetBusy()

                        gKHControls.ItemsSource = EvlavelControlItem.ControlList()
                        gKHControlsView.AutoWidth = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes two SQL scripts built from database output into a Version2DatabaseChanges folder,
    ''' found by walking up from the assembly folder to the nearest ancestor named Framework.
    ''' Outside the IDE, sFolder stays empty and nothing happens.
    ''' </summary>
    Private Sub cmGenerateScripts_Click(sender As Object, e As RoutedEventArgs) Handles cmGenerateScripts.Click
        Dim oDS As DataSet = Nothing
        Dim sbOutput As StringBuilder
        Dim sFolder As String = String.Empty
        If InIDE() Then
            Dim aParts As Uri = New Uri(Assembly.GetExecutingAssembly().EscapedCodeBase)
            ' EscapedCodeBase is a file URI. Its AbsolutePath uses forward slashes, which are
            ' turned into a Windows path, and the directory of that path is where the search
            ' starts.
            Dim sCodeBase = Path.GetDirectoryName(aParts.AbsolutePath.Replace("/", "\"))
            If String.IsNullOrEmpty(sCodeBase) Then Return
            ' Each pass moves up one level. The loop gives up when there is no parent or the path
            ' is shorter than 4 characters; for example, C:\ has length 3, so the search cannot go
            ' past the drive root.
            While Path.GetFileName(sCodeBase) <> "Framework"
                Dim di As DirectoryInfo = Nothing
                Try
                    di = Directory.GetParent(sCodeBase)
                Catch

                End Try
                If di Is Nothing OrElse di.Exists = False Then Return
                sCodeBase = di.FullName
                If sCodeBase.Length < 4 Then Return
                If Not Directory.Exists(sCodeBase) Then Return
            End While
            Dim sFrameWorkFolder As String = Path.Combine(sCodeBase, "Version2DatabaseChanges")
            If Directory.Exists(sFrameWorkFolder) Then
                sFolder = sFrameWorkFolder
            Else
                Return
            End If
        End If


        If String.IsNullOrEmpty(sFolder) = False Then
            sbOutput = New StringBuilder(String.Empty)
            ' The first script clears KHCtlForms and then appends one Statement per row returned
            ' by GenerateKHCtlForms.
            sbOutput.Append("DELETE [dbo].[KHCtlForms]")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("GO")
            sbOutput.Append(vbCrLf)
            sbOutput.Append(vbCrLf)

            Try
                oDS = DBCode.FillDataSetStayConnected("GenerateKHCtlForms")
            Catch

            End Try
            If oDS IsNot Nothing Then
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    For i As Integer = 0 To oDS.Tables(0).Rows.Count - 1
                        ' Statement values are appended exactly as returned, with nothing inserted
                        ' between them.
                        sbOutput.Append(oDS.Tables(0).Rows(i)("Statement"))
                    Next
                End If
                Try
                    oDS.Dispose()
                Catch

                End Try

            Else
                ' FillDataSetStayConnected returns Nothing on a failed call. The failure is reported
                ' and nothing is written, as a script holding only the DELETE would empty the table.
                ShowMessage(Nothing, DBCode.msLastError, String.Empty, MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                Return
            End If
            oDS = Nothing
            NetworkSecurity.FileWriteAllText(Path.Combine(sFolder, "KHCTLForms.sql"), sbOutput.ToString(), Encoding.UTF8)
            sbOutput = Nothing

            sbOutput = New StringBuilder(String.Empty)
            ' The second script turns identity insert on and declares @id through @Deleted ahead
            ' of the generated statements.
            sbOutput.Append("SET IDENTITY_INSERT [dbo].[KHCtlMaster] ON")
            sbOutput.Append(vbCrLf)
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @id int")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @FormName VARCHAR(100)")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @ControlName VARCHAR(100)")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @FriendlyName VARCHAR(100)")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @IsConfigurable bit")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @DisableMode int")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DECLARE @Deleted bit")
            sbOutput.Append(vbCrLf)
            Try
                oDS = DBCode.FillDataSetStayConnected("GenerateKHCtlMaster")
            Catch

            End Try
            If oDS IsNot Nothing Then
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    For i As Integer = 0 To oDS.Tables(0).Rows.Count - 1
                        sbOutput.Append(oDS.Tables(0).Rows(i)("Statement"))
                    Next
                End If
                Try
                    oDS.Dispose()
                Catch

                End Try

            Else
                ' As with the first script, a failed query shows the last database error and
                ' KHCTLMaster.sql is not written; KHCTLForms.sql has already been written by this
                ' point.
                ShowMessage(Nothing, DBCode.msLastError, String.Empty, MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                Return
            End If
            oDS = Nothing
            sbOutput.Append(vbCrLf)
            sbOutput.Append("SET IDENTITY_INSERT [dbo].[KHCtlMaster] OFF")
            sbOutput.Append(vbCrLf)
            sbOutput.Append(vbCrLf)
            ' After identity insert is turned off, the identity is reseeded from the highest id
            ' plus one. ISNULL makes an empty table give 1.
            sbOutput.Append("DECLARE @maxVal INT")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("SELECT @maxVal = ISNULL(max([id]),0)+1 from [dbo].[KHCtlMaster]")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("DBCC CHECKIDENT('KHCtlMaster', RESEED, @maxVal)")
            sbOutput.Append(vbCrLf)
            sbOutput.Append("GO")
            sbOutput.Append(vbCrLf)
            NetworkSecurity.FileWriteAllText(Path.Combine(sFolder, "KHCTLMaster.sql"), sbOutput.ToString(), Encoding.UTF8)
            sbOutput = Nothing
            Dim oButtonList As New List(Of String)
            oButtonList.Add(KHSkin.GetResourceString("OkButton"))
            ' Reached only when both files have been written.
            ShowMessage(Nothing, GetResourceString("Done"), GetResourceString("Done"), MessageDialog.IconType.Information, oButtonList, Nothing, 1)
        End If

    End Sub

    ''' <summary>
    ''' The menu items are recomputed each time the menu opens. Adding a local group is always
    ''' shown. The shared-group and script items appear only on the particular server and database.
    ''' Set friendly name also needs exactly one selected row that is a control item.
    ''' </summary>
    Private Sub gKHControls_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs) Handles gKHControls.ContextMenuOpening
        Dim bIsKeyhouseDB As Boolean = False
        If DBCode.moKHD.KeyhouseServer.ToLower = "dbhost2.example" AndAlso DBCode.moKHD.KeyhouseDatabase.ToLower = "keyhousemaster" Then bIsKeyhouseDB = True

        cmAddGroup.Visibility = Visibility.Visible
        If bIsKeyhouseDB Then
            cmAddKeyhouseGroup.Visibility = Visibility.Visible
            cmGenerateScripts.Visibility = Visibility.Visible
        Else
            cmAddKeyhouseGroup.Visibility = Visibility.Collapsed
            cmGenerateScripts.Visibility = Visibility.Collapsed
        End If

        cmSetFriendlyName.Visibility = Visibility.Collapsed
        If gKHControls.SelectedItems IsNot Nothing Then
            If gKHControls.SelectedItems.Count = 1 Then
                If TypeOf gKHControls.SelectedItem Is EvlavelControlItem Then
                    If bIsKeyhouseDB Then
                        cmSetFriendlyName.Visibility = Visibility.Visible
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a group for the one selected control, but only when its form has a friendly name and
    ''' the control has one too. The last argument is 0 here and 1 in cmAddKeyhouseGroup_Click,
    ''' which otherwise does the same thing.
    ''' </summary>
    Private Sub cmAddGroup_Click(sender As Object, e As RoutedEventArgs) Handles cmAddGroup.Click
        If gKHControls.SelectedItems IsNot Nothing Then
            If gKHControls.SelectedItems.Count = 1 Then
                Dim kItem As EvlavelControlItem = TryCast(gKHControls.SelectedItem, EvlavelControlItem)
                If kItem.HasFormFriendlyName Then
                    If kItem.FriendlyName <> "" Then
                        Dim nControlID = kItem.ID
                        Dim nIsKeyhouseDB As Integer = 0
                        ' A result above 0 reloads the grid through AfterLoad; 0 or less leaves
                        ' the grid as it was.
                        If DBCode.ExecuteNonQueryStayConnected("CreateKHIndividualControlGroup", nControlID, nIsKeyhouseDB) > 0 Then
                            AfterLoad()
                        End If
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as cmAddGroup_Click but passes 1; its menu item appears only on the particular server
    ''' and database.
    ''' </summary>
    Private Sub cmAddKeyhouseGroup_Click(sender As Object, e As RoutedEventArgs) Handles cmAddKeyhouseGroup.Click
        If gKHControls.SelectedItems IsNot Nothing Then
            If gKHControls.SelectedItems.Count = 1 Then
                Dim kItem As EvlavelControlItem = TryCast(gKHControls.SelectedItem, EvlavelControlItem)
                If kItem.HasFormFriendlyName Then
                    If kItem.FriendlyName <> "" Then
                        Dim nControlID = kItem.ID
                        Dim nIsKeyhouseDB As Integer = 1
                        If DBCode.ExecuteNonQueryStayConnected("CreateKHIndividualControlGroup", nControlID, nIsKeyhouseDB) > 0 Then
                            AfterLoad()
                        End If
                    End If
                End If

            End If
        End If
    End Sub


End Class
