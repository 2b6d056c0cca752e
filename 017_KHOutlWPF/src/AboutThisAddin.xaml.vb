' A WPF dialog that shows the add-in's version and runtime and edits a set of add-in options
' through its public properties. The caller sets those properties after construction. The Loaded
' handler copies them into the controls, and the OK handler copies the controls back into them.
' The caller then reads Cancelled, and Uninstall, once the window has closed. Cancel, the
' title-bar close and the uninstall button each close the window without copying any control
' values back. OK can also write registry values that bring back suppressed question prompts.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Public Class AboutThisAddin
    ''' <summary>
    ''' Captured when the dialog object is constructed, not when it is shown. The Closed handler
    ''' measures the time the dialog stayed open from this value.
    ''' </summary>
    Private mnDialogLoaded As Int64 = System.DateTime.Now.Ticks
    ''' <summary>
    ''' Set only by the OK, Cancel and uninstall paths. The Closing handler uses it to tell those
    ''' closes apart from a title-bar close.
    ''' </summary>
    Private bButtonCloseClick As Boolean

    Public Property Cancelled As Boolean
    Public Property RestoreQuestionPrompt As Boolean
    Public Property AutoSaveToCase As Boolean
    Public Property AutoSaveWithAttToCase As Boolean
    Public Property AutoSaveWithOptions As Boolean
    Public Property StripEmailChain As Boolean
    Public Property ApplyEmailDateToAllAttachments As Boolean
    Public Property GroupEmailToAction As Boolean
    Public Property IgnoreImages As Boolean
    Public Property IgnoreImagesAtt As Boolean
    Public Property IIMinWidth As Integer
    Public Property IIMinHeight As Integer
    Public Property IgnoreEmbeddedImagesOnly As Boolean
    Public Property IgnoreLocalAddresses As Boolean
    Public Property IgnoreAllAddresses As Boolean
    Public Property WarnPotentiallyMissing As Boolean
    Public Property ConvertToPDF As Boolean
    Public Property IncludeTrackChanges As Boolean
    Public Property Uninstall As Boolean
    Public Property SaveCaseCode As Boolean
    Public Property SaveClientName As Boolean
    Public Property SaveCaseDescription As Boolean
    Public Property ApplySaveCaseChanges As Boolean
    Public Property ReprocessItemsChanges As Boolean
    Public Property SetSubjectLine As Boolean
    Public Property AppendToExistingSubjectLine As Boolean
    Public Property SubjectPrefix As String
    Public Property SubjectLine As String
    Public Property AutoNavigateCaseDiary As Boolean
    Public Property UncompleteActionsWithFollowon As Boolean
    Public Property UncompleteFutureAppointments As Boolean
    Private Property CaseLabel As String
    Private Property ClientLabel As String
    Private Property AssociateLabel As String
    Private mnLastHeaderLeftButtonUp As Boolean
    ''' <summary>
    ''' Enables or disables the three case-information checkboxes together. It touches named
    ''' controls, so it can only be set after the constructor has run InitializeComponent.
    ''' </summary>
    Public WriteOnly Property AllowOverride As Boolean
        Set(value As Boolean)
            If value = True Then
                cbCaseCode.IsEnabled = True
                cbClientname.IsEnabled = True
                cbCaseDescription.IsEnabled = True
            Else
                cbCaseCode.IsEnabled = False
                cbClientname.IsEnabled = False
                cbCaseDescription.IsEnabled = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' The labels are stored before InitializeComponent, and the control text is rewritten after
    ''' it, because the controls only exist once the XAML is loaded. Cancelled starts as True, so a
    ''' caller that reads it after any close other than OK or uninstall sees a cancel.
    ''' </summary>
    Public Sub New(sVersion As String, sCaseLabel As String, sClientLabel As String, sAssociateLabel As String)
        CaseLabel = sCaseLabel
        ClientLabel = sClientLabel
        AssociateLabel = sAssociateLabel
        InitializeComponent()

        ' Looks for a TargetFrameworkAttribute among the assembly's attributes and shows its
        ' display name. If several match, the last one found is the one displayed.
        For Each i In System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(False)
            Dim t As System.Runtime.Versioning.TargetFrameworkAttribute = Nothing
            Try
                t = TryCast(i, System.Runtime.Versioning.TargetFrameworkAttribute)
            Catch ex As Exception
            End Try
            If Not t Is Nothing Then
                tbDotNetVersion.Text = t.FrameworkDisplayName
            End If
        Next
        ' The replacements are case-sensitive. For example, with a case label of "Matter", "Save
        ' Case code" becomes "Save Matter code", while a lowercase "case" is left untouched.
        tbCaseInformationOptions.Text = tbCaseInformationOptions.Text.Replace("Case", CaseLabel)
        cbCaseCode.Content = cbCaseCode.Content.ToString.Replace("Case", CaseLabel)
        cbClientname.Content = cbClientname.Content.ToString.Replace("Client", ClientLabel)
        cbCaseDescription.Content = cbCaseDescription.Content.ToString.Replace("Case", CaseLabel)
        cbStripEmailChain.ToolTip = cbStripEmailChain.ToolTip.ToString.Replace("Case", CaseLabel)
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString.Replace("Case", CaseLabel)
        cbConvertToPDF.ToolTip = cbConvertToPDF.ToolTip.ToString.Replace("Case", CaseLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString.Replace("Case", CaseLabel)
        cbNavigateToDiary.Content = cbNavigateToDiary.Content.ToString.Replace("Case", CaseLabel)
        ' This tooltip also swaps the lowercase word for the lowercased label. For example, "case"
        ' becomes "matter" when the label is "Matter".
        cbNavigateToDiary.ToolTip = cbNavigateToDiary.ToolTip.ToString.Replace("Case", CaseLabel).Replace("case", CaseLabel.ToLower)
        ' This tooltip is a TextBlock rather than a string, so its Text is read and rewritten
        ' through a cast.
        CType(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text = CType(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text.Replace("Case", CaseLabel)
        ' These two tooltips were already rewritten for the case label above. This second pass
        ' swaps "Associate" in the already-changed text.
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString.Replace("Associate", sAssociateLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString.Replace("Associate", sAssociateLabel)
        lblVersionContent.Text = sVersion
        Cancelled = True
        RestoreQuestionPrompt = False
    End Sub

    ''' <summary>
    ''' Commits the dialog: it clears Cancelled and then copies every control into its matching
    ''' property before closing.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Cancelled = False
        ' Restoring the prompts writes fixed string values under the add-in's registry key and
        ' records the action through DoAskToLog, using the window's type name.
        If cbRestoreQuestionPrompt.IsChecked = True Then
            RestoreQuestionPrompt = True
            Dim k As RegistryKey = Globals.GetKHOUTLRegistryKey
            k.SetValue("RecipientLinkWarning_DoNotShowAgain", "no", RegistryValueKind.String)
            k.SetValue("SendWithOptionsCancelReadAndUnderstood", "False")
            k.SetValue("SendWithOptionsDeselectReadAndUnderstood", "False")
            Globals.DoAskToLog(TypeName(Window.GetWindow(Me)), "Reinstated Question Prompts", Nothing)
        Else
            RestoreQuestionPrompt = False
        End If
        If cbStripEmailChain.IsChecked Then
            StripEmailChain = True
        Else
            StripEmailChain = False
        End If
        If cbUseEmailDateForAttachments.IsChecked Then
            ApplyEmailDateToAllAttachments = True
        Else
            ApplyEmailDateToAllAttachments = False
        End If
        If cbGroupEmailsToAction.IsChecked Then
            GroupEmailToAction = True
        Else
            GroupEmailToAction = False
        End If
        ' Ignoring all addresses implies ignoring local ones. IgnoreLocalAddresses is therefore
        ' forced True here, whatever its own checkbox shows.
        If cbIgnoreAllAddresses.IsChecked Then
            IgnoreLocalAddresses = True
            IgnoreAllAddresses = True
        Else
            IgnoreAllAddresses = False
            If cbIgnoreLocalAddresses.IsChecked Then
                IgnoreLocalAddresses = True
            Else
                IgnoreLocalAddresses = False
            End If
        End If
        If cbUncompleteFutureAppointments.IsChecked Then
            UncompleteFutureAppointments = True
        Else
            UncompleteFutureAppointments = False
        End If
        If cbUncompleteActionsWithFollowon.IsChecked Then
            UncompleteActionsWithFollowon = True
        Else
            UncompleteActionsWithFollowon = False
        End If
        If cbWarnPotentiallyMissing.IsChecked Then
            WarnPotentiallyMissing = True
        Else
            WarnPotentiallyMissing = False
        End If
        If cbNavigateToDiary.IsChecked Then
            AutoNavigateCaseDiary = True
        Else
            AutoNavigateCaseDiary = False
        End If
        If cbConvertToPDF.IsChecked Then
            ConvertToPDF = True
        Else
            ConvertToPDF = False
        End If
        If cbIncludeTrackChanges.IsChecked Then
            IncludeTrackChanges = True
        Else
            IncludeTrackChanges = False
        End If
        If cbIgnoreImages.IsChecked Then
            IgnoreImages = True
        Else
            IgnoreImages = False
        End If
        If Not cbIgnoreImagesAtt.IsChecked Then
            IgnoreImagesAtt = False
        Else
            IgnoreImagesAtt = True
        End If
        If cbIgnoreEmbedded.IsChecked Then
            IgnoreEmbeddedImagesOnly = True
        Else
            IgnoreEmbeddedImagesOnly = False
        End If
        If cbCaseCode.IsChecked Then
            SaveCaseCode = True
        Else
            SaveCaseCode = False
        End If
        If cbClientname.IsChecked Then
            SaveClientName = True
        Else
            SaveClientName = False
        End If
        If cbCaseDescription.IsChecked Then
            SaveCaseDescription = True
        Else
            SaveCaseDescription = False
        End If
        If cbApplyCaseInformationChanges.IsChecked Then
            ApplySaveCaseChanges = True
        Else
            ApplySaveCaseChanges = False
        End If
        If cbReprocessItemsChanges.IsChecked Then
            ReprocessItemsChanges = True
        Else
            ReprocessItemsChanges = False
        End If
        ' Val reads the leading number from the text and Round takes halves away from zero. For
        ' example, "12.5" gives 13, "40px" gives 40 and "abc" gives 0. A value too large for
        ' Integer, such as "1e10", makes CInt throw, and the catch leaves the default of 0.
        IIMinWidth = 0  ' default to zero width (process everything)
        Try
            IIMinWidth = CInt(Math.Round(Val(txtMinPixelsWidth.Text), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception

        End Try
        IIMinHeight = 0  ' default to zero height (process everything)
        Try
            IIMinHeight = CInt(Math.Round(Val(txtMinPixelsHeight.Text), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception

        End Try

        ' The three radio buttons are assigned directly. Exactly one of them is checked by the
        ' Loaded handler, so exactly one save mode normally comes back True.
        AutoSaveWithOptions = radSaveWithOptions.IsChecked
        AutoSaveToCase = radSaveToCase.IsChecked
        AutoSaveWithAttToCase = radSaveAttToCase.IsChecked
        SetSubjectLine = cbSetSubjectLine.IsChecked
        AppendToExistingSubjectLine = cbAppendSubjectLine.IsChecked
        SubjectPrefix = tbPrefix.Text
        SubjectLine = tbSubject.Text

        ' Setting this flag before Close matters, because Closing runs during Close and would
        ' otherwise overwrite Cancelled with True.
        bButtonCloseClick = True    ' user pushed this intentionally, closing

        Me.Close()

    End Sub

    ''' <summary>
    ''' Reverts to the constructor's cancel state. No control values are copied back.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        RestoreQuestionPrompt = False

        bButtonCloseClick = True    ' user pushed this intentionally, closing

        Me.Close()
    End Sub

    ''' <summary>
    ''' Logs only when the dialog stayed open longer than two minutes, counted from construction. A
    ''' tick is 100 ns, so two minutes is 1,200,000,000 ticks. For example, 150 seconds gives
    ''' TotalMinutes 2.5 and logs "Dialog ignored for 2.5 minutes".
    ''' </summary>
    Private Sub AboutThisAddin_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nTime As Long = System.DateTime.Now.Ticks
        Dim tsDialogLoadTime As New TimeSpan(nTime - mnDialogLoaded)
        If tsDialogLoadTime.TotalMinutes > 2 Then
            Dim sMessage = "Dialog ignored for " & tsDialogLoadTime.TotalMinutes.ToString & " minutes"
            Globals.DoAskToLog(TypeName(Me), sMessage, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A close that none of the buttons started, such as the title-bar close, is treated as a
    ''' cancel. Button-driven closes leave the values those buttons already set.
    ''' </summary>
    Private Sub AboutThisAddin_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not bButtonCloseClick Then   ' if the user isn't pushing a [X] button intentionallly...
            Cancelled = True
            RestoreQuestionPrompt = False
        Else    ' the user has pushed the intentional close button (save or cancel)

        End If
    End Sub

    ''' <summary>
    ''' Pushes the caller's property values into the controls once the window is loaded. That is why
    ''' the caller can set properties between construction and showing the dialog.
    ''' </summary>
    Private Sub AboutThisAddin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Checking the all-addresses box raises its Checked handler, which also checks and
        ' disables the local-addresses box. The local box is checked directly as well, and
        ' IgnoreLocalAddresses is forced True to match the rule the OK handler applies.
        If IgnoreAllAddresses Then
            IgnoreLocalAddresses = True
            cbIgnoreLocalAddresses.IsChecked = True
            cbIgnoreAllAddresses.IsChecked = True
        Else
            cbIgnoreAllAddresses.IsChecked = False
            cbIgnoreLocalAddresses.IsChecked = IgnoreLocalAddresses
        End If
        If UncompleteActionsWithFollowon Then
            cbUncompleteActionsWithFollowon.IsChecked = True
        Else
            cbUncompleteActionsWithFollowon.IsChecked = False
        End If
        If UncompleteFutureAppointments Then
            cbUncompleteFutureAppointments.IsChecked = True
        Else
            cbUncompleteFutureAppointments.IsChecked = False
        End If
        If WarnPotentiallyMissing Then
            cbWarnPotentiallyMissing.IsChecked = True
        Else
            cbWarnPotentiallyMissing.IsChecked = False
        End If

        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges
        cbStripEmailChain.IsChecked = StripEmailChain
        cbUseEmailDateForAttachments.IsChecked = ApplyEmailDateToAllAttachments
        cbGroupEmailsToAction.IsChecked = GroupEmailToAction
        cbNavigateToDiary.IsChecked = AutoNavigateCaseDiary

        ' AutoSaveToCase has priority, then AutoSaveWithAttToCase. If neither is set,
        ' save-with-options is the default. For example, if both flags are True, only the
        ' save-to-case radio ends up checked.
        If AutoSaveToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveAttToCase.IsChecked = False
            radSaveToCase.IsChecked = True
        Else
            If AutoSaveWithAttToCase Then
                radSaveWithOptions.IsChecked = False
                radSaveToCase.IsChecked = False
                radSaveAttToCase.IsChecked = True
            Else
                radSaveToCase.IsChecked = False
                radSaveAttToCase.IsChecked = False
                radSaveWithOptions.IsChecked = True
            End If
        End If
        cbIgnoreImages.IsChecked = IgnoreImages
        cbIgnoreImagesAtt.IsChecked = IgnoreImagesAtt
        cbIgnoreEmbedded.IsChecked = IgnoreEmbeddedImagesOnly
        ' The minimum sizes round-trip as whole numbers. The OK handler parses them back with Val.
        txtMinPixelsWidth.Text = IIMinWidth.ToString
        txtMinPixelsHeight.Text = IIMinHeight.ToString

        cbCaseCode.IsChecked = SaveCaseCode
        cbClientname.IsChecked = SaveClientName
        cbCaseDescription.IsChecked = SaveCaseDescription
        ' This box always starts unchecked, whatever ApplySaveCaseChanges held.
        ' ApplySaveCaseChanges is therefore only True after an OK where the box was ticked during
        ' this showing.
        cbApplyCaseInformationChanges.IsChecked = False
        cbReprocessItemsChanges.IsChecked = ReprocessItemsChanges

        cbSetSubjectLine.IsChecked = SetSubjectLine
        cbAppendSubjectLine.IsChecked = AppendToExistingSubjectLine
        tbPrefix.Text = SubjectPrefix
        tbSubject.Text = SubjectLine
    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button and leaves on anything but Yes. If the
    ''' uninstaller batch file is found next to the add-in, the dialog sets Uninstall and closes;
    ''' running the uninstall is left to the caller.
    ''' </summary>
    Private Sub btnUninstall_Click(sender As Object, e As RoutedEventArgs) Handles btnUninstall.Click
        Dim i As MsgBoxResult = MsgBox("PLEASE NOTE: Outlook must be closed for this process to proceed." + vbCrLf +
                                       "If you choose ""Yes"", Outlook will be closed forcibly and you" + vbCrLf +
                                       "will lose any work that you have not saved." + vbCrLf +
                                       vbCrLf +
                                       "Are you sure you want to uninstall this product right now?",
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Uninstalling Evlavel Outlook Integration")
        If i <> MsgBoxResult.Yes Then Exit Sub
        Dim sInstallPath As String = ""
        Dim nLastSlash As Integer
        Dim sAddInDllName As String = ""
        Try
            sAddInDllName = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            If String.IsNullOrEmpty(sAddInDllName) Then sAddInDllName = ""
            If Not sAddInDllName.IndexOf(",") < 0 Then
                sAddInDllName = sAddInDllName.Substring(0, sAddInDllName.IndexOf(","))
            End If

            Dim u As New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sInstallPath = u.LocalPath
            nLastSlash = sInstallPath.LastIndexOf("\")
            If Not nLastSlash < 0 Then sInstallPath = sInstallPath.Substring(0, nLastSlash)
        Catch ex As Exception

        End Try

        ' Fallback order when the earlier steps produced no folder: the process's current
        ' directory, then the 32-bit system folder.
        If sInstallPath = "" Then
            Try
                sInstallPath = IO.Directory.GetCurrentDirectory
            Catch ex As Exception

            End Try
        End If

        If sInstallPath = "" Then
            Try
                sInstallPath = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
            Catch ex As Exception

                sInstallPath = ""
            End Try
        End If
        ' The batch file is looked up through the FileExists helper in the folder that was found.
        ' If it is missing, the user is pointed to the Control Panel instead.
        If Not KHNetworkSecurity.NetworkSecurity.FileExists(sInstallPath & "\UninstallUAC.bat") Then
            MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.",
               MsgBoxStyle.Exclamation,
               "Cannot uninstall")
        Else
            If sInstallPath <> "" Then
                Try
                    ' Clears Cancelled and marks the close as intended. Without the flag, Closing
                    ' would reset Cancelled to True and the caller would treat this as a cancel.
                    Cancelled = False
                    Uninstall = True
                    bButtonCloseClick = True
                    Me.Close()

                    Exit Sub
                Catch ex As Exception
                    ' fall through and give error message
                End Try

            End If
            MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.",
               MsgBoxStyle.Exclamation,
               "Cannot uninstall")
        End If

    End Sub

    ''' <summary>
    ''' While every address is ignored, the local option is implied. It is therefore forced on and
    ''' locked.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Checked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Checked
        cbIgnoreLocalAddresses.IsChecked = True
        cbIgnoreLocalAddresses.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Unlocks the local option but keeps its checked state, so it stays ticked until the user
    ''' changes it.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Unchecked
        cbIgnoreLocalAddresses.IsEnabled = True
    End Sub

End Class
