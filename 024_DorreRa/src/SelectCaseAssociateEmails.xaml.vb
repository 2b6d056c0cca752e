' Lets the user pick e-mail recipients among a case's associates, either by selecting rows in a
' grid or by typing semicolon-separated addresses, and keeps the grid and the text box in step. A
' grid selection change rewrites the text box through GetCorrectedText, and a text edit reselects
' the matching grid rows; the text handler detaches both event handlers while it works, so neither
' edit echoes back. The constructor fills the grid and prefills subject and body from resources
' according to the purpose. The OK and Compose buttons run HandleAccepted, which parses the text
' into SelectedEmails and SelectedContacts and closes the window so the caller can read those
' properties.
Imports System.Windows

Public Class SelectCaseAssociateEmailsWindow
    Implements IDialog

    ''' <summary>
    ''' Chooses the resource strings and buttons set up in the constructor; Notification, and any
    ''' other value, falls to the constructor's Else branch.
    ''' </summary>
    Public Enum SCEPurpose As Integer
        FileSharing = 1
        Notification = 2
        FileSharingLinkInvite = 3
    End Enum

#Region "IDialog interface"

    ''' <summary>
    ''' Filled by HandleAccepted with one entry per address token, in text order; it stays Nothing
    ''' when no token is found.
    ''' </summary>
    Public Property SelectedEmails As List(Of String) = Nothing
    ''' <summary>
    ''' Parallel to SelectedEmails: each entry is the matching associate's NameComp, or the typed
    ''' address itself when no associate's e-mail matches it, compared case-insensitively.
    ''' </summary>
    Public Property SelectedContacts As List(Of String) = Nothing
    Public Property Subject As String
    Public Property Body As String
    ''' <summary>
    ''' Set by the button click: True for btnOk, False for btnCompose.
    ''' </summary>
    Public Property SendThroughAPI As Boolean = True
    Public Overloads Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    ''' <summary>
    ''' Starts True, so closing the window any other way reports a cancel.
    ''' </summary>
    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Public Overloads Sub HandleAccepted() Implements IDialog.HandleAccepted
        Dim vEmails As String = tbEmails.Text.Trim
        Do While vEmails.IndexOf("  ") > -1
            vEmails = vEmails.Replace("  ", " ")
        Loop
        Do While vEmails.IndexOf("; ;") > -1
            vEmails = vEmails.Replace("; ;", ";")
        Loop
        Do While vEmails.IndexOf("; ") > -1
            vEmails = vEmails.Replace("; ", ";")
        Loop
        Do While vEmails.IndexOf(" ;") > -1
            vEmails = vEmails.Replace(" ;", ";")
        Loop
        Do While vEmails.IndexOf(";;") > -1
            vEmails = vEmails.Replace(";;", ";")
        Loop

        If vEmails.Length > 0 Then
            If vEmails.Substring(0, 1) <> ";" Then
                vEmails = ";" + vEmails
            End If
        Else
            vEmails = ";"
        End If
        If vEmails.Length > 0 Then
            If vEmails.Substring(vEmails.Length - 1, 1) <> ";" Then
                vEmails = vEmails + ";"
            End If
        End If

        Dim aAssociates = CType(gAssociates.ItemsSource, List(Of CaseAssociateEmail))

        ' Walks from one separator to the next and takes the text between them. The final
        ' separator has no successor, so it gives an empty token and its -1 index ends the loop.
        Dim iSepIx As Integer = vEmails.IndexOf(";")
        Do While iSepIx > -1
            Dim vEmail As String = String.Empty
            Dim iNextIx As Integer = vEmails.IndexOf(";", iSepIx + 1)
            If iNextIx > -1 Then
                vEmail = vEmails.Substring(iSepIx + 1, iNextIx - iSepIx - 1)
            End If
            If Not String.IsNullOrEmpty(vEmail) Then
                If SelectedEmails Is Nothing Then
                    SelectedEmails = New List(Of String)
                End If
                If SelectedContacts Is Nothing Then
                    SelectedContacts = New List(Of String)
                End If
                SelectedEmails.Add(vEmail)
                ' Only the first associate whose e-mail matches supplies the contact name.
                For Each oItem As CaseAssociateEmail In aAssociates
                    If oItem.Email.ToString.ToLower = vEmail.ToLower Then
                        vEmail = oItem.NameComp
                        Exit For
                    End If
                Next
                SelectedContacts.Add(vEmail)
            End If
            iSepIx = iNextIx
        Loop

        Subject = tbSubject.Text.Trim
        Body = tbBody.Text.Trim

        ' A dialog where no address was parsed still reports Cancelled.
        Cancelled = (SelectedEmails Is Nothing)

        Me.Close()

    End Sub
    ''' <summary>
    ''' Clears SelectedEmails so a caller testing it for Nothing sees no recipients.
    ''' </summary>
    Public Overloads Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        SelectedEmails = Nothing
        Me.Close()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Overloads Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

#End Region


    ''' <summary>
    ''' sServerType and sFolderName are only used as arguments to the subject and body resource
    ''' strings.
    ''' </summary>
    Public Sub New(sCaseCode As String, sServerType As String, sFolderName As String, nPurpose As SCEPurpose)

        ' This call is required by the designer.
        InitializeComponent()

        gAssociates.ItemsSource = CaseAssociateEmail.GetCaseAssociateEmails(sCaseCode)
        ' Clearing the current item and the selection makes the dialog open with no associate
        ' chosen.
        gAssociates.CurrentItem = Nothing
        gAssociates.UnselectAll()
        AddHandler gAssociates.SelectionChanged, AddressOf gAssociates_SelectionChanged
        ' Called by hand once to set the starting text and to disable both buttons while there are
        ' no recipients. TextChanged is hooked only afterwards, so this first write of the text
        ' does not run tbEmails_TextChanged.
        gAssociates_SelectionChanged(Nothing, Nothing)
        AddHandler tbEmails.TextChanged, AddressOf tbEmails_TextChanged

        If nPurpose = SCEPurpose.FileSharing Then
            tbSubject.Text = ResCode.GetResourceString("FileSharingRequestSubject", New String() {sServerType})
            tbBody.Text = ResCode.GetResourceString("FileSharingRequestBody", New String() {sFolderName})
        ElseIf nPurpose = SCEPurpose.FileSharingLinkInvite Then
            tbSubject.Text = ResCode.GetResourceString("FileSharingLinkInviteSubject")
            tbBody.Text = ResCode.GetResourceString("FileSharingLinkInviteBody", New String() {sServerType, sFolderName})
            ' For a link invite only the Compose path is offered, and it is relabelled with the
            ' skin's OK text.
            btnOk.Visibility = Visibility.Collapsed
            btnCompose.Content = KHSkins.KHSkin.GetResourceString("OkButton")
        Else
            tbSubject.Text = ResCode.GetResourceString("FileSharingNotificationSubject", New String() {sServerType})
            tbBody.Text = ResCode.GetResourceString("FileSharingNotificationBody", New String() {sFolderName})
        End If

        dcLoad.DoLoaded(Me)

    End Sub

    ''' <summary>
    ''' Rebuilds the text box from the current selection. Assigning the text can raise
    ''' tbEmails_TextChanged, which detaches this handler before it reselects rows, so the two
    ''' handlers do not recurse.
    ''' </summary>
    Private Sub gAssociates_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs)
        tbEmails.Text = GetCorrectedText()
        If String.IsNullOrEmpty(tbEmails.Text) Then
            btnOk.IsEnabled = False
            btnCompose.IsEnabled = False
        Else
            btnOk.IsEnabled = True
            btnCompose.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the typed non-associate addresses in their original order, followed by the e-mails
    ''' of the selected associates in selection order, with no leading or trailing semicolon.
    ''' </summary>
    Private Function GetCorrectedText()
        Dim vEmails As String = tbEmails.Text.Trim
        Do While vEmails.IndexOf("  ") > -1
            vEmails = vEmails.Replace("  ", " ")
        Loop
        Do While vEmails.IndexOf("; ;") > -1
            vEmails = vEmails.Replace("; ;", ";")
        Loop
        Do While vEmails.IndexOf("; ") > -1
            vEmails = vEmails.Replace("; ", ";")
        Loop
        Do While vEmails.IndexOf(" ;") > -1
            vEmails = vEmails.Replace(" ;", ";")
        Loop
        Do While vEmails.IndexOf(";;") > -1
            vEmails = vEmails.Replace(";;", ";")
        Loop

        If vEmails.Length > 0 Then
            If vEmails.Substring(0, 1) <> ";" Then
                vEmails = ";" + vEmails
            End If
        Else
            vEmails = ";"
        End If
        If vEmails.Length > 0 Then
            If vEmails.Substring(vEmails.Length - 1, 1) <> ";" Then
                vEmails = vEmails + ";"
            End If
        End If

        Dim aAssociates = CType(gAssociates.ItemsSource, List(Of CaseAssociateEmail))
        For Each oItem As CaseAssociateEmail In aAssociates
            Dim wAux = vEmails.IndexOf(";" + oItem.Email + ";", 0, StringComparison.InvariantCultureIgnoreCase)
            If wAux > -1 Then
                vEmails = vEmails.Substring(0, vEmails.IndexOf(";" + oItem.Email + ";", 0, StringComparison.InvariantCultureIgnoreCase) + 1) +
                         vEmails.Substring(vEmails.IndexOf(";" + oItem.Email + ";", 0, StringComparison.InvariantCultureIgnoreCase) +
                                           (";" + oItem.Email).Length + 1)
            End If
        Next
        If gAssociates.SelectedItems IsNot Nothing Then
            For i As Integer = 0 To gAssociates.SelectedItems.Count - 1
                Dim vAssociate As CaseAssociateEmail = Nothing
                Try
                    ' Rows that are not CaseAssociateEmail, or that fail to read, are skipped.
                    vAssociate = TryCast(gAssociates.SelectedItems(i), CaseAssociateEmail)
                Catch
                End Try
                If vAssociate IsNot Nothing Then
                    If vEmails.IndexOf(";" + vAssociate.Email + ";", 0, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                        vEmails = vEmails + vAssociate.Email + ";"
                    End If
                End If
            Next
        End If

        ' Strips the wrapping semicolons again, so an empty list returns an empty string.
        Do While vEmails.Length > 0
            If vEmails.Substring(0, 1) = ";" Then
                vEmails = vEmails.Substring(1)
            Else
                Exit Do
            End If
        Loop
        Do While vEmails.Length > 0
            If vEmails.Substring(vEmails.Length - 1, 1) = ";" Then
                vEmails = vEmails.Substring(0, vEmails.Length - 1)
            Else
                Exit Do
            End If
        Loop

        Return vEmails

    End Function

    ''' <summary>
    ''' Reselects the grid rows from the typed addresses. Both handlers are detached first, so the
    ''' unselect and the Add calls below do not rewrite the text mid-parse.
    ''' </summary>
    Private Sub tbEmails_TextChanged(sender As Object, e As Windows.Controls.TextChangedEventArgs)
        RemoveHandler tbEmails.TextChanged, AddressOf tbEmails_TextChanged
        RemoveHandler gAssociates.SelectionChanged, AddressOf gAssociates_SelectionChanged
        gAssociates.UnselectAll()

        Dim vEmails As String = tbEmails.Text.Trim
        Do While vEmails.IndexOf("  ") > -1
            vEmails = vEmails.Replace("  ", " ")
        Loop
        Do While vEmails.IndexOf("; ;") > -1
            vEmails = vEmails.Replace("; ;", ";")
        Loop
        Do While vEmails.IndexOf("; ") > -1
            vEmails = vEmails.Replace("; ", ";")
        Loop
        Do While vEmails.IndexOf(" ;") > -1
            vEmails = vEmails.Replace(" ;", ";")
        Loop
        Do While vEmails.IndexOf(";;") > -1
            vEmails = vEmails.Replace(";;", ";")
        Loop

        If vEmails.Length > 0 Then
            If vEmails.Substring(0, 1) <> ";" Then
                vEmails = ";" + vEmails
            End If
        Else
            vEmails = ";"
        End If
        If vEmails.Length > 0 Then
            If vEmails.Substring(vEmails.Length - 1, 1) <> ";" Then
                vEmails = vEmails + ";"
            End If
        End If

        ' Uses the same token walk as HandleAccepted; every associate whose e-mail matches a token
        ' is added to the selection.
        Dim aAssociates = CType(gAssociates.ItemsSource, List(Of CaseAssociateEmail))

        Dim iSepIx As Integer = vEmails.IndexOf(";")
        Do While iSepIx > -1
            Dim vAux As String = String.Empty
            Dim iNextIx As Integer = vEmails.IndexOf(";", iSepIx + 1)
            If iNextIx > -1 Then
                vAux = vEmails.Substring(iSepIx + 1, iNextIx - iSepIx - 1)
            End If
            If Not String.IsNullOrEmpty(vAux) Then
                For Each oItem As CaseAssociateEmail In aAssociates
                    If oItem.Email.ToString.ToLower = vAux.ToLower Then
                        gAssociates.SelectedItems.Add(oItem)
                    End If
                Next
            End If
            iSepIx = iNextIx
        Loop

        ' The selection handler is back before the text is rewritten, but TextChanged stays
        ' detached until the end, so rewriting tbEmails cannot start this handler again.
        AddHandler gAssociates.SelectionChanged, AddressOf gAssociates_SelectionChanged

        ' Rewrites the text only when the corrected form differs, such as different spacing,
        ' letter case or order.
        If vEmails.Trim(";"c) <> GetCorrectedText() Then
            tbEmails.Text = GetCorrectedText()
        End If

        If String.IsNullOrEmpty(GetCorrectedText()) Then
            btnOk.IsEnabled = False
            btnCompose.IsEnabled = False
        Else
            btnOk.IsEnabled = True
            btnCompose.IsEnabled = True
        End If

        AddHandler tbEmails.TextChanged, AddressOf tbEmails_TextChanged
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click, btnCompose.Click
        ' With an empty subject or body the click does nothing and the dialog stays open.
        If tbSubject.Text.Trim <> String.Empty AndAlso tbBody.Text.Trim <> String.Empty Then
            If sender Is btnOk Then
                SendThroughAPI = True
            Else
                SendThroughAPI = False
            End If
            HandleAccepted()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

End Class
