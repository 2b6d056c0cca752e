Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHWPFMatSearch
Imports System.Xml
Imports System.Data.SqlClient
Imports EvlavelData

Partial Public Class MatterSelector
    Inherits UserControl

    ''' <summary>
    ''' Window that is armed while the popup is open and the mouse has left the list. Its next mouse
    ''' move puts the committed matter back in the box and closes the popup. Setting it to Nothing
    ''' unhooks that handler, because the field is WithEvents.
    ''' </summary>
    Private WithEvents m_oME As Window

    ''' <summary>
    ''' Last committed matter code. It differs from txtCaseCode.Text while the user is still typing.
    ''' </summary>
    Private msCurrentMatter As String

    'Event raised when the matter is changed, other parts find out about the matter changing this way
    Public Event NewMatterSelected(ByVal sMatterCode As String)
    ''' <summary>
    ''' Raised once for each dropdown row that is kept. bPass arrives True and a handler can set it
    ''' False to hide the row.
    ''' </summary>
    Public Event MatterFilter(oMatter As MatterListEntry, ByRef bPass As Boolean)
    ''' <summary>
    ''' Raised before the advanced dialog and the previous/next buttons only. Picks from the
    ''' dropdown do not raise it.
    ''' </summary>
    Public Event AboutToSelectMatter()
    ''' <summary>
    ''' True after the previous/next buttons. Typing, a list pick or the advanced dialog sets it
    ''' back to False.
    ''' </summary>
    Public Property UsingCycleButtons As Boolean

    'Timer used to reload the dropdown
    Private WithEvents oReloadDropdown As System.Windows.Forms.Timer

    Public Property AllowClosedMatters As Boolean
        Get
            Return mbAllowClosedMatters
        End Get
        Set(value As Boolean)
            mbAllowClosedMatters = value
        End Set
    End Property

    Public Property ShowOpenClosedOptions As Boolean
        Get
            Return mbShowOpenClosedOptions
        End Get
        Set(value As Boolean)
            mbShowOpenClosedOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Raises NewMatterSelected even when the matter has not changed.
    ''' </summary>
    Public Sub ForceNewMatterSelected()
        'This will force a new matter selected event to be raised and not do the standard checks on whether its the same as the old one etc
        Timerpostdaypage()

        RaiseEvent NewMatterSelected(msCurrentMatter)
    End Sub

    Private msCurrentContactCode As String
    Public Property ContactCode As String
        Get
            Return msCurrentContactCode
        End Get
        Set(value As String)
            ' An empty value takes the client code from the matter code, the part before the first
            ' "/". For example "ABC001/0003" gives "ABC001", and a code with no "/" is used whole.
            If String.IsNullOrEmpty(value) Then
                'If no contact code passed in then use the matter code to work out who the contact is

                If Not String.IsNullOrEmpty(msCurrentMatter) Then
                    If msCurrentMatter.IndexOf("/") > -1 Then
                        msCurrentContactCode = msCurrentMatter.Substring(0, msCurrentMatter.IndexOf("/"))
                    Else
                        msCurrentContactCode = msCurrentMatter
                    End If

                Else
                    msCurrentContactCode = ""
                End If
            Else
                msCurrentContactCode = value
            End If
        End Set
    End Property

    Private moContact As ContactInfo
    Public Property Contact As ContactInfo
        Get
            ' Loaded lazily and cached. Every path that changes the matter resets moContact to
            ' Nothing so the next read fetches the new client.
            If moContact Is Nothing Then
                moContact = ContactInfo.GetContact(msCurrentContactCode)
            End If
            Return moContact
        End Get
        Set(value As ContactInfo)
            moContact = value
            If value Is Nothing Then
                msCurrentContactCode = ""
            Else
                msCurrentContactCode = moContact.Code
            End If
        End Set
    End Property

    Public Property ShowCaseLabel As Boolean
        Get
            Return (lblCaseLabel.Visibility = Visibility.Visible)
        End Get
        Set(value As Boolean)
            If value Then
                lblCaseLabel.Visibility = Visibility.Visible
            Else
                lblCaseLabel.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property CurrentMatter As String
        Get
            Return msCurrentMatter
        End Get
        Set(value As String)
            ' Only the code and the box change. The contact code, the cached contact and the
            ' dropdown keep their values, and no event is raised.
            msCurrentMatter = value

            Try
                txtCaseCode.Text = value
            Catch
            End Try
        End Set
    End Property

    Private Sub txtCaseCode_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtCaseCode.KeyUp
        ' If background work is running, wait for it. If it is still running after the wait,
        ' ignore this input.
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        UsingCycleButtons = False

        'Kill all timers
        Globals.oMainWindow.KillMyTimers(True)

        'DO NOT REMOVE THIS IT STOPS MEMORY LEAKING
        If Not (oReloadDropdown Is Nothing) Then
            oReloadDropdown.Stop()
            oReloadDropdown.Enabled = False
            oReloadDropdown = Nothing
        End If

        ' Down moves focus into the dropdown instead of searching, so the arrow keys carry on
        ' inside the list.
        If e.Key = Key.Down Then
            If lvMatters.SelectedItems.Count = 0 Then
                Try
                    lvMatters.SelectedIndex = 0
                Catch
                End Try
            End If
            If lvMatters.Items.Count > 0 Then
                lvMatters.Focus()
                Try
                    ' The container can be Nothing if the list has not been generated yet. The
                    ' failed Focus call is then swallowed.
                    Dim FirstItem As ListViewItem = TryCast(lvMatters.ItemContainerGenerator.ContainerFromIndex(0), ListViewItem)
                    FirstItem.Focus()
                Catch
                End Try

            End If
        Else
            Select Case e.Key
                Case Key.PageUp, Key.PageDown, Key.Left, Key.Up, Key.Right, Key.Down
                    'DO NOTHING'
                    Exit Sub
                Case Key.LWin, Key.RWin, Key.LeftShift, Key.RightShift, Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt
                    'DO NOTHING'
                    Exit Sub
                Case Else
                    ' Keys released while Ctrl is held, such as Ctrl+V, do not start a search.
                    If Not Keyboard.IsKeyDown(Key.LeftCtrl) AndAlso Not Keyboard.IsKeyDown(Key.RightCtrl) Then
                        If ClosingDown = False Then
                            If Not UseEnterInSearches Then
                                ' The WinForms timer acts as a debounce: the search runs 700 ms
                                ' after the last key, or almost at once for Return. DoDropdown
                                ' stops it on the first tick so it fires only once.
                                oReloadDropdown = New System.Windows.Forms.Timer
                                If e.Key = Key.Return Then
                                    oReloadDropdown.Interval = 10
                                Else
                                    oReloadDropdown.Interval = 700
                                End If
                                oReloadDropdown.Start()
                            Else
                                ' With UseEnterInSearches set, typing alone never searches. Only
                                ' Return searches, and it does so immediately.
                                If e.Key = Key.Return Then
                                    'Do quick search
                                    Call DoDropdown()
                                End If
                            End If

                        End If
                    End If
            End Select
        End If
    End Sub

    Private Sub MatterSelector_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Caps what can be typed at the configured matter code length.
        txtCaseCode.MaxLength = Globals.MatterCodeSize


        ' The skin is optional. Without it the sizes from the XAML stay in effect.
        Dim mySkin As KHSkins.AppSkin = Nothing
        If Not Application.Current Is Nothing Then
            If Not Application.Current.Resources Is Nothing Then
                If Application.Current.Resources.Contains("MyAppSkin") Then
                    Try
                        mySkin = TryCast((Application.Current.Resources("MyAppSkin")), KHSkins.AppSkin)
                    Catch
                    End Try
                End If
            End If
        End If

        If Not mySkin Is Nothing Then
            Me.FontSize = mySkin.DefaultFontSize
            txtCaseCode.Height = mySkin.DefaultTextBoxHeight
            btnPrevious.Width = mySkin.SubHeaderFontSize
            btnPrevious.Height = mySkin.DefaultTextBoxHeight
            btnPreviousImage.Width = mySkin.DefaultFontSize
            btnPreviousImage.Height = mySkin.DefaultFontSize
            btnNext.Width = mySkin.SubHeaderFontSize
            btnNext.Height = mySkin.DefaultTextBoxHeight
            btnNextImage.Width = mySkin.DefaultFontSize
            btnNextImage.Height = mySkin.DefaultFontSize
            btnAdvanced.Width = mySkin.DefaultTextBoxHeight
            btnAdvanced.Height = mySkin.DefaultTextBoxHeight
        End If

    End Sub

    Private Sub m_oME_MouseMove(sender As Object, e As MouseEventArgs) Handles m_oME.MouseMove
        m_oME = Nothing
        txtCaseCode.Text = msCurrentMatter
        pRecentMatterList.IsOpen = False
    End Sub

    Private Sub gMatterSelector_MouseLeave(sender As Object, e As MouseEventArgs) Handles gMatterSelector.MouseLeave
        e.Handled = True
    End Sub

    Private Sub gMatterSelector_MouseMove(sender As Object, e As MouseEventArgs) Handles gMatterSelector.MouseMove
    End Sub

    Private Sub lvMatters_KeyUp(sender As Object, e As KeyEventArgs) Handles lvMatters.KeyUp
        UsingCycleButtons = False

        ' Space and Enter commit the highlighted row the same way a mouse click does.
        If e.Key = Key.Space Or e.Key = Key.Enter Or e.Key = Key.Return Then
            ' Disarms the mouse-move revert so the pick is not undone.
            m_oME = Nothing

            pRecentMatterList.IsOpen = False

            If lvMatters.SelectedIndex > -1 Then
                Dim oItem As MatterListEntry = CType(lvMatters.SelectedItem, MatterListEntry)

                msCurrentMatter = oItem.Matter
                msCurrentContactCode = oItem.ClientCode
                moContact = Nothing
                txtCaseCode.Text = oItem.Matter

                Timerpostdaypage()

                RaiseEvent NewMatterSelected(msCurrentMatter)
            End If
        End If
    End Sub

    Private Sub lvMatters_MouseLeave(sender As Object, e As MouseEventArgs) Handles lvMatters.MouseLeave
        ' Arms the revert only while the popup is open. It does not re-arm if it is already armed.
        If pRecentMatterList.IsOpen AndAlso m_oME Is Nothing Then
            m_oME = Window.GetWindow(Me)
        End If
        e.Handled = True
    End Sub

    Private Sub lvMatters_MouseMove(sender As Object, e As MouseEventArgs) Handles lvMatters.MouseMove
    End Sub

    Private Sub lvMatters_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.MouseUp
        UsingCycleButtons = False

        m_oME = Nothing

        pRecentMatterList.IsOpen = False

        If lvMatters.SelectedIndex > -1 Then
            Dim oItem As MatterListEntry = CType(lvMatters.SelectedItem, MatterListEntry)

            msCurrentMatter = oItem.Matter
            msCurrentContactCode = oItem.ClientCode
            moContact = Nothing
            txtCaseCode.Text = oItem.Matter

            Timerpostdaypage()

            RaiseEvent NewMatterSelected(msCurrentMatter)
        End If
    End Sub

    Private Sub btnAdvanced_Click(sender As Object, e As RoutedEventArgs) Handles btnAdvanced.Click
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        Dim oItem As KHWPFMatSearch.MatterListEntry = Nothing
        Dim fm As MatterSelectDialog
        Dim bCancelled As Boolean

        RaiseEvent AboutToSelectMatter()
        UsingCycleButtons = False

        'Kill all timers
        Globals.oMainWindow.KillMyTimers(True)

        fm = New MatterSelectDialog
        ' The open/closed choice is offered only when both flags are set.
        fm.ShowOpenClosedOptions = mbShowOpenClosedOptions And mbAllowClosedMatters
        fm.Owner = Window.GetWindow(Me)
        fm.ShowDialog()

        ' The result and the chosen item are read before the dialog is disposed.
        bCancelled = fm.Cancelled

        If Not bCancelled Then
            oItem = fm.oSelectedItem
        End If

        fm.Dispose()
        fm = Nothing

        If bCancelled Then
            Exit Sub
        End If

        msCurrentMatter = oItem.Matter
        msCurrentContactCode = oItem.ClientCode
        moContact = Nothing
        txtCaseCode.Text = oItem.Matter

        Timerpostdaypage()

        RaiseEvent NewMatterSelected(msCurrentMatter)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        Dim oData As DataTable
        Dim sCode As String
        Dim sClientCode As String

        RaiseEvent AboutToSelectMatter()
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        UsingCycleButtons = True

        oData = Nothing
        sCode = ""
        sClientCode = ""

        Try
            ' The lookup is driven by the text in the box, not msCurrentMatter, together with the
            ' handler's privilege level. A failed call or an empty result leaves everything
            ' unchanged.
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetNextMatter", {txtCaseCode.Text, CurrentUser.mnCurrentHandlerPrivileges.ToString()}).Tables(0)
        Catch
            Exit Sub
        End Try

        If Not oData Is Nothing Then
            If oData.Rows.Count = 0 Then
                oData.Dispose()
                oData = Nothing
                Exit Sub
            End If

            Try
                sCode = oData.Rows(0).Item("CODE")
                sClientCode = oData.Rows(0).Item("ClientCode")
            Catch
                Try
                    oData.Dispose()
                    oData = Nothing
                    Exit Sub
                Catch
                End Try
            End Try

            oData.Dispose()
            oData = Nothing

            ' From here on, if the wait after background work times out, the later steps are
            ' skipped. The box and the fields may then already hold the new matter without
            ' NewMatterSelected having been raised.
            msCurrentMatter = sCode
            msCurrentContactCode = sClientCode
            moContact = Nothing
            txtCaseCode.Text = sCode

            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If
            Timerpostdaypage()
            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If

            RaiseEvent NewMatterSelected(msCurrentMatter)

            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If
            Globals.oMainWindow.MainSideMenu.RefreshDataContext()
        End If
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnPrevious.Click
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        Dim oData As DataTable
        Dim sCode As String
        Dim sClientCode As String

        RaiseEvent AboutToSelectMatter()
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        UsingCycleButtons = True

        oData = Nothing
        sCode = ""
        sClientCode = ""

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetPreviousMatter", {txtCaseCode.Text, CurrentUser.mnCurrentHandlerPrivileges.ToString()}).Tables(0)
        Catch
            Exit Sub
        End Try

        If Not oData Is Nothing Then
            If oData.Rows.Count = 0 Then
                oData.Dispose()
                oData = Nothing
                Exit Sub
            End If

            Try
                sCode = oData.Rows(0).Item("CODE")
                sClientCode = oData.Rows(0).Item("ClientCode")
            Catch
                Try
                    oData.Dispose()
                    oData = Nothing
                    Exit Sub
                Catch
                End Try
            End Try

            oData.Dispose()
            oData = Nothing

            msCurrentMatter = sCode
            msCurrentContactCode = sClientCode
            moContact = Nothing
            txtCaseCode.Text = sCode

            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If
            Timerpostdaypage()
            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If

            RaiseEvent NewMatterSelected(msCurrentMatter)

            If Threaders.IsThreading Then
                ThreadingPleaseWait.DoThreadingPleaseWait()
                If Threaders.IsThreading Then Exit Sub
            End If
            Globals.oMainWindow.MainSideMenu.RefreshDataContext()
        End If
    End Sub

    Private Sub Timerpostdaypage()
        If Globals.oMainWindow.moCurrentMatter.DoNotRaiseCurrentMatterChangedEvent Then
        End If
    End Sub

    Private Sub txtCaseCode_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCaseCode.LostFocus
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Exit Sub
        End If

        Dim gList As List(Of MatterListEntry)
        Dim bTabbed As Boolean

        ' ItemsSource is only ever Nothing or the List built by DoDropdown.
        gList = CType(lvMatters.ItemsSource, List(Of MatterListEntry))
        bTabbed = Keyboard.IsKeyDown(Key.Tab)

        If gList Is Nothing Then
            pRecentMatterList.IsOpen = False
        ElseIf gList.Count = 1 Then
            Call FWDoEvents() 'This is to ensure that if the client has closed the window it doesn't carry on

            If ClosingDown Then
                Try
                    'DO NOT REMOVE THIS LINE 
                    Globals.oMainWindow.KillMyTimers(True)
                Catch ex As Exception
                End Try
            Else
                ' No event is raised when the match is already the current matter.
                If Not msCurrentMatter = gList(0).Matter Then
                    pRecentMatterList.IsOpen = False

                    msCurrentMatter = gList(0).Matter
                    msCurrentContactCode = gList(0).ClientCode
                    moContact = Nothing
                    txtCaseCode.Text = msCurrentMatter

                    Timerpostdaypage()
                    RaiseEvent NewMatterSelected(msCurrentMatter)
                End If
            End If
        Else
            If gList.Count = 0 Then
                pRecentMatterList.IsOpen = False
            Else
                ' With several matches, only Tab commits one: the first row, which is the lowest
                ' code given the ascending order requested. Other ways of leaving the box leave
                ' the popup as it is.
                If bTabbed Then
                    Call FWDoEvents() 'This is to ensure that if the client has closed the window it doesn't carry on
                    If ClosingDown Then
                        Try

                            'DO NOT REMOVE THIS LINE
                            Globals.oMainWindow.KillMyTimers(True)
                        Catch ex As Exception
                        End Try
                    Else

                        If Not msCurrentMatter = gList(0).Matter Then
                            pRecentMatterList.IsOpen = False

                            msCurrentMatter = gList(0).Matter
                            msCurrentContactCode = gList(0).ClientCode
                            moContact = Nothing
                            txtCaseCode.Text = msCurrentMatter
                            Timerpostdaypage()

                            RaiseEvent NewMatterSelected(msCurrentMatter)
                        Else
                            pRecentMatterList.IsOpen = False
                            txtCaseCode.Text = msCurrentMatter
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private mbShowOpenClosedOptions As Boolean = True
    Private mbAllowClosedMatters As Boolean = True

    Public Sub New()
        InitializeComponent()
        ' The label text is read once, at construction.
        lblCaseLabel.Text = Globals.CaseLabel & ":"
    End Sub

    Private Sub oReloadDropdown_Tick(sender As Object, e As EventArgs) Handles oReloadDropdown.Tick
        Call DoDropdown()
    End Sub

    Private Sub DoDropdown()
        Dim oDS As DataSet = Nothing
        Dim oNewMatter As MatterListEntry = Nothing
        Dim xmlDoc As XmlDocument
        Dim xmlElem As XmlElement
        Dim xmlAttr As XmlAttribute

        ' Stops the one-shot timer before the query so it cannot tick again while the search runs.
        If Not (oReloadDropdown Is Nothing) Then
            oReloadDropdown.Stop()
            oReloadDropdown.Enabled = False
            oReloadDropdown = Nothing
        End If


        ' An empty box, or a search that fails before any row is added, opens the popup with an
        ' empty list.
        Dim oFinalList As New List(Of MatterListEntry)
        If txtCaseCode.Text <> "" Then
            Try
                xmlDoc = New XmlDocument
                xmlElem = xmlDoc.CreateElement("search")
                xmlDoc.AppendChild(xmlElem)

                xmlAttr = xmlDoc.CreateAttribute("closed")
                xmlAttr.Value = "B"
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                xmlAttr = xmlDoc.CreateAttribute("howmany")
                xmlAttr.Value = "50"
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                xmlAttr = xmlDoc.CreateAttribute("handler")
                xmlAttr.Value = CurrentUser.msCurrentHandler
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                xmlAttr = xmlDoc.CreateAttribute("which")
                xmlAttr.Value = "2"
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                xmlAttr = xmlDoc.CreateAttribute("orderby")
                xmlAttr.Value = "Code"
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                xmlAttr = xmlDoc.CreateAttribute("order")
                xmlAttr.Value = "ASC"
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                Dim sMatterCode As String = ""
                sMatterCode = txtCaseCode.Text

                'Set searchonlycode to yes if we see a / 
                Dim sFirstPart As String
                Dim sSecondPart As String
                ' A "/" switches to a code-only search with wildcards around each side. For
                ' example "AB/12" becomes "%AB%/%12%", "/12" becomes "%/%12%" and "AB/" becomes
                ' "%AB%/%". Without a "/" the text is sent as typed.
                If sMatterCode.IndexOf("/") > -1 Then

                    sFirstPart = sMatterCode.Substring(0, sMatterCode.IndexOf("/"))
                    sSecondPart = sMatterCode.Substring(sMatterCode.IndexOf("/") + 1)
                    If Not sFirstPart = "" Then
                        sFirstPart = "%" & sFirstPart
                    End If
                    sFirstPart &= "%"
                    If Not sSecondPart = "" Then
                        sSecondPart = "%" & sSecondPart
                    End If
                    sSecondPart &= "%"
                    sMatterCode = sFirstPart & "/" & sSecondPart
                    xmlAttr = xmlDoc.CreateAttribute("searchonlycode")
                    xmlAttr.Value = "yes"
                    xmlElem.Attributes.SetNamedItem(xmlAttr)
                End If

                xmlAttr = xmlDoc.CreateAttribute("search")
                xmlAttr.Value = sMatterCode
                xmlElem.Attributes.SetNamedItem(xmlAttr)

                oDS = DBCode.FillDataSetWithoutTransactionStayConnected("XMLMatterSearch", {xmlDoc.OuterXml})

                If Not oDS Is Nothing Then
                    For Each oRow As Object In oDS.Tables(0).Rows
                        ' When closed matters are not allowed, rows with Closed = "Y" are dropped
                        ' before MatterFilter sees them.
                        If mbAllowClosedMatters = True Or oRow.Item("Closed") <> "Y" Then
                            oNewMatter = New MatterListEntry


                            oNewMatter.Description = oRow.Item("Description")
                            oNewMatter.Address = oRow.Item("Address")
                            oNewMatter.ClientCode = oRow.Item("ClientCode")
                            oNewMatter.Dept = oRow.Item("DepartmentCode")
                            oNewMatter.DeptDescription = oRow.Item("Dept")
                            oNewMatter.FE = oRow.Item("FeeCode")
                            oNewMatter.FEDescription = oRow.Item("FeeEarner")
                            oNewMatter.Matter = oRow.Item("Code")
                            oNewMatter.Name = oRow.Item("Name")
                            oNewMatter.OldRef = oRow.Item("OldRef")
                            oNewMatter.Team = oRow.Item("FeeEarnerTeam")
                            oNewMatter.TeamDescription = oRow.Item("TeamName")
                            oNewMatter.User1 = oRow.Item("User1")
                            oNewMatter.User2 = oRow.Item("User2")
                            oNewMatter.User3 = oRow.Item("User3")

                            oNewMatter.Closed = oRow.Item("Closed")
                            If oNewMatter.Closed = "Y" Then
                                oNewMatter.IsMatterClosed = Visibility.Visible
                            Else
                                oNewMatter.IsMatterClosed = Visibility.Collapsed
                            End If

                            ' With no MatterFilter handlers, every row is kept.
                            Dim bPass As Boolean = True
                            RaiseEvent MatterFilter(oNewMatter, bPass)

                            If bPass Then
                                oFinalList.Add(oNewMatter)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        End If

        ' Cleared first, so an exact match leaves the list empty and LostFocus then only closes
        ' the popup.
        lvMatters.ItemsSource = Nothing

        If Not oFinalList Is Nothing AndAlso oFinalList.Count > 0 Then
            Dim ctr As Integer
            For ctr = 0 To oFinalList.Count - 1
                ' A case-insensitive exact match commits the text as typed and skips the popup,
                ' raising the event even if the matter is unchanged.
                If oFinalList(ctr).Matter.ToString.ToLower = txtCaseCode.Text.ToLower Then
                    msCurrentMatter = txtCaseCode.Text
                    msCurrentContactCode = oFinalList(ctr).ClientCode
                    moContact = Nothing
                    ForceNewMatterSelected()
                    Exit Sub
                End If
            Next

        End If

        lvMatters.ItemsSource = oFinalList
        pRecentMatterList.IsOpen = True


    End Sub

End Class
