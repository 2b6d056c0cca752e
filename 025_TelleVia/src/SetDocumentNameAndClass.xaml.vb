' Lets the user confirm or edit the name and class of a document about to be generated, with the
' matter and client details and an optional preview beside it. The constructor fills the fields,
' picks the class, restores the details position and pin state from the app registry key, and
' subscribes to the generator's Refocus event. AfterLoad then draws the preview inline or starts a
' short timer that docks it out. OK writes the cleaned name and the class code into moDTG; any
' other close leaves moDTG untouched and Cancelled True. Every preview open, close or dock-out
' resizes the window and re-runs dcLoad.
Imports System.Windows
Imports System.Windows.Forms
Imports KHCommonControls.CommonControls
Imports KHPreviewControl.PreviewControl
Imports KHCommonControls
Friend Class DocumentNameDialog
    Implements IDialog

    ''' <summary>
    ''' The document being named: read for the heading, preview and precedent path, and written only
    ''' in HandleAccepted.
    ''' </summary>
    Private moDTG As DocumentToGenerate

    Private msCaseCode As String
    Private msMatterDescription As String
    Private msClientName As String

    ''' <summary>
    ''' One-shot timer: Refocus recreates it and its Tick clears it before activating the window, so
    ''' activation comes about 100 ms after the event.
    ''' </summary>
    Private WithEvents dtReFocus As System.Windows.Forms.Timer

    Private WithEvents dtDockoutAtStart As System.Windows.Forms.Timer
    ''' <summary>
    ''' Set at the end of the first AfterLoad, so a later AfterLoad never starts the start-up
    ''' dock-out timer again.
    ''' </summary>
    Private mbLoaded As Boolean = False
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Starts as True so that closing the window any way but OK reports a cancel; only
        ' HandleAccepted sets it to False.
        Me.Cancelled = True
        Me.btnOpenPrecedent.EnabledToolTip = "Open the Precedent for which you are changing the document name." & vbCrLf & vbCrLf & "Please note that if you make changes to the Precedent while you are generating documents the changes will not apply to the documents you are currently generating." & vbCrLf & vbCrLf & "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."

        ' For example, Name "Letter " and Document "Smith.docx" give "Letter (Smith.docx)".
        Me.rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"

        ' Only the exact value "no" previews inline; any other value takes the timer branch,
        ' though the constructor hid the inline controls only for "yes".
        If KHNetDocumentGenerator.ShowDockedOutPreview = "no" Then
            KHNetDocumentGenerator.DoPreview(Me.pvPreview, moDTG)
        Else
            If Me.dtDockoutAtStart Is Nothing AndAlso Not mbLoaded Then

                ' The dock-out runs on a tick 100 ms later instead of inside AfterLoad; the tick
                ' handler disposes this timer and calls the dock-out button handler.
                Me.dtDockoutAtStart = New Timer
                Me.dtDockoutAtStart.Interval = 100
                Me.dtDockoutAtStart.Start()
            End If
        End If

        mbLoaded = True

        ' Selecting the whole suggested name means the first keystroke replaces it.
        Me.txtDocumentName.Focus()
        Me.txtDocumentName.SelectionStart = 0
        Me.txtDocumentName.SelectionLength = Len(Me.txtDocumentName.Text)
    End Sub
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        ' The name is trimmed first and not trimmed again, and the longest pattern is removed
        ' first: "Letter ? Draft" becomes "LetterDraft", and "Letter ?" becomes "Letter".
        moDTG.Name = Me.txtDocumentName.Text.Trim
        moDTG.Name = moDTG.Name.Replace(" ? ", "")
        moDTG.Name = moDTG.Name.Replace(" ?", "")
        moDTG.Name = moDTG.Name.Replace("? ", "")
        moDTG.Name = moDTG.Name.Replace("?", "")
        ' DirectCast needs a selected class; btnOk_Click calls this only when one is selected.
        moDTG.DocClass = DirectCast(Me.cmbDocumentClass.SelectedItem, DocumentClass).ClassCode


        Me.Cancelled = False

        Me.SaveWindowState()
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True

        Me.SaveWindowState()
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        Me.dcLoad.SaveWindowState()
    End Sub
    Sub New(ByVal oDTG As DocumentToGenerate, ByVal sCaseCode As String, ByVal sMatterDescription As String, ByVal sClientName As String)

        AdobePreviewer = Globals.GetAdobeViewer()

        ' This call is required by the designer.
        InitializeComponent()

        Me.tbMatterLabel.Text = KHNetDocumentGenerator.MatterLabel

        ' Add any initialization after the InitializeComponent() call.
        moDTG = oDTG

        msCaseCode = sCaseCode
        msMatterDescription = sMatterDescription
        msClientName = sClientName

        Me.tbMatterCode.Text = Me.msCaseCode
        Me.tbClientName.Text = Me.msClientName
        Me.tbMatterDescription.Text = Me.msMatterDescription

        Me.rMatterLabel1.Text = KHNetDocumentGenerator.MatterLabel
        Me.rMatterLabel2.Text = KHNetDocumentGenerator.MatterLabel

        ' The match ignores case, and the loop has no exit, so if several classes match, the last
        ' one stays selected.
        Dim lstDocumentClasses = DocumentClass.ListDocumentClasses
        Me.cmbDocumentClass.ItemsSource = lstDocumentClasses

        For Each oDocClass As DocumentClass In lstDocumentClasses
            If oDocClass.ClassCode.ToLower() = oDTG.DocClass.ToString.ToLower Then
                Me.cmbDocumentClass.SelectedItem = oDocClass
            End If
        Next
        ' Falls back to the "gen" class; if that is absent too, nothing is selected and OK does
        ' nothing.
        If Me.cmbDocumentClass.SelectedItem Is Nothing Then

            For Each oDocClass As DocumentClass In lstDocumentClasses
                If oDocClass.ClassCode.ToLower() = "gen" Then
                    Me.cmbDocumentClass.SelectedItem = oDocClass
                End If
            Next
        End If

        Dim sName As String = oDTG.Name

        Me.txtDocumentName.Text = sName

        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()

        Dim sPosition As String = "Top"

        ' Any exception while reading keeps the default "Top".
        Try
            sPosition = oKey.GetValue("NetDocGenPositionDetails", "Top")
        Catch
        End Try

        ' Only the exact string "Tooltip" puts the details in the tooltip; both handlers also set
        ' the two toggle icons to match.
        If sPosition = "Tooltip" Then
            MoveDetailsToTooltip(Nothing, Nothing)
        Else
            MoveDetailsToTop(Nothing, Nothing)
        End If


        Dim sPinned As String
        ' In docked-out mode the stored pin flag is reset and the inline preview controls are
        ' hidden for the life of the dialog.
        If KHNetDocumentGenerator.ShowDockedOutPreview = "yes" Then
            oKey.SetValue("SetDocumentNameAndClassPinned", "False", Microsoft.Win32.RegistryValueKind.String)

            Me.gPreview.Visibility = Windows.Visibility.Collapsed
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
            Me.btnDockOut.Visibility = Windows.Visibility.Collapsed

            Me.gShowPreview.Visibility = Windows.Visibility.Collapsed
        Else
            ' Starts from the collapsed layout, then reopens and pins only when the stored flag is
            ' exactly "True".
            ClosePreview(Nothing, Nothing)
            sPinned = oKey.GetValue("SetDocumentNameAndClassPinned", "False")
            If sPinned = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If
        ' Removed again in the Closed handler.
        AddHandler KHNetDocumentGenerator.Refocus, AddressOf Refocus

        Me.dcLoad.DoLoaded(Me)
    End Sub


    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        ' A blank or whitespace name, or no class, makes OK do nothing, with no message.
        If Not String.IsNullOrEmpty(Me.txtDocumentName.Text.Trim) Then
            If Me.cmbDocumentClass.SelectedItem Is Nothing Then

            Else
                Me.HandleAccepted()
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOpenPrecedent_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOpenPrecedent.Click
        ' Raises the launch of the precedent by its UNC path, then the start of DocAssist, in that
        ' order.
        KHNetDocumentGenerator.RaiseLaunchDocument(moDTG.FilePathUNC)

        KHNetDocumentGenerator.RaiseStartDocAssist()
    End Sub

    ''' <summary>
    ''' Collapses the inline preview and shrinks the window to its content height with maximise off,
    ''' then hands moDTG to the generator's docked-out preview.
    ''' </summary>
    Private Sub btnDockOut_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnDockOut.Click
        Me.gPreview.Visibility = Windows.Visibility.Collapsed
        Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
        Me.btnDockOut.Visibility = Windows.Visibility.Collapsed
        Me.gShowPreview.Visibility = Windows.Visibility.Collapsed

        Window.GetWindow(Me).MinHeight = 0
        Window.GetWindow(Me).SizeToContent = SizeToContent.Height


        Me.dcLoad.CanMaximize = False

        Me.dcLoad.Reset()
        Me.dcLoad.DoLoaded(Window.GetWindow(Me))
        KHNetDocumentGenerator.DoDockout(Me.Owner, moDTG)

        ' Needs moDockedOutPreview to be set once DoDockout returns; AddHandler on Nothing would
        ' throw.
        AddHandler KHNetDocumentGenerator.moDockedOutPreview.DockInPreview, AddressOf DockinPreview

    End Sub

    ''' <summary>
    ''' Handler for the docked-out window's dock-in: it saves that window's state, unsubscribes,
    ''' clears the generator's reference and closes it.
    ''' </summary>
    Private Sub DockinPreview()
        If Not KHNetDocumentGenerator.moDockedOutPreview Is Nothing Then
            KHNetDocumentGenerator.moDockedOutPreview.SaveWindowState()
            RemoveHandler KHNetDocumentGenerator.moDockedOutPreview.DockInPreview, AddressOf DockinPreview

            Dim oPreview As DockedOutPreview = KHNetDocumentGenerator.moDockedOutPreview
            KHNetDocumentGenerator.moDockedOutPreview = Nothing
            oPreview.Close()


            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
            Me.btnDockOut.Visibility = Windows.Visibility.Collapsed
            Me.gShowPreview.Visibility = Windows.Visibility.Visible

            ' Dock-out collapsed gPreview, so ClosePreview returns at its first check, leaving the
            ' window at content height with only gShowPreview offered.
            ClosePreview(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Every way of closing ends here, so a closed dialog no longer answers the generator's
    ''' refocus or the docked-out preview's dock-in.
    ''' </summary>
    Private Sub DocumentNameDialog_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler KHNetDocumentGenerator.Refocus, AddressOf Refocus
        If KHNetDocumentGenerator.moDockedOutPreview IsNot Nothing Then
            RemoveHandler KHNetDocumentGenerator.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
        End If
        If Me.dtReFocus IsNot Nothing Then
            Me.dtReFocus.Stop()
            Me.dtReFocus = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Discards any pending timer and starts a new one, so several Refocus events within 100 ms end
    ''' in a single activation.
    ''' </summary>
    Private Sub Refocus()
        If Not Me.dtReFocus Is Nothing Then
            Me.dtReFocus.Interval = 1000000

            Me.dtReFocus.Stop()
            Me.dtReFocus.Enabled = False

            Me.dtReFocus = Nothing
        End If

        Me.dtReFocus = New Timer
        Me.dtReFocus.Interval = 100
        Me.dtReFocus.Start()
    End Sub

    ''' <summary>
    ''' Subscribes to dock-in, and calls DoPreview only when the docked-out window holds a different
    ''' DocumentToGenerate object, compared by reference; it reads moDockedOutPreview without a
    ''' check, so that must be set when dcLoad raises this event.
    ''' </summary>
    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler
        AddHandler KHNetDocumentGenerator.moDockedOutPreview.DockInPreview, AddressOf DockinPreview

        If KHNetDocumentGenerator.moDockedOutPreview.DTG IsNot moDTG Then
            KHNetDocumentGenerator.DoPreview(Me.pvPreview, moDTG)
        End If

        Me.Refocus()

    End Sub


    ''' <summary>
    ''' Clears the timer before activating, so each Refocus gives a single activation.
    ''' </summary>
    Private Sub dtReFocus_Tick(sender As Object, e As EventArgs) Handles dtReFocus.Tick
        If Not dtReFocus Is Nothing Then
            Me.dtReFocus.Interval = 1000000

            Me.dtReFocus.Stop()
            Me.dtReFocus.Enabled = False

            Me.dtReFocus = Nothing
        End If

        Window.GetWindow(Me).Activate()
    End Sub

    ''' <summary>
    ''' Stop and Dispose each sit in their own Try, so a failure in one still lets the field be
    ''' cleared and the dock-out run.
    ''' </summary>
    Private Sub dtDockoutAtStart_Tick(sender As Object, e As EventArgs) Handles dtDockoutAtStart.Tick
        If Not Me.dtDockoutAtStart Is Nothing Then
            Try
                Me.dtDockoutAtStart.Stop()
            Catch
            End Try

            Try
                Me.dtDockoutAtStart.Dispose()
            Catch

            End Try
        End If


        Me.dtDockoutAtStart = Nothing
        Me.btnDockOut_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Opens the inline preview: it shows the preview controls, switches to a fixed 400-high
    ''' resizable window, re-runs dcLoad, then redraws the preview.
    ''' </summary>
    Private Sub OpenPreview(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim oAuth As HandlerAuthorisations = Nothing
        oAuth = KHNetDocumentGenerator.MyAuthorisations


        Me.gPreview.Visibility = Windows.Visibility.Visible
        If oAuth IsNot Nothing Then
            ' ShowOpenPrecedents from the handler's authorisations decides this; with no
            ' authorisations the button is shown.
            Me.btnOpenPrecedent.Visibility = oAuth.ShowOpenPrecedents
        Else
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If


        Me.btnDockOut.Visibility = Windows.Visibility.Visible
        Me.gShowPreview.Visibility = Windows.Visibility.Collapsed
        Me.gPinPreview.Visibility = Windows.Visibility.Visible
        Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed


        ' Position is kept as whole numbers, and a NaN Top or Left, as for a window not yet
        ' placed, counts as 0.
        Dim x As Integer
        If Double.IsNaN(Window.GetWindow(Me).Top) Then
            x = 0
        Else
            x = Window.GetWindow(Me).Top
        End If
        Dim y As Integer
        If Double.IsNaN(Window.GetWindow(Me).Left) Then
            y = 0
        Else
            y = Window.GetWindow(Me).Left
        End If


        Window.GetWindow(Me).SizeToContent = SizeToContent.Manual
        Window.GetWindow(Me).Height = 400
        Window.GetWindow(Me).MinHeight = 400

        Me.dcLoad.CanMaximize = True
        Me.dcLoad.Reset()
        Me.dcLoad.DoLoaded(Window.GetWindow(Me))

        ' Moves the window 3 up and left; ClosePreview moves it 3 back, so Top 200 goes to 197 on
        ' opening and back to 200 on closing. Coordinates of 2 or less are not moved.
        If x > 2 Then
            Window.GetWindow(Me).Top = x - 3
        End If
        If y > 2 Then
            Window.GetWindow(Me).Left = y - 3
        End If

        KHNetDocumentGenerator.DoPreview(Me.pvPreview, moDTG)

        ' Moving the mouse onto the top of the dialog closes an unpinned preview; ClosePreview
        ' removes this handler.
        AddHandler gTopOfDialog.MouseEnter, AddressOf ClosePreview

    End Sub

    Private Sub ClosePreview(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' Does nothing when the preview is already closed.
        If gPreview.Visibility = Windows.Visibility.Collapsed Then Exit Sub

        ' A pinned preview ignores the mouse trigger, whose sender is set; calls from code pass
        ' Nothing and close it even when pinned.
        If gUnPinPreview.Visibility = Windows.Visibility.Visible AndAlso Not sender Is Nothing Then
            Exit Sub
        End If

        Me.gPreview.Visibility = Windows.Visibility.Collapsed
        Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
        Me.btnDockOut.Visibility = Windows.Visibility.Collapsed
        Me.gShowPreview.Visibility = Windows.Visibility.Visible
        Me.gPinPreview.Visibility = Windows.Visibility.Collapsed
        Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed

        ' Position is read before resizing and reloading, then restored 3 further down and right,
        ' undoing the shift in OpenPreview.
        Dim dTop As Double = Window.GetWindow(Me).Top
        Dim dLeft As Double = Window.GetWindow(Me).Left

        Window.GetWindow(Me).MinHeight = 0
        Window.GetWindow(Me).SizeToContent = SizeToContent.Height

        Me.dcLoad.CanMaximize = False
        Me.dcLoad.Reset()
        Me.dcLoad.DoLoaded(Window.GetWindow(Me))

        If Not Double.IsNaN(dTop) Then Window.GetWindow(Me).Top = CInt(dTop) + 3
        If Not Double.IsNaN(dLeft) Then Window.GetWindow(Me).Left = CInt(dLeft) + 3

        RemoveHandler Me.gTopOfDialog.MouseEnter, AddressOf ClosePreview

    End Sub

    ''' <summary>
    ''' While pinned, the dock-out and open-precedent buttons are hidden, and "True" is stored for
    ''' the constructor to read at the next start.
    ''' </summary>
    Private Sub PinPreview(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Me.gPinPreview.Visibility = Windows.Visibility.Collapsed
        Me.gUnPinPreview.Visibility = Windows.Visibility.Visible

        Me.btnDockOut.Visibility = Windows.Visibility.Collapsed

        Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed

        RegCode.GetAppRegistryKey.SetValue("SetDocumentNameAndClassPinned", "True", Microsoft.Win32.RegistryValueKind.String)

    End Sub
    ''' <summary>
    ''' Restores the buttons hidden by PinPreview, with open-precedent again set from the
    ''' authorisations, and stores "False".
    ''' </summary>
    Private Sub UnPinPreview(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.gPinPreview.Visibility = Windows.Visibility.Visible
        Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed

        Me.btnDockOut.Visibility = Windows.Visibility.Visible

        Dim oAuth As HandlerAuthorisations = Nothing
        oAuth = KHNetDocumentGenerator.MyAuthorisations

        If oAuth IsNot Nothing Then
            Me.btnOpenPrecedent.Visibility = oAuth.ShowOpenPrecedents
        Else
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If

        RegCode.GetAppRegistryKey.SetValue("SetDocumentNameAndClassPinned", "False", Microsoft.Win32.RegistryValueKind.String)

    End Sub

    ''' <summary>
    ''' A WPF element can have only one parent, so the panel is removed from the top container
    ''' before being added to the tooltip; the registry is written only when the panel actually
    ''' moves.
    ''' </summary>
    Private Sub MoveDetailsToTooltip(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Me.gMatterDetails.Parent Is Me.gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(gMatterDetails)
            gMatterDetailsToolTip.Children.Add(gMatterDetails)
            RegCode.GetAppRegistryKey.SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
        End If

        Me.gMoveToTooltip.Visibility = Windows.Visibility.Collapsed
        Me.gMoveToTopOfDialog.Visibility = Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Same as MoveDetailsToTooltip in reverse: the panel moves back from the tooltip container to
    ''' the top one, and "Top" is written only when it moves.
    ''' </summary>
    Private Sub MoveDetailsToTop(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Me.gMatterDetails.Parent Is Me.gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(gMatterDetails)
            gMatterDetailsTop.Children.Add(gMatterDetails)
            RegCode.GetAppRegistryKey.SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If

        Me.gMoveToTooltip.Visibility = Windows.Visibility.Visible
        Me.gMoveToTopOfDialog.Visibility = Windows.Visibility.Collapsed
    End Sub
End Class
