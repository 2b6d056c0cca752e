' A WPF user control that previews one document at a time inside the gPreview grid, using a
' WebBrowser for most files and a MoonPdfPanel for PDFs when UseAdobe is off. PreviewFile records
' the request and starts a one-shot idle timer. Its Tick handler copies, downloads or fetches
' (through IManageHandler) the source into the instance's temp folder, picks a viewer by URL
' scheme and extension, and calls GetPreviewDoc. GetPreviewDoc usually turns the copy into a
' sibling ".html" file and returns a URI for the browser. When SearchText holds terms, GetFileHits
' and SetHit rewrite that HTML so each match is wrapped in numbered Hit anchors with previous and
' next links. UI clicks, a second refocus timer and the AmIVisible question reach the host through
' the public events.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports MoonPdfLib

''' <summary>
''' Each instance owns one temp folder, created in New and reused for every preview. The control
''' keeps the details of the last request so that reloads, searches and the open icon can reuse
''' them. Dispose stops both timers and removes the hosted viewers.
''' </summary>
Public Class PreviewControl

    Implements IDisposable

    ''' <summary>
    ''' One-shot loader timer. PreviewFile and ForceReload replace it with a fresh 500 ms
    ''' ApplicationIdle timer, and its Tick stops and drops it before loading. A burst of
    ''' PreviewFile calls therefore produces a single load of the last request. Because the field is
    ''' WithEvents, setting it to Nothing also detaches the Tick handler.
    ''' </summary>
    Private WithEvents mdtPreviewTimer As DispatcherTimer
    ''' <summary>
    ''' Repeats every 500 ms after a PDF has been routed to the browser with UseAdobe set, raising
    ''' Refocus. It stops when mnRefocusCounter runs out, when the mouse pointer is over the
    ''' browser, or when the browser has no presentation source.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As DispatcherTimer
    ''' <summary>
    ''' Ticks left for the refocus timer. The Tick handler sets it to 20, and the timer stops on the
    ''' tick that finds it at 0, so Refocus is raised 21 times unless the timer is stopped earlier.
    ''' </summary>
    Private mnRefocusCounter As Integer

    ''' <summary>
    ''' The navigation, dock, pin and check-box events are raised directly from UI handlers and
    ''' carry no state; Refocus comes from the refocus timer.
    ''' </summary>
    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()
    Public Event CheckedPreviewDocument()
    Public Event UncheckedPreviewDocument()
    Public Event DockToggle()
    Public Event Refocus()
    Public Event PinThis()
    Public Event UnpinThis()
    ''' <summary>
    ''' Carries the stored request as it was passed to PreviewFile, except that msPreviewDoc may
    ''' have been replaced by a fetched local path during the Tick.
    ''' </summary>
    Public Event OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer)
    ''' <summary>
    ''' PreviewFile raises this with bVisible preset to True. A handler can set it to False to defer
    ''' loading; the document details are still stored, and ForceReload can start the load later.
    ''' </summary>
    Public Event AmIVisible(ByRef bVisible As Boolean)

    ''' <summary>
    ''' Details of the current request. PreviewFile overwrites them, the Tick may replace
    ''' msPreviewDoc with a fetched local path, and SearchInDoc, the search menu and the open icon
    ''' reuse them.
    ''' </summary>
    Private msPreviewDoc As String = ""
    Private msPreviewIMDocID As String = ""
    Private msPreviewDocName As String = ""
    Private msPreviewDocType As String = ""
    Private mnPreviewTrackReference As Integer

    ''' <summary>
    ''' Per-instance working folder from Globals.CreateATempFolder. Copied sources, downloaded files
    ''' and the generated .html and .txt sidecars are kept here.
    ''' </summary>
    Private msTempFolder As String = ""

    ''' <summary>
    ''' Shared, so setting UseAdobe on one control changes how PDFs are previewed by all instances
    ''' on their next load.
    ''' </summary>
    Private Shared mbUseAdobe As Boolean
    ''' <summary>
    ''' Set by GetPreviewDoc when the previewed file has a PDF extension. The Tick reads it to
    ''' decide whether to start the refocus timer.
    ''' </summary>
    Private mbIsPDF As Boolean
    ''' <summary>
    ''' Apart from the property itself, only the Loaded handler reads this to choose between the
    ''' dock-in and dock-out icons. Changing IsDocked after loading has no visual effect until
    ''' Loaded runs again.
    ''' </summary>
    Private mbIsDocked As Boolean
    Public Property IsDocked() As Boolean
        Get
            Return mbIsDocked
        End Get
        Set(ByVal value As Boolean)
            mbIsDocked = value
        End Set
    End Property

    ''' <summary>
    ''' A preview that is already showing keeps its viewer until it is reloaded after this changes.
    ''' </summary>
    Public Shared Property UseAdobe() As Boolean
        Get
            Return mbUseAdobe
        End Get
        Set(value As Boolean)
            mbUseAdobe = value
        End Set
    End Property
    ''' <summary>
    ''' With this on, Loaded hides the next and previous buttons and the open icon, and hovering
    ''' over the header shows them again.
    ''' </summary>
    Public Property AutoShowNavigationButtons() As Boolean = False
    Public Property ShowActionDetails() As Boolean = False
    Public Property showCheckPreviewDocument() As Boolean = False
    ''' <summary>
    ''' Search terms to highlight. PreviewFile copies them into the search box, GetPreviewDoc passes
    ''' them to the browser's PDF view as a #search fragment, and GetFileHits marks them in
    ''' generated HTML. Nothing or an empty list means no highlighting.
    ''' </summary>
    Public Property SearchText() As List(Of String)
    Private mbShowSearchBox As Boolean
    Private mbReload As Boolean
    ''' <summary>
    ''' The Show... setters store the flag first and then update the named element inside a Try. If
    ''' the element cannot be reached, the exception is swallowed and only the field changes.
    ''' </summary>
    Public Property ShowSearchBox() As Boolean
        Get
            Return mbShowSearchBox
        End Get
        Set(ByVal value As Boolean)
            mbShowSearchBox = value
            Try
                If mbShowSearchBox Then
                    gSearch.Visibility = Windows.Visibility.Visible
                Else
                    gSearch.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property
    Private mbShowDockIcon As Boolean = True
    Public Property ShowDockIcon() As Boolean
        Get
            Return mbShowDockIcon
        End Get
        Set(ByVal value As Boolean)
            mbShowDockIcon = value
            Try
                If mbShowDockIcon Then
                    gDock.Visibility = Windows.Visibility.Visible
                Else
                    gDock.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mbShowOpenIcon As Boolean = True
    Public Property ShowOpenIcon() As Boolean
        Get
            Return mbShowOpenIcon
        End Get
        Set(ByVal value As Boolean)
            mbShowOpenIcon = value
            Try
                If mbShowOpenIcon Then
                    gOpenDoc.Visibility = Windows.Visibility.Visible
                Else
                    gOpenDoc.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mbShowPinIcon As Boolean = False
    Public Property ShowPinIcon() As Boolean
        Get
            Return mbShowPinIcon
        End Get
        Set(ByVal value As Boolean)
            mbShowPinIcon = value
            Try
                If value Then
                    gPin.Visibility = Windows.Visibility.Visible
                Else
                    gPin.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property
    Private mbPinned As Boolean = False
    ''' <summary>
    ''' Swaps which of the two pin icons is visible. Unlike the Show... setters, there is no Try
    ''' here, so this setter relies on iPinSet and iUnPin existing.
    ''' </summary>
    Public Property Pinned() As Boolean
        Get
            Return mbPinned
        End Get
        Set(ByVal value As Boolean)
            mbPinned = value
            If value Then
                iPinSet.Visibility = Windows.Visibility.Collapsed
                iUnPin.Visibility = Windows.Visibility.Visible
            Else
                iUnPin.Visibility = Windows.Visibility.Collapsed
                iPinSet.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' Ends any pending refocusing, so the host can take focus back before the counter runs out.
    ''' </summary>
    Public Sub StopGrabbing()
        If mdtRefocusTimer IsNot Nothing Then
            mdtRefocusTimer.Stop()
            mdtRefocusTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Prefix for the MsgReader TempGuid in GetPreviewDoc. The last folder name of msTempFolder is
    ''' appended to it.
    ''' </summary>
    Public Property PreviewTempSubfolder() As String = "KHPTSF"

    ''' <summary>
    ''' Lets ForceReload start a load once per PreviewFile call; PreviewFile clears the flag.
    ''' </summary>
    Private mbAlreadyForced As Boolean = False


    ''' <summary>
    ''' Removes WebBrowser and MoonPdfPanel children from gPreview and leaves any other children in
    ''' place. The index advances only when the current child is kept, because RemoveAt shifts later
    ''' children down into position x.
    ''' </summary>
    Public Sub Clear()
        tbDocumentName.Text = ""
        Dim x As Integer = 0
        Dim wb As Windows.Controls.WebBrowser
        Dim pb As MoonPdfLib.MoonPdfPanel
        While x < gPreview.Children.Count
            wb = TryCast(gPreview.Children(x), Windows.Controls.WebBrowser)
            If wb Is Nothing Then
                pb = TryCast(gPreview.Children(x), MoonPdfLib.MoonPdfPanel)
                If pb Is Nothing Then
                    x = x + 1
                Else
                    gPreview.Children.RemoveAt(x)
                    pb = Nothing
                End If
            Else
                gPreview.Children.RemoveAt(x)
                ' The browser is disposed as it leaves the grid, while the PDF panel is only
                ' removed.
                wb.Dispose()
                wb = Nothing
            End If
        End While
    End Sub
    ''' <summary>
    ''' Entry point for showing a document. It sets the search box from SearchText, cancels any
    ''' pending load and refocusing, clears the viewer, and stores the request. If the host reports
    ''' the control as visible, it schedules the real work in mdtPreviewTimer_Tick. An empty path
    ''' together with an empty sPreviewIMDocID ends with a blank title and no viewer.
    ''' </summary>
    Public Sub PreviewFile(sPreviewDocName As String, sPreviewDoc As String, sPreviewDocType As String, sPreviewIMDocID As String, nPreviewTrackReference As Integer)
        mbAlreadyForced = False
        ' Rebuilds the search box text from SearchText. Blank terms are skipped, terms that
        ' contain a space are quoted, and the terms are joined by single spaces. For example, the
        ' terms a b, c and a lone space give "a b" c.
        If SearchText Is Nothing Then
            txtSearchInDoc.Text = ""
        ElseIf SearchText.Count = 0 Then
            txtSearchInDoc.Text = ""
        Else
            txtSearchInDoc.Text = ""
            For Each sItem As String In SearchText
                If sItem.Trim <> "" Then

                    ' A separator is added only once the box already holds text, so no leading
                    ' space appears.
                    If txtSearchInDoc.Text <> "" Then txtSearchInDoc.Text &= " "
                    If sItem.IndexOf(" ") > -1 Then
                        txtSearchInDoc.Text &= """" & sItem & """"
                    Else
                        txtSearchInDoc.Text &= sItem
                    End If

                End If
            Next
        End If

        ' Stopping, disabling and dropping the old timer means a second call within 500 ms
        ' discards the first request, so only the latest document loads.
        If mdtPreviewTimer IsNot Nothing Then
            Try
                mdtPreviewTimer.Stop()
            Catch
            End Try

            Try
                mdtPreviewTimer.IsEnabled = False
            Catch
            End Try

            Try
                mdtPreviewTimer = Nothing
            Catch
            End Try

        End If

        ' A new document must not keep pulling focus for the previous one, so the refocus timer
        ' and its counter are reset as well.
        If mdtRefocusTimer IsNot Nothing Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch
            End Try

            Try
                mdtRefocusTimer.IsEnabled = False
            Catch
            End Try

            Try
                mdtRefocusTimer = Nothing
            Catch
            End Try
        End If

        ' The old viewer is removed now, before the idle timer fires, so the previous document is
        ' not shown while the new one is loading.
        Me.Clear()

        ' These are stored even when the control turns out to be hidden, so ForceReload,
        ' SearchInDoc and the open icon can work from them later.
        msPreviewDoc = sPreviewDoc
        msPreviewIMDocID = sPreviewIMDocID
        msPreviewDocName = sPreviewDocName
        msPreviewDocType = sPreviewDocType
        mnPreviewTrackReference = nPreviewTrackReference

        Dim bVisible As Boolean = True
        RaiseEvent AmIVisible(bVisible)
        If bVisible = False Then Exit Sub

        ' ApplicationIdle priority plus the 500 ms interval means the load waits until the
        ' dispatcher has no higher-priority work and half a second has passed. This keeps the UI
        ' responsive while the selection changes quickly.
        mdtPreviewTimer = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        mdtPreviewTimer.Interval = TimeSpan.FromMilliseconds(500)
        mdtPreviewTimer.IsEnabled = True
        mdtPreviewTimer.Start()

    End Sub
    ''' <summary>
    ''' Starts the delayed load for the stored request without going through PreviewFile, for a host
    ''' that earlier answered AmIVisible with False. Calls after the first do nothing until
    ''' PreviewFile runs again.
    ''' </summary>
    Public Sub ForceReload()
        If mbAlreadyForced Then Exit Sub
        mbAlreadyForced = True
        If mdtPreviewTimer IsNot Nothing Then
            mdtPreviewTimer.Stop()
            mdtPreviewTimer = Nothing
        End If

        mdtPreviewTimer = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        mdtPreviewTimer.Interval = TimeSpan.FromMilliseconds(500)
        mdtPreviewTimer.IsEnabled = True
        mdtPreviewTimer.Start()
    End Sub
    Public Sub New()

        ' Each control gets its own temp folder before its UI is built. The Tick recreates the
        ' folder if it has been deleted since.
        msTempFolder = Globals.CreateATempFolder(False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Does the load that the timer scheduled. It stops itself, makes sure a local copy exists in
    ''' msTempFolder, picks a viewer by URL scheme and extension, and adds that viewer to gPreview.
    ''' Failures along the way end with an empty title and no viewer rather than an exception.
    ''' </summary>
    Private Sub mdtPreviewTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtPreviewTimer.Tick
        ' nExists records the FastChecks probe of the source, and bFoundExists records whether
        ' that probe already ran, so the later retry does not probe a second time.
        Dim nExists As Boolean
        Dim pdfpanel As MoonPdfPanel = Nothing
        Dim bFoundExists As Boolean = False

        ' The timer is one-shot. Stopping and dropping it first keeps a slow load from being
        ' entered again by another tick.
        If mdtPreviewTimer IsNot Nothing Then
            Try
                mdtPreviewTimer.Stop()
            Catch
            End Try

            Try
                mdtPreviewTimer.IsEnabled = False
            Catch
            End Try

            Try
                mdtPreviewTimer = Nothing
            Catch
            End Try

        End If

        If mdtRefocusTimer IsNot Nothing Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch
            End Try

            Try
                mdtRefocusTimer.IsEnabled = False
            Catch
            End Try

            Try
                mdtRefocusTimer = Nothing
            Catch
            End Try
        End If

        ' Recreates the working folder in case it was removed after the constructor ran.
        If Not Directory.Exists(msTempFolder) Then Directory.CreateDirectory(msTempFolder)

        Me.Clear()
        ' Cleared before GetPreviewDoc can set it again, so the refocus decision at the end
        ' reflects this document only.
        mbIsPDF = False
        Dim h As Windows.Controls.WebBrowser
        Dim sFileName As String = ""
        Dim sExtension As String

        ' With no path, the document is fetched by sPreviewIMDocID through IManageHandler into
        ' msTempFolder, and the returned path becomes msPreviewDoc. The copy block in the Else
        ' part does not run for this case.
        If msPreviewDoc = "" Then
            If msPreviewIMDocID = "" Then
                tbDocumentName.Text = ""
                Exit Sub
            Else

                Try
                    msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
                Catch ex As Exception
                    tbDocumentName.Text = ""
                    Exit Sub
                End Try

                ' An empty path from the fetch counts as a failure, the same as an exception.
                If msPreviewDoc = "" Then
                    tbDocumentName.Text = ""
                    Exit Sub
                Else
                    sFileName = msPreviewDoc

                    ' The file name is the text after the last "/" for http and https addresses
                    ' and after the last "\" otherwise. For example, C:\T\x\a.docx gives a.docx.
                    ' Any failure leaves the full path in sFileName.
                    Try
                        If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            sFileName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)

                        Else
                            If msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                sFileName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)

                            Else
                                sFileName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        Else

            ' When both a path and an ID are given, a successful fetch wins and replaces
            ' msPreviewDoc. An empty result or an exception falls back to the given path.
            If msPreviewIMDocID <> "" Then
                sFileName = ""

                Try
                    sFileName = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
                Catch ex As Exception
                    sFileName = ""
                End Try
                If sFileName = "" Then
                    sFileName = msPreviewDoc
                Else
                    msPreviewDoc = sFileName
                End If
            Else
                sFileName = msPreviewDoc
            End If

            ' Same last-segment rule as in the ID-only branch. If it fails, sFileName keeps the
            ' full value.
            Try
                If sFileName.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    sFileName = sFileName.Substring(msPreviewDoc.LastIndexOf("/") + 1)

                Else
                    If sFileName.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        sFileName = sFileName.Substring(msPreviewDoc.LastIndexOf("/") + 1)

                    Else
                        sFileName = sFileName.Substring(msPreviewDoc.LastIndexOf("\") + 1)

                    End If
                End If
            Catch ex As Exception
            End Try


            ' The name is passed through Globals.MakeFilePathEvenSafer before it is used to build
            ' paths inside msTempFolder.
            sFileName = Globals.MakeFilePathEvenSafer(sFileName)

            ' Any failure while copying is swallowed here; the retry after JustPreview gets
            ' another chance.
            Try
                ' A source that is already inside msTempFolder, such as a fetched document or a
                ' file from CreatePreviewFileForText, is previewed where it is. The length check
                ' comes first so that Substring cannot run past the end of a shorter path.
                If msPreviewDoc.Length >= msTempFolder.Length Then
                    If msPreviewDoc.Substring(0, msTempFolder.Length) = msTempFolder Then

                        GoTo JustPreview

                    End If

                    ' An older copy with the same name is deleted first, because File.Copy without
                    ' overwrite throws if the target exists.
                    If System.IO.File.Exists(msTempFolder & "\" & sFileName) Then
                        System.IO.File.Delete(msTempFolder & "\" & sFileName)
                    End If

                    BusyOrNot.SetBusy()

                    ' FastChecks is given a timeout of 1000 before it probes the source. The
                    ' result drives both the copy here and the later retry.
                    FastChecks.Timeout = 1000
                    nExists = FastChecks.FastFileExists(msPreviewDoc)

                    bFoundExists = True

                    ' Web sources are downloaded with My.Computer.Network.DownloadFile, and
                    ' anything else is copied. Both write to msTempFolder plus the cleaned name,
                    ' so \\srv\docs\a.docx becomes msTempFolder\a.docx.
                    If nExists Then
                        If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                        Else
                            If msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                            Else
                                System.IO.File.Copy(msPreviewDoc, msTempFolder & "\" & sFileName)
                            End If
                        End If
                    End If

                Else

                    ' A source shorter than the temp folder path cannot lie inside it, so it goes
                    ' straight to the same delete, probe and copy steps.
                    If System.IO.File.Exists(msTempFolder & "\" & sFileName) Then
                        System.IO.File.Delete(msTempFolder & "\" & sFileName)
                    End If

                    BusyOrNot.SetBusy()

                    FastChecks.Timeout = 1000
                    nExists = FastChecks.FastFileExists(msPreviewDoc)
                    bFoundExists = True
                    If nExists Then
                        If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                        Else
                            If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                            Else
                                System.IO.File.Copy(msPreviewDoc, msTempFolder & "\" & sFileName)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
' Both the jump for files already in the temp folder and the normal path arrive here with
' sFileName holding the local file name.
JustPreview:
        ' An empty name means nothing could be resolved, so only the title is cleared.
        If sFileName = "" Then
            tbDocumentName.Text = ""
            Exit Sub
        End If


        ' The extension is the upper-cased text after the last dot.
        sExtension = ""
        Try
            If sFileName.IndexOf(".") > -1 Then
                sExtension = sFileName.Substring(sFileName.LastIndexOf(".") + 1).ToUpper
            End If
        Catch
        End Try

        ' Query strings are cut off at the first "?", so page.aspx?id=3 gives ASPX.
        Try
            If sExtension.IndexOf("?") > -1 Then
                sExtension = sExtension.Substring(0, sExtension.IndexOf("?"))
            End If
        Catch
        End Try
        Try

            ' Second chance for the copy. If the temp file is still missing, the source is probed
            ' (only if it was not probed above) and then copied or downloaded again. about:blank
            ' is exempt because there is nothing to copy. A failure here clears the title and
            ' stops.
            If msPreviewDoc <> "about:blank" AndAlso Not (System.IO.File.Exists(msTempFolder & "\" & sFileName)) Then
                If bFoundExists = False Then
                    FastChecks.Timeout = 1000
                    nExists = FastChecks.FastFileExists(msPreviewDoc)
                End If


                If nExists Then
                    If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                    Else
                        If msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            My.Computer.Network.DownloadFile(msPreviewDoc, msTempFolder & "\" & sFileName)

                        Else
                            System.IO.File.Copy(msPreviewDoc, msTempFolder & "\" & sFileName)
                        End If

                    End If
                End If
            End If


        Catch ex As Exception
            Try
                tbDocumentName.Text = ""
                Exit Sub
            Catch
            End Try
        End Try
        ' An empty path at this point clears the title and shows no viewer.
        If String.IsNullOrEmpty(msPreviewDoc) Then
            tbDocumentName.Text = ""
            Exit Sub
        Else
            Dim uriDoc As Uri = Nothing
            Try

                ' Web pages, chosen by extension, open straight from the URL. Without Adobe, a PDF
                ' is handed to the PDF panel as the downloaded copy. Anything else uses the downloaded
                ' copy when there is one, and the URL when there is not.
                If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    Select Case sExtension
                        Case "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                            uriDoc = New Uri(msPreviewDoc)
                            h = New System.Windows.Controls.WebBrowser
                            h.Navigate(uriDoc)
                        Case Else
                            ' The PDF panel opens the downloaded copy. If that fails, the panel
                            ' stays empty but is still the viewer that gets added, since h is
                            ' Nothing.
                            If sExtension = "PDF" And mbUseAdobe = False Then
                                Try
                                    pdfpanel = New MoonPdfLib.MoonPdfPanel
                                    pdfpanel.OpenFile(msTempFolder & "\" & sFileName, Nothing)
                                Catch
                                End Try
                                ' about:blank marks that no browser is wanted; the add step below
                                ' adds a browser only when its URI differs from this.
                                uriDoc = New Uri("about:blank")
                                h = Nothing
                            Else
                                If System.IO.File.Exists(msTempFolder & "\" & sFileName) Then
                                    uriDoc = GetPreviewDoc(msTempFolder & "\" & sFileName, msPreviewDoc, New Uri("about:blank"))
                                    h = New Windows.Controls.WebBrowser
                                    h.Navigate(uriDoc.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                Else
                                    ' With no local copy, the browser loads the web address
                                    ' itself.
                                    h = New Windows.Controls.WebBrowser
                                    uriDoc = New Uri(msPreviewDoc)
                                    h.Navigate(uriDoc)
                                End If
                            End If
                    End Select
                Else
                    ' https addresses take the same three routes as http above.
                    If msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        Select Case sExtension
                            Case "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                                uriDoc = New Uri(msPreviewDoc)
                                h = New System.Windows.Controls.WebBrowser
                                h.Navigate(uriDoc)
                            Case Else
                                If sExtension = "PDF" And mbUseAdobe = False Then
                                    Try
                                        pdfpanel = New MoonPdfLib.MoonPdfPanel
                                        pdfpanel.OpenFile(msTempFolder & "\" & sFileName, Nothing)
                                    Catch
                                    End Try
                                    uriDoc = New Uri("about:blank")
                                    h = Nothing
                                Else
                                    If System.IO.File.Exists(msTempFolder & "\" & sFileName) Then
                                        h = New Windows.Controls.WebBrowser
                                        uriDoc = GetPreviewDoc(msTempFolder & "\" & sFileName, msPreviewDoc, New Uri("about:blank"))
                                        h.Navigate(uriDoc.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                    Else
                                        h = New Windows.Controls.WebBrowser
                                        uriDoc = New Uri(msPreviewDoc)
                                        h.Navigate(uriDoc)
                                    End If
                                End If
                        End Select
                    Else
                        ' For a local source with UseAdobe off, the PDF panel reads the original
                        ' path directly rather than the temp copy. Pages are shown in one
                        ' continuous column.
                        If sExtension = "PDF" And mbUseAdobe = False Then
                            Try
                                pdfpanel = New MoonPdfLib.MoonPdfPanel
                                pdfpanel.Margin = New Thickness(2)
                                ' If msPreviewDoc is missing, OpenFile is not called and the
                                ' unopened panel still becomes the viewer.
                                If File.Exists(msPreviewDoc) Then
                                    Try
                                        pdfpanel.OpenFile(msPreviewDoc, Nothing)
                                    Catch ex As Exception
                                        ' A password-protected PDF produces a notice page named
                                        ' after the temp copy plus ".html". Dropping the panel
                                        ' makes the browser branch below display that page. Other
                                        ' open errors leave the panel in place.
                                        Dim pwex As MoonPdfLib.MuPdf.MissingOrInvalidPdfPasswordException = TryCast(ex, MoonPdfLib.MuPdf.MissingOrInvalidPdfPasswordException)
                                        If pwex IsNot Nothing Then
                                            'This document is encrypted. We should show the appropriate file
                                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                            sHTML &= vbCrLf & "<html>"
                                            sHTML &= vbCrLf & "  <head>"
                                            sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                            sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                            sHTML &= vbCrLf & "  </head>"
                                            sHTML &= vbCrLf & ""
                                            sHTML &= vbCrLf & "  <body>"
                                            sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                            sHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is encrypted."
                                            sHTML &= vbCrLf & "    </div>"
                                            sHTML &= vbCrLf & "  </body>"
                                            sHTML &= vbCrLf & "</html>"
                                            System.IO.File.WriteAllText(System.IO.Path.Combine(msTempFolder, sFileName) & ".html", sHTML, Encoding.UTF8)
                                            pdfpanel = Nothing
                                        End If
                                    End Try
                                End If
                                If pdfpanel IsNot Nothing Then pdfpanel.PageRowDisplay = PageRowDisplayType.ContinuousPageRows
                            Catch
                            End Try
                            If pdfpanel IsNot Nothing Then
                                uriDoc = New Uri("about:blank")
                                h = Nothing
                            Else
                                h = New Windows.Controls.WebBrowser
                                ' The notice path ends in .html, so GetPreviewDoc finds the file,
                                ' takes its HTML case and returns it directly after marking hits.
                                uriDoc = GetPreviewDoc(System.IO.Path.Combine(msTempFolder, sFileName) & ".html", msPreviewDoc, New Uri("about:blank"))
                                h.Navigate(uriDoc.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                            End If
                        Else
                            ' A source that was never found but is a folder only shows its name,
                            ' with no viewer.
                            If nExists = False AndAlso System.IO.Directory.Exists(msPreviewDoc) Then
                                tbDocumentName.Text = msPreviewDocName
                                Exit Sub
                            End If

                            ' Every other local file goes through GetPreviewDoc using the temp
                            ' copy, which is converted into an HTML sidecar where possible.
                            h = New Windows.Controls.WebBrowser
                            uriDoc = GetPreviewDoc(msTempFolder & "\" & sFileName, msPreviewDoc, New Uri("about:blank"))
                            h.Navigate(uriDoc.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                        End If
                    End If
                End If

                ' A browser is added only when it has a real target; otherwise the PDF panel is
                ' added if there is one. With neither, the grid stays empty but the title is still
                ' set.
                If h IsNot Nothing Then
                    If uriDoc.ToString <> "about:blank" Then
                        gPreview.Children.Add(h)
                    End If
                Else
                    If pdfpanel IsNot Nothing Then
                        gPreview.Children.Add(pdfpanel)
                    End If
                End If

                tbDocumentName.Text = msPreviewDocName
                h = Nothing

                ' mbIsPDF comes from GetPreviewDoc, so this starts only for PDFs routed to the
                ' browser while UseAdobe is set.
                If mbUseAdobe And mbIsPDF Then
                    'working with PDF's so let's keep ensuring focus.
                    mnRefocusCounter = 20
                    ' SystemIdle priority puts these ticks behind all other dispatcher work.
                    mdtRefocusTimer = New DispatcherTimer(DispatcherPriority.SystemIdle)
                    mdtRefocusTimer.Interval = TimeSpan.FromMilliseconds(500)
                    mdtRefocusTimer.IsEnabled = True
                    mdtRefocusTimer.Start()
                End If

            Catch ex As Exception
                ' Any failure while building or adding the viewer ends with a blank title; the
                ' inner Try only guards the title assignment.
                Try
                    tbDocumentName.Text = ""
                    Exit Sub
                Catch
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Turns a local file into a URI the WebBrowser can show. Usually it writes newDoc plus ".html"
    ''' next to the file and returns that path with a #Hit001 fragment. HTM, HTML and XPS files, and
    ''' some PDFs, return the file itself, and about:blank tells the caller to show nothing.
    ''' originalDocLocation appears only in the not-found notice. The function also sets mbIsPDF for
    ''' the caller.
    ''' </summary>
    Private Function GetPreviewDoc(ByVal newDoc As String, ByVal originalDocLocation As String, ByVal CurrentUri As Uri) As Uri
        Dim uReturn As Uri
        Dim bExists As Boolean

        ' Reset on every call so that an earlier PDF does not leave the flag set.
        mbIsPDF = False
        Try
            If String.IsNullOrEmpty(newDoc) Then
                uReturn = New Uri("about:blank")
                Return uReturn
            End If
        Catch ex As Exception
        End Try

        If newDoc = "about:blank" Then
            Try
                uReturn = New Uri("about:blank")
            Catch ex As Exception
                uReturn = Nothing
            End Try
        Else
            Dim bSameFile As Boolean = False
            Try
                If CurrentUri Is Nothing Then CurrentUri = New Uri("about:blank")
                ' When the URI of the sidecar equals CurrentUri, the function returns CurrentUri
                ' unchanged and skips regeneration. Each caller in this class passes about:blank
                ' here.
                bSameFile = (New Uri(newDoc & ".html").ToString = CurrentUri.ToString)
            Catch ex As Exception
            End Try

            If bSameFile = False Then
                bExists = False
                ' A stale sidecar from an earlier preview is deleted so that it is rebuilt with
                ' the current search hits. If the delete fails, bExists stays True, the rebuild is
                ' skipped, and the old .html is returned with its old hits.
                Try
                    bExists = File.Exists(newDoc & ".html")

                    If bExists Then
                        Try
                            File.Delete(newDoc & ".html")
                            bExists = False
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                End Try

                If bExists = False Then
                    bExists = False
                    Try
                        bExists = File.Exists(newDoc)
                    Catch ex As Exception
                    End Try
                    ' With no source file, a "could not be found" page is written as the sidecar.
                    ' It names the original location as a URI where that parses, and as
                    ' HTML-encoded text where it does not.
                    If bExists = False Then
                        Try
                            Dim sOriginalDocumentName As String = ""
                            Try
                                sOriginalDocumentName = New Uri(originalDocLocation).AbsoluteUri.ToString
                            Catch
                                Try
                                    sOriginalDocumentName = Globals.HTMLEncode(originalDocLocation)
                                Catch
                                End Try

                            End Try
                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sHTML &= vbCrLf & "<html>"
                            sHTML &= vbCrLf & "  <head>"
                            sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                            sHTML &= vbCrLf & "  </head>"
                            sHTML &= vbCrLf & ""
                            sHTML &= vbCrLf & "  <body>"
                            sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                            sHTML &= vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & sOriginalDocumentName & " cannot be previewed.<br><br>The file could not be found."
                            sHTML &= vbCrLf & "    </div>"
                            sHTML &= vbCrLf & "  </body>"
                            sHTML &= vbCrLf & "</html>"

                            File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                        Catch ex As Exception
                            Try
                                uReturn = New Uri("about:blank")
                                Return uReturn
                            Catch
                                uReturn = Nothing
                                Return uReturn
                            End Try
                        End Try

                    Else

                        ' The conversion is chosen by the upper-cased text after the last dot. A
                        ' path with no dot uses the whole path, which falls to Case Else.
                        Dim sExtension As String = ""
                        Try
                            sExtension = newDoc.Substring(newDoc.LastIndexOf(".") + 1).ToUpper
                        Catch
                        End Try

                        Select Case sExtension
                            Case "PDF"
                                mbIsPDF = True
                                ' The extension is normalised to a lower-case ".pdf". The search
                                ' terms go into a #search fragment: quotes and asterisks are
                                ' removed, blank terms are skipped, and the rest are joined into
                                ' one quoted phrase. For example, the terms foo* and bar give
                                ' newDoc#search="foo bar". With no usable terms, the plain file
                                ' URI is returned. The caller turns an escaped %23search= back
                                ' into #search=.
                                If mbUseAdobe Then
                                    newDoc = newDoc.Substring(0, newDoc.LastIndexOf(".pdf", StringComparison.CurrentCultureIgnoreCase)) & ".pdf"

                                    Try
                                        If SearchText IsNot Nothing Then
                                            If SearchText.Count > 0 Then
                                                Dim sSearch As String = """"
                                                For Each sItem As String In SearchText
                                                    sItem = sItem.Replace("""", "").Replace("*", "")
                                                    If Not String.IsNullOrEmpty(sItem) Then
                                                        If sSearch <> """" Then
                                                            sSearch &= " "
                                                        End If
                                                        sSearch &= sItem.Replace("""", "")
                                                    End If
                                                Next
                                                If sSearch <> """" Then
                                                    sSearch &= """"
                                                    Return New Uri(newDoc & "#search=" & sSearch)
                                                Else
                                                    Return New Uri(newDoc)
                                                End If
                                            Else
                                                Return New Uri(newDoc)
                                            End If
                                        Else
                                            Return New Uri(newDoc)
                                        End If
                                    Catch ex As Exception
                                        Try
                                            uReturn = New Uri("about:blank")
                                        Catch
                                            uReturn = Nothing
                                        End Try
                                        Return uReturn
                                    End Try
                                Else
                                    ' Without UseAdobe, a PDF bound for the browser is rendered to
                                    ' PNG pages through PDFRendering when
                                    ' RegCode.IsGhostscriptActive is true. Otherwise the PDF's own
                                    ' URI is returned.
                                    If RegCode.IsGhostscriptActive Then 'Is Ghostsctipt available (Paid Users)
                                        Dim sgs As String = RegCode.GhostScriptPath
                                        If String.IsNullOrEmpty(sgs) Then

                                        Else

                                            BusyOrNot.SetBusy()

                                            ' Pages 1 to 11 are requested at resolution 100 in
                                            ' colour, and the output files are named after a new
                                            ' GUID with its hyphens removed.
                                            Dim renderer As New PDFRendering
                                            renderer.PDFFile = newDoc
                                            Dim sGUID As String = Guid.NewGuid.ToString.Replace("-", "")
                                            renderer.FirstPage = 1
                                            renderer.LastPage = 11
                                            renderer.Resolution = 100
                                            renderer.ColourDepth = ColourDepthContext.Colour
                                            Dim sPicturefile As String = renderer.RenderImages(sGUID)
                                            ' count starts at 10000 so that
                                            ' count.ToString.Substring(1) yields four-digit page
                                            ' numbers. The first pass uses 10001, which gives
                                            ' sGUID_0001.png.
                                            Dim count As Integer = 10000

                                            ' An empty result from RenderImages returns the PDF's
                                            ' own URI instead of an HTML page.
                                            If Not String.IsNullOrEmpty(sPicturefile) Then
                                                If sPicturefile = newDoc Then
                                                    'We need to just preview it natively because it cannot be changed to an image.
                                                    Return New Uri(newDoc)
                                                End If
                                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                                sHTML &= vbCrLf & "<html>"
                                                sHTML &= vbCrLf & "  <head>"
                                                sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                                sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                                sHTML &= vbCrLf & "  </head>"
                                                sHTML &= vbCrLf & ""
                                                sHTML &= vbCrLf & "  <body>"
                                                Try
                                                    ' Only the folder of the returned image is kept; the
                                                    ' page files are then looked up in that folder by
                                                    ' name.
                                                    sPicturefile = sPicturefile.Substring(0, sPicturefile.LastIndexOf("\") + 1)
                                                Catch ex As Exception
                                                    GetPreviewDoc = New Uri(newDoc)
                                                    Exit Function
                                                End Try

                                                ' Adds one img element per existing page file until
                                                ' a file is missing. Once ten pages are present
                                                ' (count reaches 10011), a warning image from
                                                ' ResCode is saved, appended and the loop ends. As a
                                                ' result, at most ten pages appear even though
                                                ' LastPage is 11.
                                                Do
                                                    count += 1

                                                    Try
                                                        If count >= 10011 Then

                                                            Dim img As System.Drawing.Bitmap = ResCode.GetImage("HTMLWarningPreview", "en-IE")
                                                            img.Save(sPicturefile & "HTMLWarningPreview" & sGUID & ".png", System.Drawing.Imaging.ImageFormat.Png)


                                                            sHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New Uri(sPicturefile & "HTMLWarningPreview" & sGUID & ".png").AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                                            Exit Do
                                                        End If

                                                        If File.Exists(sPicturefile & sGUID & "_" & count.ToString.Substring(1) & ".png") Then
                                                            sHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New Uri(sPicturefile & sGUID & "_" & count.ToString.Substring(1) & ".png").AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                                        Else
                                                            Exit Do
                                                        End If
                                                    Catch
                                                        Exit Do
                                                    End Try
                                                Loop
                                                sHTML &= vbCrLf & "    </div>"
                                                sHTML &= vbCrLf & "  </body>"
                                                sHTML &= vbCrLf & "</html>"

                                                File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                                            Else
                                                Return New Uri(newDoc)
                                            End If
                                        End If

                                    Else
                                        Try
                                            uReturn = New Uri(newDoc)
                                            Return uReturn
                                        Catch
                                        End Try
                                        Try
                                            uReturn = New Uri("about:blank")
                                        Catch
                                            uReturn = Nothing
                                        End Try
                                        Return uReturn
                                    End If
                                End If
                            ' TIFFs are split by TiffReader into PNGs in a new GUID folder beside
                            ' the file, or in a fresh temp folder if the path cannot be cut. The
                            ' sidecar lists the pages in order.
                            Case "TIF", "TIFF"
                                BusyOrNot.SetBusy()
                                Dim tiffImageFileReader As New TiffReader.TiffReader
                                Dim sGUID As String = Guid.NewGuid.ToString.Replace("-", "")
                                tiffImageFileReader.FileName = newDoc
                                Dim sFolder As String
                                Try
                                    sFolder = newDoc.Substring(0, newDoc.LastIndexOf("\") + 1) & sGUID
                                    Try
                                        Directory.CreateDirectory(sFolder)
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    sFolder = Globals.CreateATempFolder(False)
                                End Try
                                tiffImageFileReader.RenderTo = sFolder
                                tiffImageFileReader.Render()
                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                sHTML &= vbCrLf & "<html>"
                                sHTML &= vbCrLf & "  <head>"
                                sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                sHTML &= vbCrLf & "  </head>"
                                sHTML &= vbCrLf & ""
                                sHTML &= vbCrLf & "  <body>"
                                Dim count As Integer
                                ' Page names count up from 1001 with the first digit dropped, so a
                                ' three-page TIFF gives Page001.png to Page003.png.
                                For count = 1001 To 1000 + tiffImageFileReader.NumberOfPages
                                    sHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New Uri(sFolder & "\Page" & count.ToString.Substring(1) & ".png").AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                Next

                                tiffImageFileReader = Nothing
                                sHTML &= vbCrLf & "    </div>"
                                sHTML &= vbCrLf & "  </body>"
                                sHTML &= vbCrLf & "</html>"
                                File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                            ' HTML files are marked up in place by GetFileHits and returned
                            ' directly, without a #Hit001 fragment.
                            Case "HTM", "HTML"
                                GetFileHits(newDoc)

                                Try
                                    uReturn = New Uri(newDoc)
                                    Return uReturn
                                Catch
                                End Try
                                Try
                                    uReturn = New Uri("about:blank")
                                Catch
                                    uReturn = Nothing
                                End Try
                                Return uReturn

                            ' MSG and OFT files are converted by MsgReader with the header
                            ' included and NoLDAP(True). The resulting HTML body becomes the
                            ' sidecar, and hits are then marked in it.
                            Case "MSG", "OFT"
                                Try
                                    Dim msgr As New MsgReader.MsgReader
                                    msgr.IncludeHeader = True
                                    msgr.NoLDAP(True)
                                    ' TempGuid is PreviewTempSubfolder plus the last folder of
                                    ' msTempFolder; a temp folder ending in \abc gives KHPTSF\abc.
                                    If msTempFolder <> "" Then
                                        If msTempFolder.LastIndexOf("\") > -1 Then
                                            msgr.TempGuid = PreviewTempSubfolder & "\" & msTempFolder.Substring(msTempFolder.LastIndexOf("\") + 1)
                                        Else
                                            msgr.TempGuid = PreviewTempSubfolder
                                        End If
                                    Else
                                        msgr.TempGuid = PreviewTempSubfolder
                                    End If

                                    msgr.LoadFile(newDoc)
                                    File.WriteAllText(newDoc & ".html", msgr.HTMLBody, Encoding.UTF8)
                                    GetFileHits(newDoc & ".html")
                                Catch ex As Exception
                                    Try
                                        uReturn = New Uri("about:blank")
                                        Return uReturn
                                    Catch
                                        uReturn = Nothing
                                        Return uReturn
                                    End Try

                                End Try

                            ' OLF templates are read through OyezHandler into plain text, one line
                            ' per field in the form Page, Field and Value separated by tabs. The
                            ' text is written as newDoc.txt and then converted into the HTML
                            ' sidecar by KHDTSearch.Converter.
                            Case "OLF"
                                Dim bOyezExists As Boolean = False
                                Try
                                    bOyezExists = File.Exists(newDoc)
                                Catch
                                End Try
                                If bOyezExists = True Then
                                    Dim lTemp As List(Of OyezHandler.OyezField) = OyezHandler.OyezField.GetOyezFieldsFromTemplate(newDoc)
                                    Dim sText As String = ""
                                    For Each tf As OyezHandler.OyezField In lTemp
                                        If Not String.IsNullOrEmpty(sText) Then sText &= vbCrLf
                                        sText &= "Page: " & tf.OyezPageNumber
                                        sText &= vbTab
                                        sText &= ", Field: " & tf.OyezFieldName
                                        sText &= vbTab
                                        sText &= ", Value: " & tf.OyezFieldValue
                                    Next
                                    File.WriteAllText(newDoc & ".txt", sText)

                                    Dim cvtr As New KHDTSearch.Converter

                                    cvtr.LogProcess = Globals.DebugLogging

                                    ' BeforeHit and AfterHit use the same previous and next anchor
                                    ' layout that SetHit writes, with %%PrevHit%%, %%ThisHit%% and
                                    ' %%NextHit%% placeholders.
                                    cvtr.BeforeHit = "<a HREF=#Hit%%PrevHit%%>&lt;&lt;</a><a NAME=Hit%%ThisHit%%><Font Color=red><b>"
                                    cvtr.AfterHit = "</b></Font></a><a HREF=#Hit%%NextHit%%>&gt;&gt;</a>"
                                    cvtr.InputFile = newDoc & ".txt"
                                    cvtr.InputFields = ""
                                    cvtr.Hits = ""
                                    cvtr.AlphabetLocation = ""
                                    cvtr.OutputToString = False
                                    cvtr.OutputFile = newDoc & ".html"
                                    cvtr.OutputFormat = KHDTSearch.Converter.FormatType.HTM
                                    ' The converter gets a 10-second timeout and a MaxSize of
                                    ' 500000.
                                    cvtr.TimeoutSeconds = 10
                                    cvtr.MaxSize = 500000
                                    cvtr.Execute()
                                    ' When the converter reports errors, error text without "13 "
                                    ' gets a "too large" notice page. Error text that contains it
                                    ' returns about:blank, so nothing is shown.
                                    If cvtr.ErrorCount > 0 Then
                                        Dim sErrors As String = cvtr.Errors

                                        If sErrors.IndexOf("13 ") < 0 Then

                                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                            sHTML &= vbCrLf & "<html>"
                                            sHTML &= vbCrLf & "  <head>"
                                            sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                            sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                            sHTML &= vbCrLf & "  </head>"
                                            sHTML &= vbCrLf & ""
                                            sHTML &= vbCrLf & "  <body>"
                                            sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                            sHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is too large."
                                            sHTML &= vbCrLf & "    </div>"
                                            sHTML &= vbCrLf & "  </body>"
                                            sHTML &= vbCrLf & "</html>"
                                            File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)
                                        Else
                                            Try
                                                cvtr.Dispose()
                                            Catch
                                            End Try
                                            cvtr = Nothing

                                            Return New Uri("about:blank")
                                        End If

                                    End If
                                    Try
                                        cvtr.Dispose()
                                    Catch
                                    End Try
                                    cvtr = Nothing


                                    ' Hits are then marked in the generated HTML, and Exit Select
                                    ' continues to the common #Hit001 return.
                                    GetFileHits(newDoc & ".html")

                                    Exit Select
                                Else

                                    Try
                                        uReturn = New Uri("about:blank")
                                    Catch
                                        uReturn = Nothing
                                    End Try
                                    Return uReturn
                                End If
                            ' Office documents and plain text go through the same converter
                            ' straight from the file. An exception from Execute disposes the
                            ' converter before it is rethrown, and the outer Catch turns it into
                            ' about:blank.
                            Case "DOC", "DOCX", "RTF", "PPT", "PPTX", "XLS", "XLSX", "INI", "TXT", "LOG"
                                Try
                                    bExists = False
                                    Try
                                        bExists = File.Exists(newDoc)
                                    Catch
                                    End Try
                                    If bExists Then
                                        Dim cvtr As New KHDTSearch.Converter

                                        cvtr.LogProcess = Globals.DebugLogging

                                        cvtr.BeforeHit = "<a HREF=#Hit%%PrevHit%%>&lt;&lt;</a><a NAME=Hit%%ThisHit%%><Font Color=red><b>"
                                        cvtr.AfterHit = "</b></Font></a><a HREF=#Hit%%NextHit%%>&gt;&gt;</a>"
                                        cvtr.InputFile = newDoc
                                        cvtr.InputFields = ""
                                        cvtr.Hits = ""
                                        cvtr.AlphabetLocation = ""
                                        cvtr.OutputToString = False
                                        cvtr.OutputFile = newDoc & ".html"
                                        cvtr.OutputFormat = KHDTSearch.Converter.FormatType.HTM
                                        cvtr.TimeoutSeconds = 10
                                        cvtr.MaxSize = 500000
                                        Try
                                            cvtr.Execute()
                                        Catch
                                            cvtr.Dispose()
                                            Throw
                                        End Try
                                        If cvtr.ErrorCount > 0 Then
                                            Dim sErrors As String = cvtr.Errors

                                            ' Error text with neither "13 " nor "17 " gets the
                                            ' "may be too large" page. Error text that starts with
                                            ' "17 " gets the encrypted page. Any other case, such
                                            ' as text containing "13 ", or "17 " further in,
                                            ' returns about:blank.
                                            If sErrors.IndexOf("13 ") < 0 And sErrors.IndexOf("17 ") < 0 Then
                                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                                sHTML &= vbCrLf & "<html>"
                                                sHTML &= vbCrLf & "  <head>"
                                                sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                                sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                                sHTML &= vbCrLf & "  </head>"
                                                sHTML &= vbCrLf & ""
                                                sHTML &= vbCrLf & "  <body>"
                                                sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                                sHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It may be too large."
                                                sHTML &= vbCrLf & "    </div>"
                                                sHTML &= vbCrLf & "  </body>"
                                                sHTML &= vbCrLf & "</html>"
                                                File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                                            Else

                                                If sErrors.IndexOf("17 ") = 0 Then
                                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                                    sHTML &= vbCrLf & "<html>"
                                                    sHTML &= vbCrLf & "  <head>"
                                                    sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                                    sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                                    sHTML &= vbCrLf & "  </head>"
                                                    sHTML &= vbCrLf & ""
                                                    sHTML &= vbCrLf & "  <body>"
                                                    sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                                    sHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is encrypted."
                                                    sHTML &= vbCrLf & "    </div>"
                                                    sHTML &= vbCrLf & "  </body>"
                                                    sHTML &= vbCrLf & "</html>"
                                                    File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)
                                                Else
                                                    Try
                                                        cvtr.Dispose()

                                                    Catch
                                                    End Try
                                                    cvtr = Nothing
                                                    uReturn = New Uri("about:blank")
                                                    Return uReturn
                                                End If
                                            End If

                                        End If
                                        ' The converter is disposed before GetFileHits opens and
                                        ' rewrites the sidecar.
                                        Try
                                            cvtr.Dispose()
                                        Catch
                                        End Try
                                        cvtr = Nothing

                                        GetFileHits(newDoc & ".html")
                                    Else
                                        Try
                                            uReturn = New Uri("about:blank")
                                            Return uReturn
                                        Catch
                                            uReturn = Nothing
                                            Return uReturn
                                        End Try

                                    End If
                                Catch ex As Exception
                                    Try
                                        uReturn = New Uri("about:blank")
                                        Return uReturn
                                    Catch
                                        uReturn = Nothing
                                        Return uReturn
                                    End Try

                                End Try

                            ' Images are wrapped in an HTML page that scales them to the browser
                            ' width. G3N is treated like the other image types.
                            Case "JPG", "JPEG", "GIF", "BMP", "PNG", "G3N"
                                Try

                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML &= vbCrLf & "<html>"
                                    sHTML &= vbCrLf & "  <head>"
                                    sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                    sHTML &= vbCrLf & "  </head>"
                                    sHTML &= vbCrLf & ""
                                    sHTML &= vbCrLf & "  <body>"
                                    sHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New Uri(newDoc).AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                    sHTML &= vbCrLf & "    </div>"
                                    sHTML &= vbCrLf & "  </body>"
                                    sHTML &= vbCrLf & "</html>"

                                    File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                                Catch ex As Exception
                                    Try
                                        uReturn = New Uri("about:blank")
                                        Return uReturn
                                    Catch
                                        uReturn = Nothing
                                        Return uReturn
                                    End Try
                                End Try
                            ' XPS files are handed to the browser directly.
                            Case "XPS"
                                Return New Uri(newDoc)
                            ' Any other extension gets a notice page naming the file URI and the
                            ' unsupported extension. If building the URI or writing the file
                            ' fails, the result is about:blank.
                            Case Else
                                Try

                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML &= vbCrLf & "<html>"
                                    sHTML &= vbCrLf & "  <head>"
                                    sHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML &= vbCrLf & "    <title>Fernwood Solutions &amp; Services for your Firm</title>"
                                    sHTML &= vbCrLf & "  </head>"
                                    sHTML &= vbCrLf & ""
                                    sHTML &= vbCrLf & "  <body>"
                                    sHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                    sHTML &= vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New Uri(newDoc).AbsoluteUri.ToString & " cannot be previewed.<br><br>""" & sExtension & """ files are not supported by the Previewer."
                                    sHTML &= vbCrLf & "    </div>"
                                    sHTML &= vbCrLf & "  </body>"
                                    sHTML &= vbCrLf & "</html>"

                                    File.WriteAllText(newDoc & ".html", sHTML, Encoding.UTF8)

                                Catch ex As Exception
                                    Try
                                        uReturn = New Uri("about:blank")
                                        Return uReturn
                                    Catch
                                        uReturn = Nothing
                                        Return uReturn
                                    End Try
                                End Try


                        End Select
                    End If
                End If
                Try
                    ' Common return for the sidecar. The #Hit001 fragment targets the first anchor
                    ' SetHit writes, since hit 1 is named Hit001; when there are no hits, no such
                    ' anchor exists.
                    uReturn = New Uri(newDoc & ".html#Hit001")
                Catch ex As Exception
                    Try
                        uReturn = New Uri("about:blank")
                    Catch
                        uReturn = Nothing
                    End Try
                End Try
            Else
                ' The current page is already this file's sidecar, so it is kept.
                Return CurrentUri
            End If
        End If
        Return uReturn
    End Function
    ''' <summary>
    ''' Becomes True after the first Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup stops and releases both timers and removes the viewers through Clear.
        If Not Me.disposedValue Then
            If disposing Then
                If mdtPreviewTimer IsNot Nothing Then
                    Try
                        mdtPreviewTimer.Stop()
                    Catch
                    End Try

                    Try
                        mdtPreviewTimer.IsEnabled = False
                    Catch
                    End Try

                    Try
                        mdtPreviewTimer = Nothing
                    Catch
                    End Try

                End If

                If mdtRefocusTimer IsNot Nothing Then
                    mnRefocusCounter = 0
                    Try
                        mdtRefocusTimer.Stop()
                    Catch
                    End Try

                    Try
                        mdtRefocusTimer.IsEnabled = False
                    Catch
                    End Try

                    Try
                        mdtRefocusTimer = Nothing
                    Catch
                    End Try
                End If

                Me.Clear()

            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Marks each search term in an HTML file, one term after another. All terms share one running
    ''' hit counter, so anchors are numbered Hit001, Hit002 and so on across the terms. Nothing
    ''' happens when SearchText is Nothing or empty.
    ''' </summary>
    Private Sub GetFileHits(sFile As String)
        Dim nCurrentHit As Integer = 1
        If SearchText Is Nothing Then Exit Sub
        If SearchText.Count = 0 Then Exit Sub
        For Each sSearch As String In SearchText
            ' nCurrentHit is passed ByRef so that numbering continues from one term to the next.
            GetFileHits(sFile, sSearch, nCurrentHit)
        Next

    End Sub
    ''' <summary>
    ''' Rewrites one HTML file for one search term. It reads the file, isolates the body, splits the
    ''' body into text runs and tags, passes only the text runs to SetHit, joins the pieces and
    ''' writes the file back as UTF-8. Tags are not searched, so a match cannot land inside an
    ''' attribute. nCurrentHit comes in as the next hit number and leaves pointing past this term's
    ''' hits.
    ''' </summary>
    Private Sub GetFileHits(sFile As String, sSearchString As String, ByRef nCurrentHit As Integer)
        Dim sFileContents As String = File.ReadAllText(sFile, Encoding.UTF8)
        Dim sBody As String = ""
        Dim iBodyStart As Integer = -1
        Dim iBodyEnd As Integer = -1
        Dim iTagStart As Integer = -1
        Dim iTagEnd As Integer = -1

        ' A wildcard term is cut at its first asterisk, so doc*ment searches for doc, and a term
        ' that starts with an asterisk is skipped.
        If sSearchString.IndexOf("*") > -1 Then
            'we'll use the bit before the asterisk
            sSearchString = sSearchString.Substring(0, sSearchString.IndexOf("*"))
            If sSearchString = "" Then Exit Sub
        End If

        Try
            ' The body starts after the ">" of the first <body tag. Without such a tag, or without
            ' that ">", the file is left untouched.
            iBodyStart = sFileContents.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch
        End Try
        If iBodyStart < 0 Then Exit Sub

        iBodyStart = sFileContents.IndexOf(">", iBodyStart)
        If iBodyStart < 0 Then Exit Sub

        Try
            ' A file with no </body after the opening tag is skipped.
            iBodyEnd = sFileContents.IndexOf("</body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch
        End Try
        If iBodyEnd > iBodyStart Then
        Else
            Exit Sub
        End If
        ' Walks forward to the last </body in the file, so the body runs up to the final closing
        ' tag.
        Do While sFileContents.IndexOf("</body", iBodyEnd + 1, StringComparison.CurrentCultureIgnoreCase) > iBodyEnd
            iBodyEnd = sFileContents.IndexOf("</body", iBodyEnd + 1, StringComparison.CurrentCultureIgnoreCase)
        Loop

        ' The range excludes both the opening tag's ">" and the "<" of the closing tag.
        sBody = sFileContents.Substring(iBodyStart + 1, iBodyEnd - iBodyStart - 1)
        Dim nStartingHit As Integer = nCurrentHit
        Dim aStuffList As New List(Of String)

        ' iTagStart and iTagEnd alternate between the end of one tag and the start of the next.
        ' Text between them is a text run, and the range from "<" to ">" is a tag. Starting
        ' iTagStart at -1 makes the first run begin at index 0, and when no "<" follows, the run
        ' extends to the end of the body.
        iTagStart = -1
        iTagEnd = sBody.IndexOf("<", iTagStart + 1)
        If iTagEnd = -1 Then
            iTagEnd = sBody.Length
        End If
        Do While iTagEnd > iTagStart
            Dim NoTag = sBody.Substring(iTagStart + 1, iTagEnd - iTagStart - 1)
            If Not String.IsNullOrEmpty(NoTag) Then
                NoTag = SetHit(NoTag, sSearchString, nCurrentHit)
                aStuffList.Add(NoTag)
            End If
            ' The next tag begins at the first "<" at or after the end of the text run.
            iTagStart = sBody.IndexOf("<", iTagEnd)
            If iTagStart < 0 Then
                Exit Do

            End If
            iTagEnd = sBody.IndexOf(">", iTagStart + 1)
            If iTagEnd < 0 Then
                Exit Do
            Else
                ' Tags are copied unchanged, including their angle brackets.
                aStuffList.Add(sBody.Substring(iTagStart, iTagEnd - iTagStart + 1))
                iTagStart = iTagEnd
                iTagEnd = sBody.IndexOf("<", iTagStart + 1)
                If iTagEnd = -1 Then
                    iTagEnd = sBody.Length
                End If
            End If
        Loop

        Dim sb As New StringBuilder
        Dim sTemp As String

        For Each sTemp In aStuffList
            sb.Append(sTemp)
        Next
        sBody = sb.ToString

        ' Links wrap around within this term: the first hit's previous link (numbered nStartingHit
        ' - 1) is pointed at the last hit, and the last hit's next link (numbered nCurrentHit) is
        ' pointed at the first. For example, with nStartingHit 1 and three hits, nCurrentHit is 4,
        ' Hit000 becomes Hit003 and Hit004 becomes Hit001. The extra increment leaves a gap, so
        ' the number the next term rewrites first, Hit004 here, is not used by these links.
        If nCurrentHit > nStartingHit Then
            sBody = sBody.Replace("HREF=#Hit" & (999 + nStartingHit).ToString.Substring(1), "HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1))
            sBody = sBody.Replace("HREF=#Hit" & (1000 + nCurrentHit).ToString.Substring(1), "HREF=#Hit" & (1000 + nStartingHit).ToString.Substring(1))
            nCurrentHit += 1
        End If

        ' The rebuilt body is spliced between the untouched head, up to the body tag's ">", and
        ' everything from the last </body onward.
        sFileContents = sFileContents.Substring(0, iBodyStart + 1) & sBody & sFileContents.Substring(iBodyEnd)
        File.WriteAllText(sFile, sFileContents, Encoding.UTF8)
    End Sub
    ''' <summary>
    ''' Wraps each case-insensitive occurrence of the term in one text run in a red bold anchor
    ''' named Hit plus the current number. A "&lt;&lt;" link to the number before it comes first and
    ''' a "&gt;&gt;" link to the number after it follows, then nCurrentHit increments. Numbers are
    ''' padded by adding 1000 and dropping the first character, so hit 1 is Hit001 with links to
    ''' Hit000 and Hit002. From hit 9000 onward the sum has five digits and names get four. The
    ''' matched text keeps its original casing.
    ''' </summary>
    Private Function SetHit(sOriginal As String, sSearchString As String, ByRef nCurrentHit As Integer)
        Dim iPositionHit = sOriginal.IndexOf(sSearchString, 0, StringComparison.CurrentCultureIgnoreCase)
        Do While iPositionHit >= 0
            Dim sHitText As String = sOriginal.Substring(0, iPositionHit)
            sHitText &= "<a HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1) & ">&lt;&lt;</a><a NAME=Hit" & (1000 + nCurrentHit).ToString.Substring(1) & "><Font Color=red><b>"
            sHitText &= sOriginal.Substring(iPositionHit, sSearchString.Length)
            sHitText &= "</b></Font></a><a HREF=#Hit" & (1001 + nCurrentHit).ToString.Substring(1) & ">&gt;&gt;</a>"
            nCurrentHit += 1

            ' Searching resumes after the inserted markup and the matched text, so the new anchor
            ' text is not searched again. A match that ends the run closes the loop directly.
            If iPositionHit + sSearchString.Length < sOriginal.Length Then
                sOriginal = sHitText & sOriginal.Substring(iPositionHit + sSearchString.Length)
                iPositionHit = sHitText.Length
                iPositionHit = sOriginal.IndexOf(sSearchString, iPositionHit, StringComparison.CurrentCultureIgnoreCase)

            Else
                sOriginal = sHitText
                iPositionHit = -1
            End If
        Loop
        Return sOriginal
    End Function
    Private Sub gNextImage_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gNextImage.MouseUp
        RaiseEvent ShowNextDocument()
    End Sub
    Private Sub gPrevImage_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gPrevImage.MouseUp
        RaiseEvent ShowPreviousDocument()
    End Sub

    ''' <summary>
    ''' Applies the display flags whenever the control loads. Later changes to
    ''' AutoShowNavigationButtons, ShowActionDetails or showCheckPreviewDocument are not reflected
    ''' until Loaded runs again.
    ''' </summary>
    Private Sub PreviewControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If mbIsDocked Then
            iDockRight.Visibility = Windows.Visibility.Hidden
            iDockOut.Visibility = Windows.Visibility.Visible
        Else
            iDockOut.Visibility = Windows.Visibility.Hidden
            iDockRight.Visibility = Windows.Visibility.Visible
        End If

        ' With AutoShowNavigationButtons on, the navigation and open icons start hidden, and the
        ' header's MouseEnter and MouseLeave handlers show and hide them.
        If AutoShowNavigationButtons Then
            gNextImage.Visibility = Windows.Visibility.Hidden
            gPrevImage.Visibility = Windows.Visibility.Hidden
            ShowOpenIcon = False
        End If

        If Me.ShowActionDetails Then
            spToggleCtrl.Visibility = Windows.Visibility.Visible
        Else
            spToggleCtrl.Visibility = Windows.Visibility.Collapsed
        End If

        If showCheckPreviewDocument Then
            ChkPreviewDocument.Visibility = Windows.Visibility.Visible
        Else
            ChkPreviewDocument.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub gDock_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gDock.MouseUp
        RaiseEvent DockToggle()
    End Sub
    ''' <summary>
    ''' Each tick checks every WebBrowser in gPreview. A browser that is not connected to a
    ''' presentation source, or that has the mouse pointer inside its screen rectangle, stops the
    ''' timer, so focus is not taken while the pointer is over the document. The tick then stops the
    ''' timer if the counter has reached 0, decrements the counter and raises Refocus, including on
    ''' that last tick.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As System.EventArgs) Handles mdtRefocusTimer.Tick
        If mdtRefocusTimer IsNot Nothing Then
            Dim wb As Windows.Controls.WebBrowser
            Dim nChild As Integer
            Dim nPosition As System.Windows.Point
            Dim nCoord As System.Windows.Point
            Dim nMousePos As System.Drawing.Point

            For nChild = 0 To gPreview.Children.Count - 1
                wb = TryCast(gPreview.Children(nChild), Windows.Controls.WebBrowser)
                If wb IsNot Nothing Then
                    Try
                        ' A browser that is not connected to a presentation source has no screen
                        ' position, and PointToScreen throws for it, so the timer is stopped
                        ' instead.
                        If PresentationSource.FromVisual(gPreview.Children(nChild)) Is Nothing Then
                            Try
                                mdtRefocusTimer.Stop()
                            Catch
                            End Try

                            Try
                                mdtRefocusTimer.IsEnabled = False
                            Catch
                            End Try

                            Try
                                mdtRefocusTimer = Nothing
                            Catch
                            End Try
                            Continue For
                        End If

                        Dim e1 As UIElement = gPreview.Children(nChild)
                        nPosition = New System.Windows.Point(0, 0)
                        nCoord = e1.PointToScreen(nPosition)

                        ' Get the mouse position.
                        nMousePos = Forms.Control.MousePosition

                        ' The rectangle is the browser's top-left screen point extended by
                        ' ActualWidth and ActualHeight. The pointer position comes from
                        ' Forms.Control.MousePosition, which is also in screen coordinates.
                        If nMousePos.X >= nCoord.X AndAlso nMousePos.X <= nCoord.X + wb.ActualWidth AndAlso _
                            nMousePos.Y >= nCoord.Y AndAlso nMousePos.Y <= nCoord.Y + wb.ActualHeight Then

                            Try
                                mdtRefocusTimer.Stop()
                            Catch
                            End Try

                            Try
                                mdtRefocusTimer.IsEnabled = False
                            Catch
                            End Try

                            Try
                                mdtRefocusTimer = Nothing
                            Catch
                            End Try
                        End If
                    Catch
                        ' Any failure while measuring the position also ends refocusing.
                        Try
                            mdtRefocusTimer.Stop()
                        Catch
                        End Try

                        Try
                            mdtRefocusTimer.IsEnabled = False
                        Catch
                        End Try

                        Try
                            mdtRefocusTimer = Nothing
                        Catch
                        End Try
                    End Try


                End If
            Next

            If mnRefocusCounter = 0 Then
                Try
                    If mdtRefocusTimer IsNot Nothing Then mdtRefocusTimer.Stop()
                Catch
                End Try

                Try
                    If mdtRefocusTimer IsNot Nothing Then mdtRefocusTimer.IsEnabled = False
                Catch
                End Try

                Try
                    mdtRefocusTimer = Nothing
                Catch
                End Try

            End If
            mnRefocusCounter -= 1

            RaiseEvent Refocus()

        End If
    End Sub

    Private Sub btnSearchInDoc_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchInDoc.Click
        Me.SearchInDoc()
    End Sub

    Private Sub txtSearchInDoc_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearchInDoc.KeyUp
        ' Key.Enter and Key.Return share one value in WPF, so either test matches the same key.
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            Me.SearchInDoc()
        End If
    End Sub
    ''' <summary>
    ''' Reloads the current document with the search box's terms. Globals.SplitSearchStrings turns
    ''' the text into the list, and PreviewFile runs again with the stored details. That rewrites
    ''' the box from the new list and regenerates the sidecar with the new hits.
    ''' </summary>
    Private Sub SearchInDoc()
        Me.SearchText = New List(Of String)
        mbReload = True
        Dim sSearch As String = txtSearchInDoc.Text
        SearchText = Globals.SplitSearchStrings(sSearch)
        Me.PreviewFile(msPreviewDocName, msPreviewDoc, msPreviewDocType, msPreviewIMDocID, mnPreviewTrackReference)
    End Sub
    ''' <summary>
    ''' Hiding the search bar also clears SearchText and reloads, so the highlights disappear with
    ''' it. Showing the bar only moves focus to the text box.
    ''' </summary>
    Private Sub mnuShowSearch_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowSearch.Click
        If gSearch.Visibility = Visibility.Visible Then
            SearchText = Nothing
            gSearch.Visibility = Windows.Visibility.Collapsed
            mbReload = True
            PreviewFile(msPreviewDocName, msPreviewDoc, msPreviewDocType, msPreviewIMDocID, mnPreviewTrackReference)
        Else
            gSearch.Visibility = Windows.Visibility.Visible
            Try
                txtSearchInDoc.Focus()
            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Shows the navigation and open icons while the pointer is over the header, when automatic
    ''' display is on.
    ''' </summary>
    Private Sub gPreviewHeader_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewHeader.MouseEnter
        If AutoShowNavigationButtons Then
            gNextImage.Visibility = Windows.Visibility.Visible
            gPrevImage.Visibility = Windows.Visibility.Visible
            ShowOpenIcon = True
        End If
    End Sub

    Private Sub gPreviewHeader_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewHeader.MouseLeave
        If AutoShowNavigationButtons Then
            gNextImage.Visibility = Windows.Visibility.Hidden
            gPrevImage.Visibility = Windows.Visibility.Hidden
            ShowOpenIcon = False
        End If
    End Sub

    Private Sub gOpenDoc_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gOpenDoc.MouseUp
        ' Only a left-button release asks the host to open the document. It passes the stored
        ' details, including any path the Tick replaced with a fetched copy.
        If e.ChangedButton <> Windows.Input.MouseButton.Left Then Exit Sub
        RaiseEvent OpenDocument(msPreviewIMDocID, msPreviewDoc, msPreviewDocType, msPreviewDocName, mnPreviewTrackReference)
    End Sub

    Private Sub iPinSet_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles iPinSet.MouseUp
        RaiseEvent PinThis()
    End Sub

    Private Sub iUnPin_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles iUnPin.MouseUp
        RaiseEvent UnpinThis()
    End Sub
    ''' <summary>
    ''' Writes HTML-encoded text to a new GUID-named .html file in msTempFolder and returns its
    ''' path. Because that path lies inside the temp folder, passing it to PreviewFile skips the
    ''' copy step, and GetPreviewDoc shows it through its HTML case after marking hits.
    ''' </summary>
    Public Function CreatePreviewFileForText(sText As String) As String
        Dim sGUID As String = System.Guid.NewGuid.ToString("N")
        If Not Directory.Exists(msTempFolder) Then Directory.CreateDirectory(msTempFolder)
        sText = Globals.HTMLEncode(sText)
        File.WriteAllText(msTempFolder & "\" & sGUID & ".html", sText)
        Return msTempFolder & "\" & sGUID & ".html"
    End Function
    Private Sub ChkPreviewDocument_Checked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Checked
        RaiseEvent CheckedPreviewDocument()
    End Sub

    Private Sub ChkPreviewDocument_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Unchecked
        RaiseEvent UncheckedPreviewDocument()
    End Sub
    Public ReadOnly Property IsShowingContextMenu() As Boolean
        Get
            ' True only while the header's context menu is open.
            If Me.gPreviewHeader.ContextMenu.IsOpen Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class
