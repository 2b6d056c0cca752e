' Collects a user's error report or query in a dialog, checks the summary and description, and
' assembles them into a plain-text result with context about the running application. The
' constructor fixes the mode (error or query) and wires the query-type radio buttons. AfterLoad
' then shows the panels for that mode and fills the login section from CurrentUser. On OK,
' btnOk_Click validates the input, appends lines to sResult, sets Subject, and closes through
' HandleAccepted with Cancelled false. Callers read sResult, Subject and Cancelled after the
' window closes.
Imports System.Windows
Imports System.Windows.Controls

Public Class ErrorReportWindow
    Implements IDialog

    ''' <summary>
    ''' OK appends to this rather than replacing it, so any text a caller puts here before showing
    ''' the window stays at the top of the report.
    ''' </summary>
    Public Property sResult As String = ""
    ''' <summary>
    ''' True for a query and false for an error report; it is set only in the constructor and read
    ''' by each step that differs between the two modes.
    ''' </summary>
    Private mbQuery As Boolean = False
    Public Property IncludeLastError As Boolean = False
    ''' <summary>
    ''' Starts as the window title in AfterLoad and is rebuilt on OK from the chosen query type and
    ''' the summary.
    ''' </summary>
    Public Property Subject As String = ""

    ''' <summary>
    ''' Shows the panels and headers that belong to the current mode; the rest keep whatever
    ''' visibility the markup gives them. The login radio follows whether CurrentUser has a handler
    ''' code, so a null or empty code counts as not logged in.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        If mbQuery = False Then
            Me.Title = ResCode.GetResourceString("ErrorWindowError")
            Me.gLoginInfo.Visibility = Visibility.Visible
            Me.gErrorDescription.Visibility = Visibility.Visible
            Me.tbSummaryErrorHeader.Visibility = Visibility.Visible
            Me.tbDescriptionErrorHeader.Visibility = Visibility.Visible
        Else
            Me.Title = ResCode.GetResourceString("ErrorWindowQuery")
            Me.gQueryType.Visibility = Visibility.Visible
            Me.tbSummaryInfoHeader.Visibility = Visibility.Visible
            Me.tbDescriptionInfoHeader.Visibility = Visibility.Visible
        End If
        ' Subject defaults to the localized title, so it holds the title if the window closes
        ' without OK.
        Me.Subject = Me.Title
        If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then
            Me.radLoginNotLoggedIn.IsChecked = True
        Else
            Me.radLoginLoggedIn.IsChecked = True
            Me.tbHandlerCode.Text = CurrentUser.msCurrentHandler
            Me.tbHandlerName.Text = CurrentUser.msCurrentHandlerName
        End If
    End Sub

    ''' <summary>
    ''' Defaults to true, so the dialog reads as cancelled unless HandleAccepted runs.
    ''' </summary>
    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub New(bQuery As Boolean)
        Me.mbQuery = bQuery
        Me.InitializeComponent()
        If mbQuery = False Then
            Me.Title = ResCode.GetResourceString("ErrorWindowError")
        Else
            Me.Title = ResCode.GetResourceString("ErrorWindowQuery")
        End If

        ' Handlers are attached after InitializeComponent because the named radio buttons exist
        ' only once the markup is loaded. Checked and Unchecked share one handler that recomputes
        ' from the current IsChecked values, so the two calls fired by a switch end in the same
        ' state.
        AddHandler radQueryError.Checked, AddressOf radQuery_Changed
        AddHandler radQueryError.Unchecked, AddressOf radQuery_Changed

        AddHandler radQueryInfo.Checked, AddressOf radQuery_Changed
        AddHandler radQueryInfo.Unchecked, AddressOf radQuery_Changed

        AddHandler radQueryModification.Checked, AddressOf radQuery_Changed
        AddHandler radQueryModification.Unchecked, AddressOf radQuery_Changed

        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Dim asBtns As New List(Of String)

        asBtns.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

        ' Validation runs summary first, then description. Each failure shows a one-button
        ' message, moves focus to the offending box and leaves the window open.
        If String.IsNullOrEmpty(Me.tbSummary.Text.Trim) Then
            Globals.ShowMessage(Nothing, ResCode.GetResourceString("PleaseProvideASummary"), ResCode.GetResourceString("EnterDetails"), MessageDialog.IconType.Information, asBtns, Nothing, 1)
            Me.tbSummary.Focus()
            Exit Sub
        End If

        ' The prompt follows the chosen query type and falls back to the error wording when
        ' neither info nor modification is checked, which also covers error mode.
        Dim sDescriptionMessage As String
        If radQueryInfo.IsChecked Then
            sDescriptionMessage = ResCode.GetResourceString("PleaseProvideDetailsInfo")
        ElseIf radQueryModification.IsChecked Then
            sDescriptionMessage = ResCode.GetResourceString("PleaseProvideDetailsModification")
        Else
            sDescriptionMessage = ResCode.GetResourceString("PleaseProvideDetailsError")
        End If

        If String.IsNullOrEmpty(Me.tbDescription.Text.Trim) Then
            Globals.ShowMessage(Nothing, sDescriptionMessage, ResCode.GetResourceString("EnterDetails"), MessageDialog.IconType.Information, asBtns, Nothing, 1)
            Me.tbDescription.Focus()
            Exit Sub
        End If

        ' After trimming, a description is also rejected if it is shorter than 20 characters or
        ' matches the summary ignoring case. For example, 'Crash on save' is 13 characters and
        ' fails, as does typing 'Save fails' in both boxes.
        If Me.tbDescription.Text.Trim.Length < 20 _
            Or Me.tbDescription.Text.Trim.ToLower = Me.tbSummary.Text.Trim.ToLower Then
            Globals.ShowMessage(Nothing, sDescriptionMessage, ResCode.GetResourceString("EnterDetails"), MessageDialog.IconType.Information, asBtns, Nothing, 1)
            Me.tbDescription.Focus()
            Exit Sub
        End If

        ' Error reports get context lines separated by single line breaks: login state, whether
        ' the main window exists, and what the center page shows.
        If Not mbQuery Then
            If Not String.IsNullOrEmpty(sResult) Then
                sResult &= vbNewLine
            End If
            If radLoginNotLoggedIn.IsChecked Then
                sResult &= "User was not logged in"
            Else
                ' The handler code and name come from CurrentUser at the moment OK is pressed, not
                ' from the text boxes.
                sResult &= "Login information - Handler Code: " & CurrentUser.msCurrentHandler & ", Handler Name: " & CurrentUser.msCurrentHandlerName.ToString
            End If

            ' The empty Catch blocks stop a failure while probing the main window from blocking
            ' the report; lines appended before the failure remain.
            Try
                If Globals.oMainWindow Is Nothing Then
                    If Not String.IsNullOrEmpty(sResult) Then
                        sResult &= vbNewLine
                    End If
                    sResult &= "Application was not fully loaded"
                Else
                    If Not String.IsNullOrEmpty(sResult) Then
                        sResult &= vbNewLine
                    End If
                    sResult &= "Application was fully loaded"

                    Try
                        If Not Globals.oMainWindow.MainCenterForm Is Nothing AndAlso Not Globals.oMainWindow.MainCenterForm.khLogonPage Is Nothing Then
                            If Globals.oMainWindow.MainCenterForm.khLogonPage.Visibility = Visibility.Visible Then
                                If Not String.IsNullOrEmpty(sResult) Then
                                    sResult &= vbNewLine
                                End If
                                sResult &= "Showing Logon Screen"
                            ElseIf Globals.oMainWindow.MainCenterForm.gCenterPage Is Nothing Then
                                If Not String.IsNullOrEmpty(sResult) Then
                                    sResult &= vbNewLine
                                End If
                                sResult &= "Center page not fully loaded"
                            ElseIf Globals.oMainWindow.MainCenterForm.gCenterPage.Children Is Nothing Then
                                If Not String.IsNullOrEmpty(sResult) Then
                                    sResult &= vbNewLine
                                End If
                                sResult &= "Center page not fully loaded"
                            ElseIf Globals.oMainWindow.MainCenterForm.gCenterPage.Children.Count = 0 Then
                                If Not String.IsNullOrEmpty(sResult) Then
                                    sResult &= vbNewLine
                                End If
                                sResult &= "Center page not fully loaded"
                            Else
                                Dim sPage As String = ""
                                Try
                                    ' For Each casts every child to Control, so a child that is
                                    ' not one throws, is caught below, and leaves sPage at the
                                    ' last name found so far. When several children are visible,
                                    ' the last one wins.
                                    For Each oControl As Control In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                                        If oControl.Visibility = Visibility.Visible Then
                                            sPage = oControl.Name
                                        End If
                                    Next
                                Catch
                                End Try
                                If Not String.IsNullOrEmpty(sResult) Then
                                    sResult &= vbNewLine
                                End If
                                If String.IsNullOrEmpty(sPage) Then
                                    sResult &= "Center page not fully loaded"
                                Else
                                    sResult &= "Current page: " & sPage
                                End If
                            End If
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try
        End If
        ' Only queries carry the assembly version, placed after a blank line.
        If mbQuery Then
            If Not String.IsNullOrEmpty(sResult) Then
                sResult &= vbNewLine & vbNewLine
            End If
            sResult &= "Application Version: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        End If

        ' The summary and details sections are each preceded by a blank line unless sResult is
        ' still empty.
        If Not String.IsNullOrEmpty(sResult) Then
            sResult &= vbNewLine & vbNewLine
        End If
        sResult &= "Summary: " & Me.tbSummary.Text.Trim

        ' Subject becomes the checked button's trimmed caption, a colon and the summary; for
        ' example, 'Error' and 'Save fails' give 'Error: Save fails'. With no button checked, it
        ' is just the summary.
        If radQueryError.IsChecked Then
            Me.Subject = CStr(Me.radQueryError.Content)
        ElseIf radQueryInfo.IsChecked Then
            Me.Subject = CStr(Me.radQueryInfo.Content)
        ElseIf radQueryModification.IsChecked Then
            Me.Subject = CStr(Me.radQueryModification.Content)
        Else
            Me.Subject = ""
        End If
        If Not String.IsNullOrEmpty(Me.Subject) Then
            Me.Subject = Me.Subject.Trim & ": "
        End If
        Me.Subject &= Me.tbSummary.Text.Trim

        If Not String.IsNullOrEmpty(sResult) Then
            sResult &= vbNewLine & vbNewLine
        End If
        sResult &= "Details: " & Me.tbDescription.Text.Trim

        ' In this path it is reached only after every check above has passed.
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' Does nothing in error mode. Otherwise it hides all six headers, then shows the pair for the
    ''' checked type. The include-last-error box is shown only for errors and is unchecked for the
    ''' other types, so switching away clears it.
    ''' </summary>
    Private Sub radQuery_Changed(sender As Object, e As RoutedEventArgs)
        If Not Me.mbQuery Then
            Exit Sub
        End If

        Me.tbSummaryErrorHeader.Visibility = Visibility.Collapsed
        Me.tbDescriptionErrorHeader.Visibility = Visibility.Collapsed

        Me.tbSummaryInfoHeader.Visibility = Visibility.Collapsed
        Me.tbDescriptionInfoHeader.Visibility = Visibility.Collapsed

        Me.tbSummaryModificationHeader.Visibility = Visibility.Collapsed
        Me.tbDescriptionModificationHeader.Visibility = Visibility.Collapsed

        ' The description area, which AfterLoad shows only in error mode, appears here once a
        ' query type changes.
        Me.gErrorDescription.Visibility = Visibility.Visible
        If radQueryError.IsChecked Then
            Me.cbIncludeLastError.Visibility = Visibility.Visible
            Me.tbSummaryErrorHeader.Visibility = Visibility.Visible
            Me.tbDescriptionErrorHeader.Visibility = Visibility.Visible
        ElseIf radQueryInfo.IsChecked Then
            Me.cbIncludeLastError.Visibility = Visibility.Collapsed
            Me.cbIncludeLastError.IsChecked = False
            Me.tbSummaryInfoHeader.Visibility = Visibility.Visible
            Me.tbDescriptionInfoHeader.Visibility = Visibility.Visible
        ElseIf radQueryModification.IsChecked Then
            Me.cbIncludeLastError.Visibility = Visibility.Collapsed
            Me.cbIncludeLastError.IsChecked = False
            Me.tbSummaryModificationHeader.Visibility = Visibility.Visible
            Me.tbDescriptionModificationHeader.Visibility = Visibility.Visible
        End If
    End Sub

End Class
