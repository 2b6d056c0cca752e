Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports KHNetworkSecurity
Imports LanneVan

Public Class PreviewControl
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Raised from the mouse-up handlers of gNextImage and gPrevImage; the control keeps no list of
    ''' documents, so the host decides what comes next or before.
    ''' </summary>
    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()
    ''' <summary>
    ''' Raised from the Checked and Unchecked handlers of ChkPreviewDocument, so setting
    ''' PreviewDocumentChecked from code raises these events as well.
    ''' </summary>
    Public Event CheckedPreviewDocument()
    Public Event UncheckedPreviewDocument()

    Public Event DockToggle()
    Public Event Refocus()
    Public Event PinThis()
    Public Event UnpinThis()
    ''' <summary>
    ''' Raised only by a left click on gOpenDoc, and only after a worker has finished its copy and
    ''' set msPreviewOriginal. That source path is passed as sFilePath instead of the temp copy.
    ''' </summary>
    Public Event OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer)
    ''' <summary>
    ''' StartPreviewTimer passes True. A handler that sets the argument to False stops the 500 ms
    ''' render timer from being created, so the copied document stays undisplayed until ForceReload
    ''' or a new PreviewFile call.
    ''' </summary>
    Public Event AmIVisible(ByRef bVisible As Boolean)
    ''' <summary>
    ''' The handler returns a local path through the ByRef third argument. The render tick passes
    ''' either the msPreviewDoc field itself, so the handler overwrites it directly, or a local
    ''' variable that replaces msPreviewDoc only when the handler fills it.
    ''' </summary>
    Public Event GetIManageDocument(ByVal msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String)
    Public Event PDFZoomSettingChanged()

    ''' <summary>
    ''' One-shot render timer. StartPreviewTimer and ForceReload create it with a 500 ms interval,
    ''' and its Tick handler stops and drops it before rebuilding the viewer, so one start gives one
    ''' render.
    ''' </summary>
    Private WithEvents mdtPreviewTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' While this timer is set, its ticks raise Refocus. PreviewFile, the render tick, Dispose and
    ''' StopGrabbing stop it and drop it. Its own Tick handler also drops it once the pointer is
    ''' over the browser or the browser has left the visual tree.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Counts down by one on each refocus tick. A tick that finds it at 0 drops the timer and still
    ''' raises Refocus once more. Every place that stops the timer resets it to 0.
    ''' </summary>
    Private mnRefocusCounter As Integer
    ''' <summary>
    ''' Backing field for AdobePreviewer. Because it is Shared, changing the previewer in one
    ''' control changes it for every PreviewControl in the process.
    ''' </summary>
    Private Shared msAdobePreviewer As String = "Adobe"
    ''' <summary>
    ''' Temp-folder path that the current document is copied into. PreviewFile sets it. The render
    ''' tick may replace it with a path returned by GetIManageDocument.
    ''' </summary>
    Private msPreviewDoc As String = String.Empty
    ''' <summary>
    ''' The sPreviewDoc argument as it was given, which is the copy source. It is empty when the
    ''' document arrives only by IMDocID or track reference.
    ''' </summary>
    Private msPreviewSource As String = String.Empty
    ''' <summary>
    ''' PreviewFile clears this. Only a worker that finishes as the current thread sets it to the
    ''' copy source, and gOpenDoc_MouseUp raises OpenDocument only while it is non-empty.
    ''' </summary>
    Private msPreviewOriginal As String = String.Empty
    Private msPreviewIMDocID As String = String.Empty
    Private msPreviewDocName As String = String.Empty
    Private msPreviewDocType As String = String.Empty
    ''' <summary>
    ''' Passed on through OpenDocument and reused by SearchInDoc and mnuShowSearch when they
    ''' re-preview. CopyDocToTemp resets it to 0, together with the ID, name and type fields, when a
    ''' copy fails.
    ''' </summary>
    Private mnPreviewTrackReference As Integer

    ''' <summary>
    ''' Per-instance folder obtained from Globals.CreateATempFolder in the constructor. Temp copies,
    ''' notice pages, converted HTML and CreatePreviewFileForText pages are all written under it.
    ''' </summary>
    Private msTempFolder As String = String.Empty
    ''' <summary>
    ''' Reset at the start of every GetPreviewDoc call and set only in that method's "PDF" branch.
    ''' </summary>
    Private mbIsPDF As Boolean
    Private mbIsDocked As Boolean
    ''' <summary>
    ''' Shared by all instances: it maps each copying worker thread to its stopwatch.
    ''' DoStartStopwatch removes entries for dead threads and replaces the whole dictionary when an
    ''' operation on it throws. GetStopwatchMilliseconds reads it from the worker thread.
    ''' </summary>
    Private Shared oSWs As New Dictionary(Of System.Threading.Thread, Stopwatch)
    ''' <summary>
    ''' Together with mdLastPreviewTime, remembers the target path and the time of the last worker
    ''' start. PreviewFile uses them to skip a second request for the same path within one second,
    ''' as DateDiff counts seconds.
    ''' </summary>
    Private msLastPreviewDoc As String = String.Empty
    Private mdLastPreviewTime As Date = Date.MinValue

    ''' <summary>
    ''' When True, the Loaded handler hides the next and previous images and the open icon. The
    ''' header's MouseEnter and MouseLeave handlers then show and hide them again.
    ''' </summary>
    Public Property AutoShowNavigationButtons As Boolean = False
    ''' <summary>
    ''' ShowActionDetails and showCheckPreviewDocument are read only in the Loaded handler. After
    ''' load, spToggleCtrl can be changed through ToggleButtonVisibility; the check box has no such
    ''' property here.
    ''' </summary>
    Public Property ShowActionDetails As Boolean = False
    Public Property showCheckPreviewDocument As Boolean = False
    ''' <summary>
    ''' Terms to highlight. PreviewFile copies them into the search box. GetPreviewDoc turns them
    ''' into a "#search=" fragment for PDFs when the previewer is "Adobe", and GetFileHits marks
    ''' them inside generated or HTML files. SearchInDoc replaces the list, and hiding the search
    ''' box sets it to Nothing.
    ''' </summary>
    Public Property SearchText As List(Of String)
    Private mbShowSearchBox As Boolean
    Private mbReload As Boolean
    ''' <summary>
    ''' Stops and drops the refocus timer without resetting mnRefocusCounter, so no further Refocus
    ''' events come from it. A Refocus event already queued by the tick handler is not affected.
    ''' </summary>
    Public Sub StopGrabbing()
        If Me.mdtRefocusTimer IsNot Nothing Then
            Me.mdtRefocusTimer.Stop()
            Me.mdtRefocusTimer = Nothing
        End If
    End Sub
    Private mbShowDockIcon As Boolean = True
    Private mbShowOpenIcon As Boolean = True
    Private mbShowPinIcon As Boolean = False
    Private mbPinned As Boolean = False
    ''' <summary>
    ''' The setter only swaps the visibility of iPinSet and iUnPin and raises no event. PinThis and
    ''' UnpinThis come from clicks on those icons, and the host is expected to set this property in
    ''' response.
    ''' </summary>
    Public Property Pinned As Boolean
        Get
            Return Me.mbPinned
        End Get
        Set(ByVal value As Boolean)
            Me.mbPinned = value
            If value = True Then
                Me.iPinSet.Visibility = Visibility.Collapsed
                Me.iUnPin.Visibility = Visibility.Visible
            Else
                Me.iUnPin.Visibility = Visibility.Collapsed
                Me.iPinSet.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' The flag is stored before the element is touched, so the getter reports the requested value
    ''' even if the gPin update throws and the exception is swallowed.
    ''' </summary>
    Public Property ShowPinIcon As Boolean
        Get
            Return Me.mbShowPinIcon
        End Get
        Set(ByVal value As Boolean)
            Me.mbShowPinIcon = value
            Try
                If value Then
                    Me.gPin.Visibility = Visibility.Visible
                Else
                    Me.gPin.Visibility = Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Besides the host, the Loaded handler and the header mouse handlers write this property when
    ''' AutoShowNavigationButtons is on. They overwrite any value the host set.
    ''' </summary>
    Public Property ShowOpenIcon As Boolean
        Get
            Return Me.mbShowOpenIcon
        End Get
        Set(ByVal value As Boolean)
            Me.mbShowOpenIcon = value
            Try
                If Me.mbShowOpenIcon Then
                    Me.gOpenDoc.Visibility = Visibility.Visible
                Else
                    Me.gOpenDoc.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property ShowDockIcon As Boolean
        Get
            Return Me.mbShowDockIcon
        End Get
        Set(ByVal value As Boolean)
            Me.mbShowDockIcon = value
            Try
                If Me.mbShowDockIcon Then
                    Me.gDock.Visibility = Visibility.Visible
                Else
                    Me.gDock.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Only shows or hides gSearch. mnuShowSearch_Click changes gSearch directly without going
    ''' through this setter, so mbShowSearchBox can differ from what is on screen.
    ''' </summary>
    Public Property ShowSearchBox As Boolean
        Get
            Return Me.mbShowSearchBox
        End Get
        Set(ByVal value As Boolean)
            Me.mbShowSearchBox = value
            Try
                If Me.mbShowSearchBox Then
                    Me.gSearch.Visibility = Visibility.Visible
                Else
                    Me.gSearch.Visibility = Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Read only by the Loaded handler, which chooses between iDockOut and iDockRight. Setting it
    ''' after load stores the value but does not swap the icons.
    ''' </summary>
    Public Property IsDocked As Boolean
        Get
            Return Me.mbIsDocked
        End Get
        Set(ByVal value As Boolean)
            Me.mbIsDocked = value
        End Set
    End Property
    ''' <summary>
    ''' Only "Moon", "DevExpress", "Evlavel", "GhostScript" and "Adobe" are kept; null, empty or
    ''' any other value becomes "Adobe". The value is shared by all instances.
    ''' </summary>
    Public Shared Property AdobePreviewer As String
        Get
            If String.IsNullOrEmpty(PreviewControl.msAdobePreviewer) Then
                PreviewControl.msAdobePreviewer = "Adobe"
            End If
            Select Case PreviewControl.msAdobePreviewer
                Case "Moon"
                    Return "Moon"
                Case "DevExpress"
                    Return "DevExpress"
                Case "Evlavel"
                    Return "Evlavel"
                Case "GhostScript"
                    Return "GhostScript"
                Case Else
                    PreviewControl.msAdobePreviewer = "Adobe"
                    Return PreviewControl.msAdobePreviewer
            End Select
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                PreviewControl.msAdobePreviewer = "Adobe"
                Exit Property
            End If
            ' Matching is exact and case-sensitive, so "moon" or " Moon" is stored as "Adobe", the
            ' same as an unknown name.
            Select Case value
                Case "Moon"
                    PreviewControl.msAdobePreviewer = "Moon"
                Case "DevExpress"
                    PreviewControl.msAdobePreviewer = "DevExpress"
                Case "Evlavel"
                    PreviewControl.msAdobePreviewer = "Evlavel"
                Case "GhostScript"
                    PreviewControl.msAdobePreviewer = "GhostScript"
                Case Else
                    PreviewControl.msAdobePreviewer = "Adobe"
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Empties gPreview of web browsers and of viewers whose type name matches
    ''' Globals.DevExpressViewerType.Name. Any other child is left in place and the index moves past
    ''' it. A removed child is not followed by an increment, because the next child slides down into
    ''' the same index.
    ''' </summary>
    Public Sub Clear()
        tbDocumentName.Text = ""
        Dim oPreview As Windows.Controls.WebBrowser
        Dim oDCV As Object
        Dim i As Integer
        i = 0
        ' Example: children [browser, X, browser] with i = 0. The first browser is removed and X
        ' moves to index 0. X is kept and i becomes 1. The browser now at index 1 is removed, and
        ' the loop ends with [X].
        While i < Me.gPreview.Children.Count
            oPreview = TryCast(gPreview.Children(i), Windows.Controls.WebBrowser)
            If oPreview Is Nothing Then
                oDCV = Nothing
                Try
                    If Not Globals.DevExpressViewerType Is Nothing Then
                        ' The viewer is held as Object, so it is recognised by comparing type
                        ' names and is disposed through late binding. When DevExpressViewerType is
                        ' Nothing, no child is treated as this viewer.
                        If Microsoft.VisualBasic.TypeName(gPreview.Children(i)) = Globals.DevExpressViewerType.Name Then
                            oDCV = gPreview.Children(i)
                        End If
                    End If
                Catch ex As Exception
                End Try
                If oDCV Is Nothing Then
                    i = i + 1
                Else
                    Try
                        gPreview.Children.RemoveAt(i)
                    Catch ex As Exception
                    End Try
                    Try
                        With oDCV
                            .dispose()
                        End With
                    Catch ex As Exception
                    End Try
                    oDCV = Nothing
                End If
            Else
                Me.gPreview.Children.RemoveAt(i)
                If Not oPreview Is Nothing Then
                    If Not oPreview.Document Is Nothing Then
                        ' When a browser hosts a document whose type name is "IAcroAXDocShim",
                        ' that document is asked to load a file name that does not exist instead
                        ' of navigating, and any error is ignored. Other hosted documents navigate
                        ' to about:blank before the browser is disposed.
                        If Microsoft.VisualBasic.TypeName(oPreview.Document) = "IAcroAXDocShim" Then
                            Try
                                oPreview.Document.LoadFile("xxxdoesnotexist.pdf")
                            Catch
                            End Try
                        Else
                            oPreview.Navigate("about:blank")
                        End If
                    End If
                End If
                Try
                    If Not oPreview Is Nothing Then
                        oPreview.Dispose()
                    End If
                Catch
                End Try
                oPreview = Nothing
            End If
            ' This runs inside the loop, so when gPreview has no children the Evlavel viewer keeps
            ' whatever visibility it had.
            Me.oEvlavelViewer.Visibility = Windows.Visibility.Collapsed
        End While
    End Sub
    ''' <summary>
    ''' Recreated with a 5000 ms interval by each PreviewFile call that starts a worker. Its single
    ''' tick clears NetworkSecurity.FastCopyThread.
    ''' </summary>
    Private WithEvents mtEnoughAlready As Windows.Forms.Timer
    ''' <summary>
    ''' Entry point for showing a document. It stops any pending render and refocus timers, clears
    ''' the view and builds the temp target path. Unless the request repeats within a second, it
    ''' stores the request fields and starts CopyDocToTemp on a new STA thread. It returns before
    ''' the copy finishes; the viewer appears later, when the worker calls StartPreviewTimer through
    ''' the dispatcher. When sPreviewDoc and sPreviewIMDocID are both empty, it only clears the
    ''' view.
    ''' </summary>
    Public Sub PreviewFile(ByVal sPreviewDocName As String, ByVal sPreviewDoc As String, ByVal sPreviewDocType As String, ByVal sPreviewIMDocID As String, ByVal nPreviewTrackReference As Integer)
        msPreviewOriginal = String.Empty
        mbAlreadyForced = False
        ' Blank terms are skipped, terms are joined with single spaces, and a term that contains a
        ' space is wrapped in double quotes. Example: {"lease", " ", "break clause"} gives: lease
        ' "break clause".
        If SearchText Is Nothing Then
            Me.txtSearchInDoc.Text = ""
        ElseIf SearchText.Count = 0 Then
            Me.txtSearchInDoc.Text = ""
        Else
            Me.txtSearchInDoc.Text = ""
            For Each s As String In SearchText
                If s.Trim <> "" Then
                    If Me.txtSearchInDoc.Text <> "" Then
                        Me.txtSearchInDoc.Text = Me.txtSearchInDoc.Text & " "
                    End If
                    If s.IndexOf(" ") > -1 Then
                        Me.txtSearchInDoc.Text = Me.txtSearchInDoc.Text & """" & s & """"
                    Else
                        Me.txtSearchInDoc.Text = Me.txtSearchInDoc.Text & s
                    End If
                End If
            Next
        End If
        ' A render timer still pending from an earlier request is dropped here, so the previous
        ' document cannot be rendered over the one now requested.
        If Me.mdtPreviewTimer IsNot Nothing Then
            Try
                Me.mdtPreviewTimer.Stop()
            Catch
            End Try
            Try
                Me.mdtPreviewTimer.Enabled = False
            Catch
            End Try
            Try
                Me.mdtPreviewTimer = Nothing
            Catch

            End Try
        End If
        If Me.mdtRefocusTimer IsNot Nothing Then
            Me.mnRefocusCounter = 0
            Try
                Me.mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                Me.mdtRefocusTimer.Enabled = False
            Catch
            End Try
            Try
                Me.mdtRefocusTimer = Nothing
            Catch

            End Try
        End If
        ' Runs before the empty-request exit, so an empty request, such as the one from
        ' PreviewEmptyDoc, blanks the view and starts no worker.
        Clear()
        ' Normally reuses the folder made in the constructor; a new folder is created only when
        ' the field is empty.
        If String.IsNullOrEmpty(Me.msTempFolder) Then
            Me.msTempFolder = Globals.CreateATempFolder(False)
        End If
        If String.IsNullOrEmpty(sPreviewDoc) And String.IsNullOrEmpty(sPreviewIMDocID) = True Then
            Clear()
            Exit Sub
        End If
        Dim sFilePath As String
        ' Without a source path, the name comes from the cleaned display name plus the type.
        ' Otherwise it is the source's file name. The ticks prefix gives successive requests
        ' different target names. Example: source "\\srv\docs\report.pdf" gives
        ' "<temp>\<ticks>_report.pdf".
        If String.IsNullOrEmpty(sPreviewDoc) Then
            sFilePath = Path.Combine(Me.msTempFolder, Date.Now.Ticks.ToString & "_" & Globals.MakeFilePathEvenSafer(sPreviewDocName) & "." & sPreviewDocType)
        Else
            sFilePath = Path.Combine(Me.msTempFolder, Date.Now.Ticks.ToString & "_" & Path.GetFileName(sPreviewDoc))
        End If
        ' When the path is over 200 characters, it is rebuilt without the extension, cut to its
        ' first 200 characters, and the extension is added back so the file type survives.
        ' Example: a 230-character stem with ".pdf" becomes 200 characters plus ".pdf", 204 in
        ' all.
        If sFilePath.Length > 200 Then
            If String.IsNullOrEmpty(sPreviewDoc) Then
                sFilePath = Path.Combine(Me.msTempFolder, Date.Now.Ticks.ToString & "_" & Globals.MakeFilePathEvenSafer(sPreviewDocName))
                If sFilePath.Length > 200 Then
                    sFilePath = sFilePath.Substring(0, 200) & "." & sPreviewDocType
                Else
                    sFilePath = sFilePath & "." & sPreviewDocType
                End If
            Else
                sFilePath = Path.Combine(Me.msTempFolder, Date.Now.Ticks.ToString & "_" & Path.GetFileNameWithoutExtension(sPreviewDoc))
                If sFilePath.Length > 200 Then
                    sFilePath = sFilePath.Substring(0, 200) & Path.GetExtension(sPreviewDoc)
                Else
                    sFilePath = sFilePath & Path.GetExtension(sPreviewDoc)
                End If
            End If

        End If
        ' An empty type, or "fol" in any letter case, gets ".html" appended after whatever
        ' extension the name already has, so the render tick and GetPreviewDoc treat the copy as
        ' an HTML page.
        If String.IsNullOrEmpty(sPreviewDocType) = True Then
            sFilePath = sFilePath & ".html"
        ElseIf sPreviewDocType.ToLower = "fol" Then
            sFilePath = sFilePath & ".html"
        End If
        Me.msPreviewDoc = sFilePath
        ' A worker starts on the first request, when at least a second has passed since the last
        ' start, or when the target path differs from the last one. Otherwise the call ends with
        ' the view already cleared and the previous worker still current.
        If Me.mdLastPreviewTime = Date.MinValue OrElse DateDiff(DateInterval.Second, Me.mdLastPreviewTime, Date.Now) >= 1 OrElse Me.msPreviewDoc <> Me.msLastPreviewDoc Then
            Me.mdLastPreviewTime = Date.Now
            Me.msLastPreviewDoc = Me.msPreviewDoc
            ' The previous worker is not stopped. Moving PreviewValues.oCurrentThread to the new
            ' thread below is what makes the old worker's next IsThreadCurrent check fail, so it
            ' leaves without touching the view.
            If Not Me.moCopyDocThread Is Nothing Then
                Me.moCopyDocThread = Nothing
            End If
            ' The worker reads its inputs from this PreviewValues, stored in ThreadPreviewDataSet
            ' under its own thread, instead of from the fields, which a later PreviewFile call may
            ' overwrite while it copies. mnVersion 0 is passed with the track reference to
            ' FastFileCopy.
            Dim oPV As New PreviewValues
            Me.msPreviewSource = sPreviewDoc
            Me.msPreviewIMDocID = sPreviewIMDocID
            Me.msPreviewDocName = sPreviewDocName
            Me.msPreviewDocType = sPreviewDocType
            Me.mnPreviewTrackReference = nPreviewTrackReference
            oPV.msPreviewSource = sPreviewDoc
            oPV.msPreviewDoc = Me.msPreviewDoc
            oPV.mnTrackReference = nPreviewTrackReference
            oPV.mnVersion = 0
            oPV.msType = sPreviewDocType
            ' An earlier 5-second timer is stopped and disposed so that only the newest request's
            ' timer can clear NetworkSecurity.FastCopyThread.
            If Not Me.mtEnoughAlready Is Nothing Then
                Try
                    Me.mtEnoughAlready.Stop()
                Catch
                End Try
                Try
                    Me.mtEnoughAlready.Dispose()
                Catch
                End Try
            End If
            Me.mtEnoughAlready = New Windows.Forms.Timer
            Me.mtEnoughAlready.Interval = 5000
            Me.mtEnoughAlready.Start()
            Me.moCopyDocThread = New System.Threading.Thread(AddressOf CopyDocToTemp)
            ' If the thread cannot be registered, the method returns without starting it.
            ' oCurrentThread then still names the earlier worker, even though moCopyDocThread
            ' already refers to the new, unstarted one.
            Try
                PreviewValues.ThreadPreviewDataSet.Add(Me.moCopyDocThread, oPV)
            Catch ex As Exception
                Exit Sub
            End Try
            ' Set before Start, so the worker's first IsThreadCurrent check already finds itself
            ' current. SetApartmentState has to come before Start, since a running thread's
            ' apartment cannot be changed.
            PreviewValues.oCurrentThread = Me.moCopyDocThread
            Me.moCopyDocThread.SetApartmentState(System.Threading.ApartmentState.STA)
            Me.moCopyDocThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Re-renders from the current fields after 500 ms without copying again. mbAlreadyForced,
    ''' which PreviewFile resets, limits this to one forced reload per PreviewFile call.
    ''' </summary>
    Public Sub ForceReload()
        If mbAlreadyForced = False Then
            mbAlreadyForced = True
            If Not Me.mdtPreviewTimer Is Nothing Then
                Me.mdtPreviewTimer.Stop()
                Me.mdtPreviewTimer = Nothing
            End If
            Me.mdtPreviewTimer = New Windows.Forms.Timer
            Me.mdtPreviewTimer.Interval = 500
            Me.mdtPreviewTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Prefix for MsgReader's TempGuid in GetPreviewDoc. It is combined with the last segment of
    ''' the temp folder path.
    ''' </summary>
    Public Property PreviewTempSubfolder As String = "KHPTSF"
    Private mbAlreadyForced As Boolean = False
    Private moCopyDocThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' The temp folder is created before InitializeComponent, so msTempFolder is set before the
    ''' first PreviewFile or CreatePreviewFileForText call.
    ''' </summary>
    Sub New()

        Me.msTempFolder = Globals.CreateATempFolder(False)
        ' This call is required by the designer.
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' This field initializer runs during construction on the creating thread, so moDispatcher is
    ''' the UI dispatcher. Workers use it to reach controls and to run IsThreadCurrent.
    ''' </summary>
    Private moDispatcher As Dispatcher = Me.Dispatcher
    ''' <summary>
    ''' Checks whether the local file behind a file URI exists. The extension is cut at its first
    ''' '%', or else at its first '#', so an escape or fragment after the real extension is not
    ''' taken as part of the name. Example: LocalPath "C:\t\a.pdf#page" has extension ".pdf#page",
    ''' which is cut to ".pdf", and "C:\t\a.pdf" is checked. Any failure gives False.
    ''' </summary>
    Private Function URIFileExists(ByVal oURI As System.Uri) As Boolean
        Dim sBaseLocation As String = String.Empty
        Try
            sBaseLocation = oURI.LocalPath
        Catch
            Return False
        End Try
        If String.IsNullOrEmpty(sBaseLocation) Then
            Return False
        End If
        Dim sExt As String = String.Empty
        Try
            sExt = System.IO.Path.GetExtension(sBaseLocation)
        Catch
            Return False
        End Try
        Try
            sBaseLocation = sBaseLocation.Substring(0, sBaseLocation.Length - sExt.Length)
        Catch
        End Try
        If sExt.IndexOf("%") > -1 And sExt.IndexOf("#") < -1 And sExt.IndexOf("#") < sExt.IndexOf("%") Then
            sBaseLocation = sBaseLocation & sExt.Substring(0, sExt.IndexOf("#"))
        ElseIf sExt.IndexOf("%") > -1 Then
            sBaseLocation = sBaseLocation & sExt.Substring(0, sExt.IndexOf("%"))
        ElseIf sExt.IndexOf("#") > -1 Then
            sBaseLocation = sBaseLocation & sExt.Substring(0, sExt.IndexOf("#"))
        Else
            sBaseLocation = sBaseLocation & sExt
        End If
        Try
            Return System.IO.File.Exists(sBaseLocation)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renders the document the worker prepared. It stops the timers, makes sure the temp folder
    ''' exists, clears the view, resolves the file name and copies the file again if needed. It then
    ''' picks a viewer by URL scheme, extension and previewer, adds the viewer to gPreview and shows
    ''' the display name. An exception while building the viewer blanks the name instead.
    ''' </summary>
    Private Sub mdtPreviewTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtPreviewTimer.Tick
        Dim bFastFileExists As Boolean
        Dim oPreview As System.Windows.Controls.WebBrowser = Nothing
        Dim oPDFViewer As Object = Nothing
        Dim oDCV As Object = Nothing
        Dim bFastFileExistsHasBeenTried As Boolean = False
        ' Stops and drops itself first, which makes each StartPreviewTimer or ForceReload call
        ' give a single render.
        If Not Me.mdtPreviewTimer Is Nothing Then
            Try
                Me.mdtPreviewTimer.Stop()
            Catch
            End Try
            Try
                Me.mdtPreviewTimer.Enabled = False
            Catch
            End Try
            Try
                Me.mdtPreviewTimer = Nothing
            Catch

            End Try
        End If
        If Not Me.mdtRefocusTimer Is Nothing Then
            Me.mnRefocusCounter = 0
            Try
                Me.mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                Me.mdtRefocusTimer.Enabled = False
            Catch
            End Try
            Try
                Me.mdtRefocusTimer = Nothing
            Catch

            End Try
        End If
        ' The folder may have been deleted since construction; it has to exist before files are
        ' copied or notice pages are written into it.
        If Directory.Exists(Me.msTempFolder) = False Then
            Directory.CreateDirectory(Me.msTempFolder)
        End If
        Clear()
        Dim sFileName As String = ""
        ' With no temp path, the document can only come from the GetIManageDocument handler, which
        ' writes directly into msPreviewDoc. No ID, or an empty answer, leaves the name blank, and
        ' the method ends below when sFileName is empty.
        If Me.msPreviewDoc = "" Then
            If Me.msPreviewIMDocID = "" Then
                Me.tbDocumentName.Text = ""
            Else
                Try
                    RaiseEvent GetIManageDocument(Me.msPreviewIMDocID, Me.msTempFolder, Me.msPreviewDoc)
                Catch ex As Exception
                    Me.tbDocumentName.Text = ""
                    Exit Sub
                End Try
                If Me.msPreviewDoc = "" Then
                    Me.tbDocumentName.Text = ""
                Else
                    sFileName = Me.msPreviewDoc
                    Try
                        If Me.msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            sFileName = Me.msPreviewDoc.Substring(Me.msPreviewDoc.LastIndexOf("/") + 1)
                        ElseIf Me.msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            sFileName = Me.msPreviewDoc.Substring(Me.msPreviewDoc.LastIndexOf("/") + 1)
                        Else
                            sFileName = Me.msPreviewDoc.Substring(Me.msPreviewDoc.LastIndexOf("\") + 1)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        Else
            ' With both a temp path and an IMDocID, the handler's path wins when it is non-empty
            ' and becomes msPreviewDoc; otherwise the temp path is kept.
            If Me.msPreviewIMDocID <> "" Then
                sFileName = ""
                Try
                    RaiseEvent GetIManageDocument(Me.msPreviewIMDocID, Me.msTempFolder, sFileName)
                Catch ex As Exception
                    sFileName = ""
                End Try
                If sFileName = "" Then
                    sFileName = Me.msPreviewDoc
                Else
                    Me.msPreviewDoc = sFileName
                End If
            Else
                sFileName = Me.msPreviewDoc
            End If
            Try
                If sFileName.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    sFileName = sFileName.Substring(Me.msPreviewDoc.LastIndexOf("/") + 1)
                ElseIf sFileName.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    sFileName = sFileName.Substring(Me.msPreviewDoc.LastIndexOf("/") + 1)
                Else
                    sFileName = sFileName.Substring(Me.msPreviewDoc.LastIndexOf("\") + 1)
                End If
            Catch ex As Exception
            End Try
            ' The name is cleaned by Globals.MakeFilePathEvenSafer before it is used under the
            ' temp folder. The target below is temp folder, backslash, cleaned name.
            sFileName = Globals.MakeFilePathEvenSafer(sFileName)
            Try
                ' Both branches do the same steps. They clear any file already at the target, mark
                ' the process busy, and probe msPreviewDoc with FastChecks.FastFileExists under a
                ' 1000 ms timeout. When the probe succeeds, http and https sources are downloaded
                ' and other sources are copied with NetworkSecurity.FileCopy, and copy errors are
                ' swallowed. The branches differ only in whether msPreviewDoc lies outside the
                ' temp folder, a prefix test that skips the work when it is outside and shorter
                ' than the folder path.
                If Me.msPreviewDoc.Length >= Me.msTempFolder.Length Then
                    If Me.msPreviewDoc.Substring(0, Me.msTempFolder.Length) <> Me.msTempFolder Then
                        If NetworkSecurity.FileExists(Me.msTempFolder & "\" & sFileName) Then
                            Try
                                NetworkSecurity.FileSetAttributes(Me.msTempFolder & "\" & sFileName, IO.FileAttributes.Normal)
                            Catch
                            End Try
                            Try
                                Globals.DeleteFileHard(Me.msTempFolder & "\" & sFileName)
                            Catch
                            End Try
                        End If
                        BusyOrNot.SetBusy()
                        FastChecks.Timeout = 1000
                        bFastFileExists = FastChecks.FastFileExists(Me.msPreviewDoc)
                        ' Records that the probe ran, so the existence check below reuses
                        ' bFastFileExists instead of waiting up to another second.
                        bFastFileExistsHasBeenTried = True
                        If bFastFileExists = True Then
                            Try
                                If Me.msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                                ElseIf Me.msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                                Else
                                    NetworkSecurity.FileCopy(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName, False, False)
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Else
                    If NetworkSecurity.FileExists(Me.msTempFolder & "\" & sFileName) Then
                        Try
                            NetworkSecurity.FileSetAttributes(Me.msTempFolder & "\" & sFileName, IO.FileAttributes.Normal)
                        Catch
                        End Try
                        Try
                            Globals.DeleteFileHard(Me.msTempFolder & "\" & sFileName)
                        Catch
                        End Try
                    End If
                    BusyOrNot.SetBusy()
                    FastChecks.Timeout = 1000
                    bFastFileExists = FastChecks.FastFileExists(Me.msPreviewDoc)
                    bFastFileExistsHasBeenTried = True
                    If bFastFileExists = True Then
                        Try
                            If Me.msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                            ElseIf Me.msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                            Else
                                NetworkSecurity.FileCopy(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName, False, False)
                            End If
                        Catch
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        ' Without a name there is nothing to show: both the IMDocID path and the handler answered
        ' nothing.
        If sFileName = "" Then
            Me.tbDocumentName.Text = ""
            Exit Sub
        End If

        ' Takes the text after the last '.', in upper case. A name with no '.' leaves the
        ' extension empty and falls through to the general cases below.
        Dim sFileExt As String = ""
        Try
            If sFileName.IndexOf(".") > -1 Then
                sFileExt = sFileName.Substring(sFileName.LastIndexOf(".") + 1).ToUpper
            End If
        Catch
        End Try
        ' Query strings are cut off. Example: "b.pdf?v=2" gives "PDF?V=2", which becomes "PDF".
        Try
            If sFileExt.IndexOf("?") > -1 Then
                sFileExt = sFileExt.Substring(0, sFileExt.IndexOf("?"))
            End If
        Catch
        End Try
        ' A second chance to fetch the file when the temp target is still missing. It uses the
        ' earlier probe result when there was one. Any exception blanks the name and ends the
        ' render.
        Try
            If Me.msPreviewDoc <> "about:blank" Then
                If NetworkSecurity.FileExists(Me.msTempFolder & "\" & sFileName) = False Then
                    If bFastFileExistsHasBeenTried = False Then
                        FastChecks.Timeout = 1000
                        bFastFileExists = FastChecks.FastFileExists(Me.msPreviewDoc)
                    End If
                    If bFastFileExists = True Then
                        If Me.msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                        ElseIf Me.msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            My.Computer.Network.DownloadFile(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName)
                        Else
                            NetworkSecurity.FileCopy(Me.msPreviewDoc, Me.msTempFolder & "\" & sFileName, False, False)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Try
                Me.tbDocumentName.Text = ""
                Return
            Catch
            End Try
        End Try

        Dim oUri As System.Uri
        If String.IsNullOrEmpty(Me.msPreviewDoc) Then
            Me.tbDocumentName.Text = ""
        Else
            Try

                oUri = Nothing

                ' http addresses with a web-page extension are opened directly in the browser;
                ' nothing is copied or converted for them.
                If Me.msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    Select Case sFileExt
                        Case "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                            oUri = New System.Uri(Me.msPreviewDoc)
                            oPreview = New System.Windows.Controls.WebBrowser
                            oPreview.Navigate(oUri)
                        Case Else
                            ' Records whether a PDF viewer object took the document. While it is
                            ' False, the browser path at the end of this case runs.
                            Dim bIsPDFHandled As Boolean = False

                            ' Pose.IsValidPDF is asked about the source address. For a corrupt
                            ' PDF, a notice with the HTML-encoded display name is written to the
                            ' temp name plus ".html", and the render ends here.
                            If sFileExt = "PDF" And Not Pose.IsValidPDF(Me.msPreviewDoc, String.Empty) Then
                                Dim sName As String = ""
                                Try
                                    sName = Globals.HTMLEncode(Me.msPreviewDocName)
                                Catch
                                End Try
                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf _
                                & "<html>" & vbCrLf _
                                & "  <head>" & vbCrLf _
                                & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf _
                                & "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf _
                                & "  </head>" & vbCrLf & vbCrLf _
                                & "  <body>" & vbCrLf _
                                & "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf _
                                & "    <table width:100%;table-layout:fixed;>" & vbCrLf _
                                & "      <tr>" & vbCrLf _
                                & "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf _
                                & "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & sName & "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf _
                                & "        </td>" & vbCrLf _
                                & "      </tr>" & vbCrLf _
                                & "    </table>" & vbCrLf _
                                & "    </div>" & vbCrLf _
                                & "  </body>" & vbCrLf _
                                & "</html>"
                                NetworkSecurity.FileWriteAllText(Path.Combine(Me.msTempFolder, sFileName) & ".html", sHTML, System.Text.Encoding.UTF8)
                                oPreview = New System.Windows.Controls.WebBrowser
                                oUri = New System.Uri(Path.Combine(Me.msTempFolder, sFileName) & ".html")
                                If URIFileExists(oUri) = False Then
                                    oPreview.Navigate("about:blank")
                                Else
                                    oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                End If
                                Exit Sub
                            End If

                            ' The Evlavel viewer is given the source address directly. If
                            ' SetDocument throws, bIsPDFHandled stays False and the browser path
                            ' below takes over.
                            If sFileExt = "PDF" And PreviewControl.AdobePreviewer = "Evlavel" Then
                                Try
                                    Me.oEvlavelViewer.Visibility = Windows.Visibility.Visible
                                    Me.oEvlavelViewer.SetDocument(Me.msPreviewDoc)
                                    bIsPDFHandled = True
                                Catch
                                End Try
                                oUri = New System.Uri("about:blank")
                                oPreview = Nothing
                            End If
                            ' The viewer comes from Globals.CreateDevExpressViewer and is fed
                            ' through a late-bound DocumentSource. The branch needs both the
                            ' "DevExpress" previewer and Globals.HasDevExpressViewer.
                            If sFileExt = "PDF" And PreviewControl.AdobePreviewer = "DevExpress" And Globals.HasDevExpressViewer = True Then
                                Try
                                    oDCV = Globals.CreateDevExpressViewer
                                    With oDCV
                                        .DocumentSource = Me.msPreviewDoc
                                    End With
                                    bIsPDFHandled = True
                                Catch
                                End Try
                                oUri = New System.Uri("about:blank")
                                oPreview = Nothing
                            End If
                            ' If the temp copy exists, GetPreviewDoc turns it into something the
                            ' browser can show. Otherwise the browser navigates to the remote
                            ' address itself.
                            If bIsPDFHandled = False Then
                                If NetworkSecurity.FileExists(Me.msTempFolder & "\" & sFileName) = True Then
                                    oUri = GetPreviewDoc(Me.msTempFolder & "\" & sFileName, Me.msPreviewDoc, New System.Uri("about:blank"))
                                    oPreview = New System.Windows.Controls.WebBrowser
                                    oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                Else
                                    oPreview = New System.Windows.Controls.WebBrowser
                                    oUri = New System.Uri(Me.msPreviewDoc)
                                    oPreview.Navigate(oUri)
                                End If
                            End If
                    End Select
                ElseIf Me.msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    Select Case sFileExt
                        Case "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                            oUri = New System.Uri(Me.msPreviewDoc)
                            oPreview = New System.Windows.Controls.WebBrowser
                            oPreview.Navigate(oUri)
                        Case Else
                            Dim bIsPDFHandled As Boolean = False

                            If sFileExt = "PDF" And Not Pose.IsValidPDF(Me.msPreviewDoc, String.Empty) Then
                                Dim sName As String = ""
                                Try
                                    sName = Globals.HTMLEncode(Me.msPreviewDocName)
                                Catch
                                End Try
                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf _
                                & "<html>" & vbCrLf _
                                & "  <head>" & vbCrLf _
                                & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf _
                                & "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf _
                                & "  </head>" & vbCrLf & vbCrLf _
                                & "  <body>" & vbCrLf _
                                & "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf _
                                & "    <table width:100%;table-layout:fixed;>" & vbCrLf _
                                & "      <tr>" & vbCrLf _
                                & "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf _
                                & "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & sName & "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf _
                                & "        </td>" & vbCrLf _
                                & "      </tr>" & vbCrLf _
                                & "    </table>" & vbCrLf _
                                & "    </div>" & vbCrLf _
                                & "  </body>" & vbCrLf _
                                & "</html>"
                                NetworkSecurity.FileWriteAllText(Path.Combine(Me.msTempFolder, sFileName) & ".html", sHTML, System.Text.Encoding.UTF8)
                                oPreview = New System.Windows.Controls.WebBrowser
                                oUri = New System.Uri(Path.Combine(Me.msTempFolder, sFileName) & ".html")
                                If URIFileExists(oUri) = False Then
                                    oPreview.Navigate("about:blank")
                                Else
                                    oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                End If
                                Exit Sub
                            End If

                            If sFileExt = "PDF" And PreviewControl.AdobePreviewer = "Evlavel" Then
                                Try
                                    Me.oEvlavelViewer.Visibility = Windows.Visibility.Visible
                                    Me.oEvlavelViewer.SetDocument(Me.msPreviewDoc)
                                    bIsPDFHandled = True
                                Catch
                                End Try
                                oUri = New System.Uri("about:blank")
                                oPreview = Nothing
                            End If
                            If sFileExt = "PDF" And PreviewControl.AdobePreviewer = "DevExpress" And Globals.HasDevExpressViewer = True Then
                                Try
                                    oDCV = Globals.CreateDevExpressViewer
                                    With oDCV
                                        .DocumentSource = Me.msPreviewDoc
                                    End With
                                    bIsPDFHandled = True
                                Catch
                                End Try
                                oUri = New System.Uri("about:blank")
                                oPreview = Nothing
                            End If
                            If bIsPDFHandled = False Then
                                If NetworkSecurity.FileExists(Me.msTempFolder & "\" & sFileName) = True Then
                                    oPreview = New System.Windows.Controls.WebBrowser
                                    oUri = GetPreviewDoc(Me.msTempFolder & "\" & sFileName, Me.msPreviewDoc, New System.Uri("about:blank"))
                                    oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                                Else
                                    oPreview = New System.Windows.Controls.WebBrowser
                                    oUri = New System.Uri(Me.msPreviewDoc)
                                    oPreview.Navigate(oUri)
                                End If
                            End If
                    End Select
                Else
                    ' Local-path branch. Both panels are hidden first. When the probe did not
                    ' confirm the file, an empty path or a missing file shows gTimedOut, and a
                    ' folder shows only its display name; each of these ends the render.
                    Me.gNotFound.Visibility = Visibility.Collapsed
                    Me.gTimedOut.Visibility = Visibility.Collapsed
                    If bFastFileExists = False Then
                        If String.IsNullOrEmpty(Me.msPreviewDoc) = True Then
                            Me.gTimedOut.Visibility = Visibility.Visible
                            Exit Sub
                        End If
                        If Directory.Exists(Me.msPreviewDoc) = True Then
                            Me.tbDocumentName.Text = Me.msPreviewDocName
                            Exit Sub
                        End If
                        If File.Exists(Me.msPreviewDoc) = False Then
                            Me.gTimedOut.Visibility = Visibility.Visible
                            Exit Sub
                        End If
                    End If
                    ' A corrupt local PDF gets the same notice page as in the URL branches, and
                    ' the browser is pointed at it when URIFileExists confirms it was written.
                    If sFileExt = "PDF" And Not Pose.IsValidPDF(Me.msPreviewDoc, String.Empty) Then
                        Dim sName As String = ""
                        Try
                            sName = Globals.HTMLEncode(Me.msPreviewDocName)
                        Catch
                        End Try
                        Dim sHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf _
                        & "<html>" & vbCrLf _
                        & "  <head>" & vbCrLf _
                        & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf _
                        & "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf _
                        & "  </head>" & vbCrLf & vbCrLf _
                        & "  <body>" & vbCrLf _
                        & "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf _
                        & "    <table width:100%;table-layout:fixed;>" & vbCrLf _
                        & "      <tr>" & vbCrLf _
                        & "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf _
                        & "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & sName & "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf _
                        & "        </td>" & vbCrLf _
                        & "      </tr>" & vbCrLf _
                        & "    </table>" & vbCrLf _
                        & "    </div>" & vbCrLf _
                        & "  </body>" & vbCrLf _
                        & "</html>"
                        NetworkSecurity.FileWriteAllText(Path.Combine(Me.msTempFolder, sFileName) & ".html", sHTML, System.Text.Encoding.UTF8)
                        oPreview = New System.Windows.Controls.WebBrowser
                        oUri = New System.Uri(Path.Combine(Me.msTempFolder, sFileName) & ".html")
                        If URIFileExists(oUri) = False Then
                            oPreview.Navigate("about:blank")
                        Else
                            oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                        End If
                    ElseIf sFileExt = "PDF" And PreviewControl.AdobePreviewer = "Evlavel" Then
                        Try
                            If NetworkSecurity.FileExists(Me.msPreviewDoc) = True Then
                                Me.oEvlavelViewer.Visibility = Windows.Visibility.Visible
                                Me.oEvlavelViewer.SetDocument(Me.msPreviewDoc)
                            End If
                        Catch
                        End Try
                        If Me.oEvlavelViewer.Visibility = Windows.Visibility.Visible Then
                            oUri = New System.Uri("about:blank")
                            oPreview = Nothing
                        Else
                            oPreview = New System.Windows.Controls.WebBrowser
                            oUri = GetPreviewDoc(Path.Combine(Me.msTempFolder, sFileName) & ".html", Me.msPreviewDoc, New System.Uri("about:blank"))
                            If URIFileExists(oUri) = False Then
                                oPreview.Navigate("about:blank")
                            Else
                                oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                            End If
                        End If
                    ElseIf sFileExt = "PDF" And PreviewControl.AdobePreviewer = "DevExpress" And Globals.HasDevExpressViewer = True Then
                        Try
                            If NetworkSecurity.FileExists(Me.msPreviewDoc) = True Then
                                oDCV = Globals.CreateDevExpressViewer
                                With oDCV
                                    .Margin = New Windows.Thickness(2)
                                    Try
                                        .DocumentSource = Me.msPreviewDoc
                                    Catch ex As Exception
                                        If Microsoft.VisualBasic.TypeName(ex) = "MissingOrInvalidPdfPasswordException" Then
                                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                            sHTML = sHTML & vbCrLf & "<html>"
                                            sHTML = sHTML & vbCrLf & "  <head>"
                                            sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                            sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                            sHTML = sHTML & vbCrLf & "  </head>"
                                            sHTML = sHTML & vbCrLf & ""
                                            sHTML = sHTML & vbCrLf & "  <body>"
                                            sHTML = sHTML & vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                            sHTML = sHTML & vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is encrypted."
                                            sHTML = sHTML & vbCrLf & "    </div>"
                                            sHTML = sHTML & vbCrLf & "  </body>"
                                            sHTML = sHTML & vbCrLf & "</html>"
                                            NetworkSecurity.FileWriteAllText(Path.Combine(Me.msTempFolder, sFileName) & ".html", sHTML, System.Text.Encoding.UTF8)
                                            oDCV = Nothing
                                        End If
                                    End Try
                                End With
                            End If
                        Catch
                        End Try
                        ' A viewer that survived means it holds the document, so no browser is
                        ' made; otherwise the browser fallback runs.
                        If Not oDCV Is Nothing Then
                            oUri = New System.Uri("about:blank")
                            oPreview = Nothing
                        Else
                            oPreview = New System.Windows.Controls.WebBrowser
                            oUri = GetPreviewDoc(Path.Combine(Me.msTempFolder, sFileName) & ".html", Me.msPreviewDoc, New System.Uri("about:blank"))
                            If URIFileExists(oUri) = False Then
                                oPreview.Navigate("about:blank")
                            Else
                                oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                            End If
                        End If
                    Else
                        ' Other local files: a folder still shows only its display name. Otherwise
                        ' GetPreviewDoc converts the temp copy, and a URI whose file cannot be
                        ' found makes the browser show about:blank.
                        If bFastFileExists = False Then
                            If System.IO.Directory.Exists(Me.msPreviewDoc) Then
                                Me.tbDocumentName.Text = Me.msPreviewDocName
                                Exit Sub
                            End If
                        End If
                        oPreview = New System.Windows.Controls.WebBrowser
                        oUri = GetPreviewDoc(Me.msTempFolder & "\" & sFileName, Me.msPreviewDoc, New System.Uri("about:blank"))
                        If URIFileExists(oUri) = False Then
                            oPreview.Navigate("about:blank")
                        Else
                            oPreview.Navigate(oUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                        End If
                    End If
                End If
                ' With no browser, whichever viewer object was created is added. The "Evlavel"
                ' viewer is declared in the XAML and needs no adding.
                If oPreview Is Nothing Then
                    If Me.oEvlavelViewer.Visibility <> Windows.Visibility.Visible Then
                        If Not oPDFViewer Is Nothing Then
                            Try
                                With oPDFViewer
                                    .Margin = New Windows.Thickness(1)
                                    gPreview.Children.Add(oPDFViewer)
                                End With
                            Catch ex As Exception
                            End Try
                        ElseIf Not oDCV Is Nothing Then
                            Try
                                With oDCV
                                    .Margin = New Windows.Thickness(1)
                                    gPreview.Children.Add(oDCV)
                                End With
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Else
                    ' A blank target adds no browser, so gPreview stays empty unless a viewer
                    ' object was added.
                    If oUri.ToString <> "about:blank" Then
                        oPreview.Margin = New Windows.Thickness(1)
                        Me.gPreview.Children.Add(oPreview)
                    End If
                End If
                ' The display name is shown only after a viewer has been set up without an
                ' exception. The catch below blanks it instead.
                Me.tbDocumentName.Text = Me.msPreviewDocName
                oPreview = Nothing
            Catch ex As Exception
                Try
                    Me.tbDocumentName.Text = ""
                    Return
                Catch
                End Try
            End Try
        End If
    End Sub
    Public Shared Sub DummySub()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Turns a local file into a URI that the browser can show, mostly by writing a generated page
    ''' to newDoc plus ".html". It deletes any old page of that name first. Then it writes a page
    ''' for a missing file, a corrupt PDF, rendered PDF or TIFF pages, mail, an image, or an
    ''' unsupported type, or it gets HTML from Pose. Some types return a URI to newDoc itself or to
    ''' Pose's output instead. The closing check returns newDoc.html only when both files exist, and
    ''' about:blank otherwise.
    ''' </summary>
    Private Function GetPreviewDoc(ByVal newDoc As String, ByVal originalDocLocation As String, ByVal CurrentUri As System.Uri) As System.Uri
        mbIsPDF = False
        Try
            If String.IsNullOrEmpty(newDoc) = True Then
                Return New System.Uri("about:blank")
            End If
        Catch
        End Try
        If newDoc = "about:blank" Then
            Try
                Return New System.Uri("about:blank")
            Catch
                Return Nothing
            End Try
        Else
            Dim bSameDoc As Boolean = False
            Try
                If CurrentUri Is Nothing Then
                    CurrentUri = New System.Uri("about:blank")
                End If
                ' When CurrentUri already points to newDoc.html, the current URI is returned and
                ' no files are touched. Every call in this class passes about:blank, so the
                ' conversion below runs.
                bSameDoc = (New System.Uri(newDoc & ".html").ToString = CurrentUri.ToString)
            Catch
            End Try
            If bSameDoc = False Then
                Dim bFileExists As Boolean = False
                Try
                    ' The old page is removed first, so the closing check finds only a page
                    ' written during this call.
                    bFileExists = NetworkSecurity.FileExists(newDoc & ".html")
                    If bFileExists Then
                        Try

                            Try
                                NetworkSecurity.FileSetAttributes(newDoc & ".html", IO.FileAttributes.Normal)
                            Catch
                            End Try
                            Try
                                Globals.DeleteFileHard(newDoc & ".html")
                            Catch
                            End Try
                            bFileExists = False
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                End Try
                If bFileExists = False Then
                    bFileExists = False
                    Try
                        bFileExists = NetworkSecurity.FileExists(newDoc)
                    Catch
                    End Try
                    ' For a missing source, a "could not be found" notice is written to
                    ' newDoc.html. The closing check also needs newDoc itself to exist, so this
                    ' case returns about:blank.
                    If bFileExists = False Then
                        Try

                            Dim sName As String = ""
                            Try
                                sName = Globals.HTMLEncode(msPreviewDocName)
                            Catch
                            End Try
                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf _
                            & "<html>" & vbCrLf _
                            & "  <head>" & vbCrLf _
                            & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf _
                            & "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf _
                            & "  </head>" & vbCrLf & vbCrLf _
                            & "  <body>" & vbCrLf _
                            & "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf _
                            & "    <table width:100%;table-layout:fixed;>" & vbCrLf _
                            & "      <tr>" & vbCrLf _
                            & "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf _
                            & "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & sName & "</span> cannot be previewed.<br><br>The file could not be found." & vbCrLf _
                            & "        </td>" & vbCrLf _
                            & "      </tr>" & vbCrLf _
                            & "    </table>" & vbCrLf _
                            & "    </div>" & vbCrLf _
                            & "  </body>" & vbCrLf _
                            & "</html>"

                            NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)

                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch ex2 As Exception
                                Return Nothing
                            End Try
                        End Try
                    Else
                        ' The extension is the text after the last '.', in upper case. Without a
                        ' '.', LastIndexOf gives -1, the whole path is used, and the
                        ' unsupported-type page follows.
                        Dim sLC As String = ""
                        Try
                            sLC = newDoc.Substring(newDoc.LastIndexOf(".") + 1).ToUpper
                        Catch
                        End Try
                        ' A corrupt PDF's notice page is returned directly, before the previewer
                        ' rules below are applied.
                        If sLC = "PDF" And Not Pose.IsValidPDF(newDoc, String.Empty) Then
                            Dim sName As String = ""
                            Try
                                sName = Globals.HTMLEncode(msPreviewDocName)
                            Catch
                            End Try
                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf _
                            & "<html>" & vbCrLf _
                            & "  <head>" & vbCrLf _
                            & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf _
                            & "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf _
                            & "  </head>" & vbCrLf & vbCrLf _
                            & "  <body>" & vbCrLf _
                            & "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf _
                            & "    <table width:100%;table-layout:fixed;>" & vbCrLf _
                            & "      <tr>" & vbCrLf _
                            & "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf _
                            & "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & sName & "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf _
                            & "        </td>" & vbCrLf _
                            & "      </tr>" & vbCrLf _
                            & "    </table>" & vbCrLf _
                            & "    </div>" & vbCrLf _
                            & "  </body>" & vbCrLf _
                            & "</html>"

                            NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)
                            CurrentUri = New System.Uri(newDoc & ".html")
                            Return CurrentUri
                        End If

                        ' A PDF is rerouted to "PDFNOADOBE", the conversion path, when the chosen
                        ' previewer cannot show it. This happens for "Adobe" without
                        ' RegCode.IsAcrobatActive, for "Moon" or "GhostScript" without
                        ' RegCode.IsGhostscriptActive, and for "DevExpress" when neither that nor
                        ' Globals.HasDevExpressViewer holds. It always happens for "Evlavel".
                        If sLC = "PDF" And PreviewControl.AdobePreviewer = "Adobe" And Not (RegCode.IsAcrobatActive) Then
                            sLC = "PDFNOADOBE"
                        ElseIf sLC = "PDF" And PreviewControl.AdobePreviewer = "Evlavel" Then
                            sLC = "PDFNOADOBE"
                        ElseIf sLC = "PDF" And PreviewControl.AdobePreviewer = "Moon" And Not (RegCode.IsGhostscriptActive) Then
                            sLC = "PDFNOADOBE"
                        ElseIf sLC = "PDF" And PreviewControl.AdobePreviewer = "DevExpress" And Not RegCode.IsGhostscriptActive And Not Globals.HasDevExpressViewer Then
                            sLC = "PDFNOADOBE"
                        ElseIf sLC = "PDF" And PreviewControl.AdobePreviewer = "GhostScript" And Not RegCode.IsGhostscriptActive Then
                            sLC = "PDFNOADOBE"
                        End If

                        Select Case sLC
                            Case "PDF"
                                mbIsPDF = True
                                ' With "Adobe", the path is cut at the last ".pdf" in any case and
                                ' a lower-case ".pdf" is added, so "a.PDF" becomes "a.pdf". Search
                                ' terms lose quotes and asterisks, are joined with spaces and are
                                ' wrapped in quotes. Example: {"con*tract", "deed"} gives
                                ' "#search="contract deed"". If every term is empty after
                                ' stripping, the plain file URI is returned.
                                If PreviewControl.AdobePreviewer = "Adobe" Then
                                    newDoc = newDoc.Substring(0, newDoc.LastIndexOf(".pdf", StringComparison.CurrentCultureIgnoreCase)) & ".pdf"
                                    Try
                                        If Not SearchText Is Nothing Then
                                            If SearchText.Count > 0 Then
                                                Dim sSearchString As String = """"
                                                For Each s As String In SearchText
                                                    s = s.Replace("""", "").Replace("*", "")
                                                    If Not String.IsNullOrEmpty(s) Then
                                                        If sSearchString <> """" Then
                                                            sSearchString = sSearchString & " "
                                                        End If
                                                        sSearchString = sSearchString & s.Replace("""", "")
                                                    End If
                                                Next
                                                If sSearchString <> """" Then
                                                    sSearchString = sSearchString & """"
                                                    Return New System.Uri(newDoc & "#search=" & sSearchString)
                                                Else
                                                    Return New System.Uri(newDoc)
                                                End If
                                            End If
                                        End If
                                        Return New System.Uri(newDoc)
                                    Catch ex As Exception
                                        Try
                                            Return New System.Uri("about:blank")
                                        Catch
                                            Return Nothing
                                        End Try
                                    End Try
                                ElseIf RegCode.IsGhostscriptActive Then
                                    If String.IsNullOrEmpty(RegCode.GhostScriptPath) = False Then
                                        BusyOrNot.SetBusy()
                                        Dim oPDFRen As New PDFRendering
                                        oPDFRen.PDFFile = newDoc
                                        Dim sDirectory As String
                                        Dim sThisGuid As String = Guid.NewGuid.ToString.Replace("-", "")
                                        oPDFRen.FirstPage = 1
                                        oPDFRen.LastPage = 11
                                        oPDFRen.Resolution = 150
                                        oPDFRen.ColourDepth = 3
                                        sDirectory = oPDFRen.RenderImages(sThisGuid)

                                        ' The counter starts at 10000, and Substring(1) of each
                                        ' value gives a four-digit page suffix: 10001 gives
                                        ' "0001". Pages are listed until one is missing. Example:
                                        ' three pages list _0001 to _0003 and stop at _0004.
                                        ' Twelve pages list _0001 to _0010, and then at 10011 the
                                        ' "HTMLWarningPreview" image is saved and added, and the
                                        ' list ends.
                                        Dim nFileCount As Integer = 10000
                                        If String.IsNullOrEmpty(sDirectory) = False Then

                                            If sDirectory = newDoc Then
                                                Return New System.Uri(newDoc)
                                            Else
                                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                                sHTML = sHTML & vbCrLf & "<html>"
                                                sHTML = sHTML & vbCrLf & "  <head>"
                                                sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                                sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                                sHTML = sHTML & vbCrLf & "  </head>"
                                                sHTML = sHTML & vbCrLf & ""
                                                sHTML = sHTML & vbCrLf & "  <body>"
                                                Try
                                                    ' Keeps only the folder of the returned path, with
                                                    ' its trailing backslash. The page image names are
                                                    ' built from that folder and the GUID.
                                                    sDirectory = sDirectory.Substring(0, sDirectory.LastIndexOf("\") + 1)
                                                Catch ex As Exception
                                                    Return New System.Uri(newDoc)
                                                End Try

                                                Do
                                                    nFileCount += 1
                                                    Try
                                                        If nFileCount >= 10011 Then
                                                            ResCode.GetImage("HTMLWarningPreview", "en-IE").Save(sDirectory & "HTMLWarningPreview" & sThisGuid & ".png", System.Drawing.Imaging.ImageFormat.Png)
                                                            sHTML = sHTML & vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New System.Uri(sDirectory & "HTMLWarningPreview" & sThisGuid & ".png").AbsoluteUri.ToString() & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                                            Exit Do
                                                        End If
                                                        If NetworkSecurity.FileExists(sDirectory & sThisGuid & "_" & nFileCount.ToString.Substring(1) & ".png") Then
                                                            sHTML = sHTML & vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New System.Uri(sDirectory & sThisGuid & "_" & nFileCount.ToString.Substring(1) & ".png").AbsoluteUri.ToString() & """ alt=""Page""></div>"
                                                        Else
                                                            Exit Do
                                                        End If
                                                    Catch ex As Exception
                                                        Exit Do
                                                    End Try
                                                Loop
                                                sHTML = sHTML & vbCrLf & "    </div>"
                                                sHTML = sHTML & vbCrLf & "  </body>"
                                                sHTML = sHTML & vbCrLf & "</html>"
                                                ' The page of images goes to newDoc.html, which the
                                                ' closing check returns since newDoc exists.
                                                NetworkSecurity.FileWriteAllText((newDoc) & ".html", sHTML, System.Text.Encoding.UTF8)
                                            End If
                                        Else
                                            Return New System.Uri(newDoc)
                                        End If
                                    End If
                                Else
                                    Try
                                        Return New System.Uri(newDoc)
                                    Catch ex As Exception
                                        Try
                                            Return New System.Uri("about:blank")
                                        Catch
                                            Return Nothing
                                        End Try
                                    End Try
                                End If
                            ' TIFF pages are rendered into a GUID-named folder beside the file, or
                            ' into a new temp folder if that path cannot be built. Pages are named
                            ' through 1000 + i with the first digit removed: page 7 gives
                            ' "Page007.png".
                            Case "TIF", "TIFF"
                                BusyOrNot.SetBusy()
                                Dim oTR As New TiffReader.TiffReader
                                Dim oGuid = Guid.NewGuid()
                                Dim sGuid As String = oGuid.ToString.Replace("-", "")
                                oTR.FileName = newDoc
                                Dim sFolderName As String
                                Try
                                    sFolderName = newDoc.Substring(0, newDoc.LastIndexOf("\") + 1) & sGuid
                                    Try
                                        Directory.CreateDirectory(sFolderName)
                                    Catch ex2 As Exception
                                    End Try
                                Catch ex As Exception
                                    sFolderName = Globals.CreateATempFolder(False)
                                End Try
                                oTR.RenderTo = sFolderName
                                oTR.Render()
                                Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                sHTML = sHTML & vbCrLf & "<html>"
                                sHTML = sHTML & vbCrLf & "  <head>"
                                sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                sHTML = sHTML & vbCrLf & "  </head>"
                                sHTML = sHTML & vbCrLf & ""
                                sHTML = sHTML & vbCrLf & "  <body>"
                                Dim i As Integer
                                For i = 1000 + 1 To 1000 + oTR.NumberOfPages
                                    sHTML = sHTML & vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New System.Uri(sFolderName & "\Page" & i.ToString.Substring(1) & ".png").AbsoluteUri.ToString() & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                Next
                                oTR = Nothing
                                sHTML = sHTML & vbCrLf & "    </div>"
                                sHTML = sHTML & vbCrLf & "  </body>"
                                sHTML = sHTML & vbCrLf & "</html>"
                                NetworkSecurity.FileWriteAllText((newDoc) & ".html", sHTML, System.Text.Encoding.UTF8)
                            ' For HTML, search hits are marked in the file itself, not in a copy,
                            ' and the file is returned.
                            Case "HTM", "HTML"

                                GetFileHits(newDoc)
                                Try
                                    Return New System.Uri(newDoc)
                                Catch
                                    Try
                                        Return New System.Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' The message body is read with its header and with LDAP turned off.
                            ' TempGuid is the subfolder prefix plus the last segment of the temp
                            ' folder path: for "C:\T\abc" it is "KHPTSF\abc". The body is written
                            ' to newDoc.html, and hits are marked there.
                            Case "MSG", "OFT"
                                Try
                                    Dim oMsg As New MsgReader.MsgReader
                                    oMsg.IncludeHeader = True
                                    oMsg.NoLDAP(True)
                                    If Me.msTempFolder <> "" Then
                                        If Me.msTempFolder.LastIndexOf("\") > -1 Then
                                            oMsg.TempGuid = Me.PreviewTempSubfolder & "\" & Me.msTempFolder.Substring(Me.msTempFolder.LastIndexOf("\") + 1)
                                        Else
                                            oMsg.TempGuid = Me.PreviewTempSubfolder
                                        End If
                                    Else
                                        oMsg.TempGuid = Me.PreviewTempSubfolder
                                    End If
                                    oMsg.LoadFile(newDoc)
                                    NetworkSecurity.FileWriteAllText(newDoc & ".html", oMsg.HTMLBody, System.Text.Encoding.UTF8)
                                    GetFileHits(newDoc & ".html")
                                Catch ex As Exception
                                    Try
                                        Return New System.Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' These types, and PDFs redirected to "PDFNOADOBE", are converted by
                            ' Pose into the same folder under the same base name. An "ok" response
                            ' returns Pose's converted file after its hits are marked. Any other
                            ' response falls through to the closing check. If ConvertToHTML
                            ' throws, oResult stays Nothing, reading its Response throws, and the
                            ' outer catch returns about:blank.
                            Case "DOC", "DOCX", "RTF", "PPT", "PPTX", "XLS", "XLSX", "INI", "TXT", "LOG", "PDFNOADOBE", "EML"
                                ' If this file Is a Word, RTF, Excel, PowerPoint, PDF, Plain text Or EML then use PoSE to view
                                If sLC = "PDFNOADOBE" Then
                                    sLC = "PDF"
                                End If
                                Try
                                    Dim bDocExists As Boolean = False
                                    Try
                                        bDocExists = NetworkSecurity.FileExists(newDoc)
                                    Catch
                                    End Try
                                    If bDocExists Then
                                        Dim oResult As ConverterResult = Nothing
                                        Dim sConvToDir As String = System.IO.Path.GetDirectoryName(newDoc)
                                        Dim sConverted As String = System.IO.Path.GetFileNameWithoutExtension(newDoc)
                                        Try
                                            oResult = Pose.ConvertToHTML(newDoc, sConvToDir, sConverted, True)
                                        Catch
                                        End Try
                                        If oResult.Response = Pose.ConverterResponse.ok Then
                                            GetFileHits(oResult.ConvertedFile)
                                            Return New System.Uri(oResult.ConvertedFile)
                                        End If
                                    Else
                                        If String.IsNullOrEmpty(newDoc) Then
                                            newDoc = "(no name specified)"
                                        End If
                                        Try
                                            Return New System.Uri("about:blank")
                                        Catch
                                            Return Nothing
                                        End Try
                                    End If
                                Catch ex As Exception
                                    Try
                                        Return New System.Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' An image is wrapped in a page that points to it by absolute file URI
                            ' and scales it to the page width.
                            Case "JPG", "JPEG", "GIF", "BMP", "PNG", "G3N"
                                Try
                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML = sHTML & vbCrLf & "<html>"
                                    sHTML = sHTML & vbCrLf & "  <head>"
                                    sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                    sHTML = sHTML & vbCrLf & "  </head>"
                                    sHTML = sHTML & vbCrLf & ""
                                    sHTML = sHTML & vbCrLf & "  <body>"
                                    sHTML = sHTML & vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New System.Uri(newDoc).AbsoluteUri.ToString() & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                    sHTML = sHTML & vbCrLf & "    </div>"
                                    sHTML = sHTML & vbCrLf & "  </body>"
                                    sHTML = sHTML & vbCrLf & "</html>"
                                    NetworkSecurity.FileWriteAllText((newDoc) & ".html", sHTML, System.Text.Encoding.UTF8)
                                Catch ex As Exception
                                    Try
                                        Return New System.Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' XPS files are returned as they are for the browser to open.
                            Case "XPS"
                                Return New System.Uri(newDoc)
                            ' Unsupported types get a notice that names the file by URI and quotes
                            ' the upper-case extension.
                            Case Else
                                Try
                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML = sHTML & vbCrLf & "<html>"
                                    sHTML = sHTML & vbCrLf & "  <head>"
                                    sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                    sHTML = sHTML & vbCrLf & "  </head>"
                                    sHTML = sHTML & vbCrLf & ""
                                    sHTML = sHTML & vbCrLf & "  <body>"
                                    sHTML = sHTML & vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                    sHTML = sHTML & vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New System.Uri(newDoc).AbsoluteUri.ToString() & " cannot be previewed.<br><br>""" & sLC & """ files are not supported by the Previewer."
                                    sHTML = sHTML & vbCrLf & "    </div>"
                                    sHTML = sHTML & vbCrLf & "  </body>"
                                    sHTML = sHTML & vbCrLf & "</html>"
                                    NetworkSecurity.FileWriteAllText((newDoc) & ".html", sHTML, System.Text.Encoding.UTF8)
                                Catch ex As Exception
                                    Try
                                        Return New System.Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                        End Select
                    End If
                End If
                ' Closing check for the branches that write newDoc.html: both the source and the
                ' page must exist. Otherwise, for example when the conversion failed, the result
                ' is about:blank.
                Try
                    If System.IO.File.Exists(newDoc) = True AndAlso System.IO.File.Exists(newDoc & ".html") = True Then
                        Return New System.Uri(newDoc & ".html")
                    Else
                        Return New System.Uri("about:blank")
                    End If
                Catch ex As Exception
                    Try
                        Return New System.Uri("about:blank")
                    Catch
                        Return Nothing
                    End Try
                End Try
            Else
                Return CurrentUri
            End If
        End If
    End Function


    Private disposedValue As Boolean    ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not Me.mdtPreviewTimer Is Nothing Then
                    Try
                        Me.mdtPreviewTimer.Stop()
                    Catch
                    End Try
                    Try
                        Me.mdtPreviewTimer.Enabled = False
                    Catch

                    End Try
                    Try
                        Me.mdtPreviewTimer = Nothing
                    Catch

                    End Try
                End If
                If Not Me.mdtRefocusTimer Is Nothing Then
                    Me.mnRefocusCounter = 0
                    Try
                        Me.mdtRefocusTimer.Stop()
                    Catch

                    End Try
                    Try
                        Me.mdtRefocusTimer.Enabled = False
                    Catch

                    End Try
                    Try
                        Me.mdtRefocusTimer = Nothing
                    Catch

                    End Try
                End If
                Me.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do Not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' One counter is shared by all terms, so hit numbers and anchors go on from one term to the
    ''' next within the file.
    ''' </summary>
    Private Sub GetFileHits(ByVal sFile As String)
        Dim nHitCounter As Integer = 1

        If Not SearchText Is Nothing Then
            If SearchText.Count <> 0 Then
                For Each s As String In SearchText
                    GetFileHits(sFile, s, nHitCounter)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole file as UTF-8, marks the term only in the text between the end of the first
    ''' "&lt;body" tag and the last "&lt;/body", and writes the file back. Markup is copied
    ''' unchanged, so a match inside a tag is not marked. A missing or misordered body leaves the
    ''' file untouched.
    ''' </summary>
    Private Sub GetFileHits(ByVal sFile As String, ByVal sSearchString As String, ByRef nCurrentHit As Integer)
        Dim oReadString As String = NetworkSecurity.FileReadAllText(sFile, System.Text.Encoding.UTF8)
        Dim oBuildString As String = ""
        Dim nBodyStart As Integer = -1
        Dim nBodyEnd As Integer = -1
        Dim nTagStart As Integer = -1
        Dim nTagEnd As Integer = -1
        ' A wildcard cuts the term at its first '*': "con*" searches for "con", and a term that
        ' starts with '*' is skipped.
        If sSearchString.IndexOf("*") > -1 Then
            sSearchString = sSearchString.Substring(0, sSearchString.IndexOf("*"))
            If sSearchString = "" Then

                Exit Sub
            End If
        End If
        Try
            nBodyStart = oReadString.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch
        End Try
        If nBodyStart < 0 Then

            Exit Sub
        End If
        nBodyStart = oReadString.IndexOf(">", nBodyStart)
        If nBodyStart < 0 Then

            Exit Sub
        End If
        Try
            nBodyEnd = oReadString.IndexOf("</body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch
        End Try
        If nBodyEnd <= nBodyStart Then

            Exit Sub
        End If
        ' Moves to the last "</body" in the file, so a document with nested or repeated body tags
        ' has everything up to the final closing tag processed.
        While oReadString.IndexOf("</body", nBodyEnd + 1, StringComparison.CurrentCultureIgnoreCase) > nBodyEnd
            nBodyEnd = oReadString.IndexOf("</body", nBodyEnd + 1, StringComparison.CurrentCultureIgnoreCase)
        End While
        oBuildString = oReadString.Substring(nBodyStart + 1, nBodyEnd - nBodyStart - 1)

        Dim nTempHit As Integer = nCurrentHit
        Dim oStringArray As New List(Of String)
        ' clear any tags if present
        nTagStart = -1
        ' Splits the body into text runs and tags. Example: "<p>Law</p>". The first run is empty
        ' and skipped, "<p>" is copied, "Law" goes through SetHit, and "</p>" is copied. When no
        ' '<' follows a tag, the end is set to the body length so that trailing text is still
        ' processed.
        nTagEnd = oBuildString.IndexOf("<", nTagStart + 1)
        Dim sEnd As String
        While (nTagEnd > nTagStart)
            sEnd = oBuildString.Substring(nTagStart + 1, nTagEnd - nTagStart - 1)
            If String.IsNullOrEmpty(sEnd) = False Then

                sEnd = SetHit(sEnd, sSearchString, nCurrentHit)
                oStringArray.Add(sEnd)
            End If
            nTagStart = oBuildString.IndexOf("<", nTagEnd)
            If nTagStart < 0 Then
                Exit While
            End If
            nTagEnd = oBuildString.IndexOf(">", nTagStart + 1)
            If nTagEnd < 0 Then
                Exit While
            End If
            oStringArray.Add(oBuildString.Substring(nTagStart, nTagEnd - nTagStart + 1))
            nTagStart = nTagEnd
            nTagEnd = oBuildString.IndexOf("<", nTagStart + 1)
            If nTagEnd = -1 Then
                nTagEnd = oBuildString.Length
            End If
        End While
        Dim oSB As New System.Text.StringBuilder
        For Each s As String In oStringArray
            oSB.Append(s)
        Next
        oBuildString = oSB.ToString
        ' If the term matched, the first hit's back link is pointed at the last hit and the last
        ' hit's forward link at the first. Example: hits 1 to 3 leave the counter at 4.
        ' "HREF=#Hit000" becomes "HREF=#Hit003", and "HREF=#Hit004" becomes "HREF=#Hit001". The
        ' counter then moves to 5.
        If nCurrentHit > nTempHit Then
            oBuildString = oBuildString.Replace("HREF=#Hit" & (999 + nTempHit).ToString.Substring(1), "HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1))
            oBuildString = oBuildString.Replace("HREF=#Hit" & (1000 + nCurrentHit).ToString.Substring(1), "HREF=#Hit" & (1000 + nTempHit).ToString.Substring(1))
            nCurrentHit = nCurrentHit + 1
        End If

        ' The original head and tail of the file are kept around the rebuilt body.
        oReadString = oReadString.Substring(0, nBodyStart + 1) & oBuildString & oReadString.Substring(nBodyEnd)

        NetworkSecurity.FileWriteAllText(sFile, oReadString, System.Text.Encoding.UTF8)
    End Sub
    ''' <summary>
    ''' Wraps each case-insensitive match in a back link, a named red bold anchor and a forward
    ''' link, keeping the match's own letter case. Numbers are three digits taken from 999, 1000 or
    ''' 1001 plus the counter with the first digit removed. Example with the counter at 1: back link
    ''' Hit000, anchor Hit001, forward link Hit002.
    ''' </summary>
    Private Function SetHit(ByVal sOriginal As String, ByVal sSearchString As String, ByRef nCurrentHit As Integer) As String
        Dim nPosition As Integer = sOriginal.IndexOf(sSearchString, 0, StringComparison.CurrentCultureIgnoreCase)
        Dim sNewStart As String
        While nPosition >= 0
            sNewStart = sOriginal.Substring(0, nPosition)
            sNewStart = sNewStart & "<a HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1) & ">&lt;&lt;</a><a NAME=Hit" & (1000 + nCurrentHit).ToString.Substring(1) & "><Font Color=red><b>"
            sNewStart = sNewStart & sOriginal.Substring(nPosition, sSearchString.Length)
            sNewStart = sNewStart & "</b></Font></a><a HREF=#Hit" & (1001 + nCurrentHit).ToString.Substring(1) & ">&gt;&gt;</a>"
            nCurrentHit = nCurrentHit + 1

            If nPosition + sSearchString.Length < sOriginal.Length Then
                sOriginal = sNewStart & sOriginal.Substring(nPosition + sSearchString.Length)
                ' The search resumes after the inserted markup, so the tag text just added, such
                ' as "Font" or "Hit", cannot be matched again.
                nPosition = sNewStart.Length
                nPosition = sOriginal.IndexOf(sSearchString, nPosition, StringComparison.CurrentCultureIgnoreCase)
            Else
                sOriginal = sNewStart
                nPosition = -1
            End If
        End While
        Return sOriginal

    End Function

    Private Sub gNextImage_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gNextImage.MouseUp
        RaiseEvent ShowNextDocument()
    End Sub

    Private Sub gPrevImage_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gPrevImage.MouseUp
        RaiseEvent ShowPreviousDocument()
    End Sub

    ''' <summary>
    ''' Shows the dock icon that matches IsDocked and applies the navigation, toggle and check-box
    ''' settings once, at load.
    ''' </summary>
    Private Sub PreviewControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.mbIsDocked Then
            Me.iDockRight.Visibility = Windows.Visibility.Hidden
            Me.iDockOut.Visibility = Windows.Visibility.Visible
        Else
            Me.iDockOut.Visibility = Windows.Visibility.Hidden
            Me.iDockRight.Visibility = Windows.Visibility.Visible
        End If
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Windows.Visibility.Hidden
            Me.gPrevImage.Visibility = Windows.Visibility.Hidden
            Me.ShowOpenIcon = False
        End If
        If Me.ShowActionDetails Then
            Me.spToggleCtrl.Visibility = Windows.Visibility.Visible
        Else
            Me.spToggleCtrl.Visibility = Windows.Visibility.Collapsed
        End If
        If Me.showCheckPreviewDocument Then
            Me.ChkPreviewDocument.Visibility = Windows.Visibility.Visible
        Else
            Me.ChkPreviewDocument.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    Private Sub gDock_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gDock.MouseUp
        RaiseEvent DockToggle()
    End Sub

    ''' <summary>
    ''' Handler for the refocus timer. It returns at once if the timer was already dropped. It looks
    ''' at each browser in gPreview and drops the timer when the browser has no presentation source
    ''' or when the pointer is over it. It then applies the countdown and raises Refocus.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As EventArgs) Handles mdtRefocusTimer.Tick
        If Me.mdtRefocusTimer Is Nothing Then
            Exit Sub
        End If
        Dim oBrowser As Windows.Controls.WebBrowser
        Dim i As Integer
        For i = 0 To Me.gPreview.Children.Count - 1
            oBrowser = TryCast(Me.gPreview.Children(i), Windows.Controls.WebBrowser)
            If Not oBrowser Is Nothing Then
                Try
                    ' A browser with no presentation source is no longer on screen, so refocusing
                    ' it has no point.
                    If System.Windows.PresentationSource.FromVisual(Me.gPreview.Children(i)) Is Nothing Then
                        Try
                            Me.mdtRefocusTimer.Stop()
                        Catch
                        End Try
                        Try
                            Me.mdtRefocusTimer.Enabled = False
                        Catch

                        End Try
                        Try
                            Me.mdtRefocusTimer = Nothing
                        Catch

                        End Try
                        Continue For
                    End If
                    ' The pointer position is compared with the browser's screen rectangle, built
                    ' from PointToScreen and the browser's actual size. The timer stops once the
                    ' pointer is inside that rectangle.
                    Dim oPoint As Point = Me.gPreview.Children(i).PointToScreen(New Point(0, 0))
                    If System.Windows.Forms.Control.MousePosition.X >= oPoint.X Then
                        If System.Windows.Forms.Control.MousePosition.X <= oPoint.X + oBrowser.ActualWidth Then
                            If System.Windows.Forms.Control.MousePosition.Y >= oPoint.Y Then
                                If System.Windows.Forms.Control.MousePosition.Y <= oPoint.Y + oBrowser.ActualHeight Then
                                    Try
                                        Me.mdtRefocusTimer.Stop()
                                    Catch
                                    End Try
                                    Try
                                        Me.mdtRefocusTimer.Enabled = False
                                    Catch

                                    End Try
                                    Try
                                        Me.mdtRefocusTimer = Nothing
                                    Catch

                                    End Try
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Try
                        Me.mdtRefocusTimer.Stop()
                    Catch
                    End Try
                    Try
                        Me.mdtRefocusTimer.Enabled = False
                    Catch

                    End Try
                    Try
                        Me.mdtRefocusTimer = Nothing
                    Catch

                    End Try
                End Try
            End If
        Next
        ' When the countdown is already at 0, the timer is dropped. Refocus is still raised after
        ' the decrement on this tick.
        If Me.mnRefocusCounter = 0 Then
            Try
                If Not Me.mdtRefocusTimer Is Nothing Then
                    Me.mdtRefocusTimer.Stop()
                End If
            Catch

            End Try
            Try
                If Not Me.mdtRefocusTimer Is Nothing Then
                    Me.mdtRefocusTimer.Enabled = False
                End If
            Catch

            End Try
            Try
                Me.mdtRefocusTimer = Nothing
            Catch

            End Try

        End If
        Me.mnRefocusCounter = Me.mnRefocusCounter - 1
        RaiseEvent Refocus()
    End Sub

    Private Sub btnSearchInDoc_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchInDoc.Click
        Call SearchInDoc()
    End Sub

    ''' <summary>
    ''' The Enter key runs the same search as the button.
    ''' </summary>
    Private Sub txtSearchInDoc_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchInDoc.KeyUp
        If e.Key = Key.Enter Or e.Key = Key.Enter Then
            Call SearchInDoc()
        End If
    End Sub

    ''' <summary>
    ''' Splits the box text with Globals.SplitSearchStrings and previews the current document again.
    ''' msPreviewDoc, the temp copy, is passed as the source, so the new target gains another ticks
    ''' prefix: "&lt;temp&gt;\111_a.pdf" becomes "&lt;temp&gt;\222_111_a.pdf", with the
    ''' 200-character cut in PreviewFile limiting its length.
    ''' </summary>
    Private Sub SearchInDoc()
        Me.SearchText = New List(Of String)
        Me.mbReload = True
        Dim sSearchText As String = Me.txtSearchInDoc.Text
        Me.SearchText = Globals.SplitSearchStrings(sSearchText)
        Call PreviewFile(Me.msPreviewDocName, Me.msPreviewDoc, Me.msPreviewDocType, Me.msPreviewIMDocID, Me.mnPreviewTrackReference)
    End Sub

    ''' <summary>
    ''' Hiding the box drops the search terms and re-previews without highlights. Showing it only
    ''' focuses the text box; nothing is re-rendered until a search runs.
    ''' </summary>
    Private Sub mnuShowSearch_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowSearch.Click
        If Me.gSearch.Visibility = Visibility.Visible Then
            Me.SearchText = Nothing
            Me.gSearch.Visibility = Visibility.Collapsed
            Me.mbReload = True
            PreviewFile(Me.msPreviewDocName, Me.msPreviewDoc, Me.msPreviewDocType, Me.msPreviewIMDocID, Me.mnPreviewTrackReference)
        Else
            Me.gSearch.Visibility = Visibility.Visible
            Try
                Me.txtSearchInDoc.Focus()
            Catch
            End Try
        End If
    End Sub

    Private Sub gPreviewHeader_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles gPreviewHeader.MouseEnter
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Windows.Visibility.Visible
            Me.gPrevImage.Visibility = Windows.Visibility.Visible
            Me.ShowOpenIcon = True
        End If
    End Sub

    Private Sub gPreviewHeader_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles gPreviewHeader.MouseLeave
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Windows.Visibility.Hidden
            Me.gPrevImage.Visibility = Windows.Visibility.Hidden
            Me.ShowOpenIcon = False
        End If
    End Sub
    ''' <summary>
    ''' msPreviewOriginal is cleared by PreviewFile and set only when a copy completes, so opening
    ''' is not possible while a copy is running or after it failed.
    ''' </summary>
    Private Sub gOpenDoc_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gOpenDoc.MouseUp
        If e.ChangedButton = Input.MouseButton.Left AndAlso String.IsNullOrEmpty(Me.msPreviewOriginal) = False Then
            RaiseEvent OpenDocument(Me.msPreviewIMDocID, Me.msPreviewOriginal, Me.msPreviewDocType, Me.msPreviewDocName, Me.mnPreviewTrackReference)
        End If
    End Sub

    Private Sub iPinSet_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles iPinSet.MouseUp
        RaiseEvent PinThis()
    End Sub

    Private Sub iUnPin_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles iUnPin.MouseUp
        RaiseEvent UnpinThis()
    End Sub
    ''' <summary>
    ''' Writes the HTML-encoded text, with no surrounding page markup, to a GUID-named ".html" file
    ''' in the temp folder and returns its path. Empty or null text becomes a single space before
    ''' encoding, so the file is not empty.
    ''' </summary>
    Public Function CreatePreviewFileForText(ByVal sText As String) As String
        Dim sTempName As String = System.Guid.NewGuid.ToString("N")
        If Directory.Exists(Me.msTempFolder) = False Then
            Directory.CreateDirectory(Me.msTempFolder)
        End If
        If String.IsNullOrEmpty(sText) Then
            sText = " "
        End If
        sText = Globals.HTMLEncode(sText)
        NetworkSecurity.FileWriteAllText((Me.msTempFolder & "\" & sTempName) & ".html", sText)
        Return (Me.msTempFolder & "\" & sTempName) & ".html"
    End Function

    Private Sub ChkPreviewDocument_Checked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Checked
        RaiseEvent CheckedPreviewDocument()
    End Sub

    Private Sub ChkPreviewDocument_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Unchecked
        RaiseEvent UncheckedPreviewDocument()

    End Sub

    ''' <summary>
    ''' Needs gPreviewHeader to have a ContextMenu set, since IsOpen is read from it without a null
    ''' check.
    ''' </summary>
    Public ReadOnly Property IsShowingContextMenu As Boolean
        Get
            If Me.gPreviewHeader.ContextMenu.IsOpen Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public Property NextButtonVisibility As Visibility
        Get
            Return Me.gNextImage.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.gNextImage.Visibility = value
        End Set
    End Property
    Public Property PreviousButtonVisibility As Visibility
        Get
            Return Me.gPrevImage.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.gPrevImage.Visibility = value
        End Set
    End Property
    Public Property ToggleButtonVisibility As Visibility
        Get
            Return Me.spToggleCtrl.Visibility
        End Get
        Set(value As Visibility)
            Me.spToggleCtrl.Visibility = value
        End Set
    End Property
    ''' <summary>
    ''' Reading IsChecked.Value requires the check box to be checked or unchecked; the Nullable
    ''' value throws when IsChecked is Nothing.
    ''' </summary>
    Public Property PreviewDocumentChecked As Boolean
        Get
            Return Me.ChkPreviewDocument.IsChecked.Value
        End Get
        Set(value As Boolean)
            Me.ChkPreviewDocument.IsChecked = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this has a side effect: a header that is not Visible, including a Collapsed one, is
    ''' set to Hidden, so it keeps its layout space from then on.
    ''' </summary>
    Public Property ShowPreviewHeader As Boolean
        Get
            If Me.gPreviewHeader.Visibility = Windows.Visibility.Visible Then
                Return True
            Else
                Me.gPreviewHeader.Visibility = Windows.Visibility.Hidden
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Me.gPreviewHeader.Visibility = Windows.Visibility.Visible
            Else
                Me.gPreviewHeader.Visibility = Windows.Visibility.Hidden
            End If
        End Set
    End Property
    Public Property PreviewBorderBrush As System.Windows.Media.Brush
        Get
            Return Me.bPreviewBorder.BorderBrush
        End Get
        Set(value As System.Windows.Media.Brush)
            Me.bPreviewBorder.BorderBrush = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the UI thread, called through StartStopwatch. It prunes entries for dead threads,
    ''' then restarts the stopwatch of the given worker or adds a new running one. When an operation
    ''' on the shared dictionary throws, the whole dictionary is replaced with an empty one, which
    ''' drops the other workers' stopwatches too.
    ''' </summary>
    Private Sub DoStartStopwatch(ByVal oCurrentThread As System.Threading.Thread)
        Dim oSW As Stopwatch
        Dim oList As List(Of System.Threading.Thread)
        oList = Nothing
        Try
            ' The keys are copied to a list first, so removing entries during the walk does not
            ' disturb an enumeration of the dictionary.
            oList = PreviewControl.oSWs.Keys.ToList
        Catch
            PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
            Exit Sub
        End Try
        Dim i As Integer = 0
        Dim nCount As Integer = 0
        If oList Is Nothing Then
            Exit Sub
        End If
        Try
            nCount = oList.Count
        Catch
            PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
            Exit Sub
        End Try
        While i < nCount

            Dim o As System.Threading.Thread = Nothing
            Try
                o = oList(i)
            Catch
                PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
                Exit Sub
            End Try
            If Not o Is Nothing Then
                Try
                    If o.IsAlive = False Then
                        Try
                            PreviewControl.oSWs.Remove(o)
                        Catch
                            PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
                            Exit Sub
                        End Try
                    End If
                Catch
                End Try
            Else
                ' A Nothing key replaces the dictionary, but the walk goes on over the copied
                ' list, so later removals act on the new, empty dictionary.
                PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
            End If
            i += 1
        End While
        ' If the worker is already timed, its stopwatch restarts from zero; otherwise a started
        ' one is added. If adding throws, the dictionary is replaced and the add is tried once
        ' more.
        If PreviewControl.oSWs.ContainsKey(oCurrentThread) Then
            oSW = Nothing
            Try
                oSW = PreviewControl.oSWs(oCurrentThread)
            Catch

            End Try
            If Not oSW Is Nothing Then
                oSW.Restart()
            End If
        Else
            Try
                PreviewControl.oSWs.Add(oCurrentThread, Stopwatch.StartNew)
            Catch
                Try
                    PreviewControl.oSWs = New Dictionary(Of System.Threading.Thread, Stopwatch)
                Catch
                End Try
                Try
                    PreviewControl.oSWs.Add(oCurrentThread, Stopwatch.StartNew)
                Catch

                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Handler for NetworkSecurity.StartStopwatch, attached only around the FastFileCopy calls in
    ''' CopyDocToTemp. Invoke blocks the worker until DoStartStopwatch has finished on the UI
    ''' thread.
    ''' </summary>
    Private Sub StartStopwatch()
        If Not Me.moDispatcher Is Nothing Then
            ' The copying worker is taken before the call moves to the UI thread, so the stopwatch is
            ' kept under the worker that GetStopwatchMilliseconds looks up.
            Dim oWorker As System.Threading.Thread = System.Threading.Thread.CurrentThread
            Me.moDispatcher.Invoke(Sub()
                                       DoStartStopwatch(oWorker)
                                   End Sub, DispatcherPriority.Normal)

        End If
    End Sub
    ''' <summary>
    ''' Handler for NetworkSecurity.GetStopwatchMilliseconds. It runs on the calling thread without
    ''' the dispatcher. The current worker gets its elapsed milliseconds, or 0 when it has no
    ''' stopwatch yet. Any other thread gets 5000, the same value given to FastChecks.Timeout before
    ''' each copy.
    ''' </summary>
    Private Sub GetStopwatchMilliseconds(ByRef nMilliseconds As Integer)
        If System.Threading.Thread.CurrentThread Is PreviewValues.oCurrentThread Then
            If PreviewControl.oSWs.ContainsKey(System.Threading.Thread.CurrentThread) Then
                Dim oSW As Stopwatch = PreviewControl.oSWs(System.Threading.Thread.CurrentThread)
                Dim lMS As Long = oSW.ElapsedMilliseconds
                nMilliseconds = lMS
            Else
                nMilliseconds = 0
            End If
        Else
            nMilliseconds = 5000
        End If
    End Sub

    ''' <summary>
    ''' Worker body started by PreviewFile. It takes its PreviewValues from the registry, copies the
    ''' document by track reference or from the source path, checks that the copy exists, is
    ''' non-empty and can be opened, and then asks the UI thread to start the render timer. Before
    ''' each step it checks through the dispatcher that it is still the current worker, and it
    ''' leaves silently once it is not. A failed copy shows the timed-out panel and resets the view.
    ''' </summary>
    Private Sub CopyDocToTemp()
        Dim cThread As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Dim oStruct As PreviewValues = Nothing
        Try
            ' A thread with no registry entry makes the lookup throw. oStruct then stays Nothing
            ' and the thread ends without doing anything.
            oStruct = PreviewValues.ThreadPreviewDataSet(cThread)
        Catch
        End Try
        If Not oStruct Is Nothing Then
            Dim bIsCurrentThread As Boolean
            Dim bFileExists As Boolean = False
            With oStruct
                Try
                    ' A non-zero track reference means the copy is fetched through FastFileCopy by
                    ' reference and version, not from the source path.
                    If Not .mnTrackReference = 0 Then
                        bIsCurrentThread = False
                        Me.moDispatcher.Invoke(Sub()
                                                   Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                               End Sub, DispatcherPriority.Normal)
                        ' The two panels are hidden only by the current worker, so a superseded
                        ' worker cannot hide panels the newer request has shown.
                        If bIsCurrentThread = True Then
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.gNotFound.Visibility = Visibility.Collapsed

                                                   End Sub, DispatcherPriority.Render)
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.gTimedOut.Visibility = Visibility.Collapsed
                                                   End Sub, DispatcherPriority.Render)
                        End If
                        Try
                            ' Creates the target's folder, and that folder's parent first if it is
                            ' missing. For "<temp>\123_a.pdf", these are the temp folder and the
                            ' folder above it.
                            If Directory.Exists(Path.GetDirectoryName(.msPreviewDoc)) = False Then
                                If Directory.Exists(Path.GetDirectoryName(Path.GetDirectoryName(.msPreviewDoc))) = False Then
                                    Directory.CreateDirectory(Path.GetDirectoryName(Path.GetDirectoryName(.msPreviewDoc)))
                                End If
                                Directory.CreateDirectory(Path.GetDirectoryName(.msPreviewDoc))
                            End If
                            If NetworkSecurity.UseAzureBlobStorage Then
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            bFileExists = NetworkSecurity.FileExists(.msPreviewDoc)
                            bIsCurrentThread = False
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                   End Sub, DispatcherPriority.Normal)
                            If bIsCurrentThread = False Then
                                Exit Sub
                            Else
                                ' A file already at the target, for example from a repeated
                                ' request, is deleted so that the copy below starts clean and a
                                ' stale file cannot pass the checks that follow.
                                If bFileExists = True Then
                                    Try
                                        Globals.DeleteFileHard(.msPreviewDoc)
                                        bFileExists = False
                                    Catch
                                    End Try
                                End If
                                bIsCurrentThread = False
                                Me.moDispatcher.Invoke(Sub()
                                                           Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                       End Sub, DispatcherPriority.Normal)
                                If bIsCurrentThread = False Then
                                    Exit Sub
                                Else
                                    If bFileExists = False Then
                                        If Directory.Exists(Path.GetDirectoryName(.msPreviewDoc)) = False Then
                                            Try
                                                Directory.CreateDirectory(Path.GetDirectoryName(.msPreviewDoc))
                                            Catch
                                            End Try
                                        End If
                                        ' The copy gets a 5000 ms timeout. The stopwatch handlers
                                        ' are attached only for the duration of the call, so
                                        ' NetworkSecurity can start this worker's timer and ask
                                        ' how long it has run; they are removed straight
                                        ' afterwards.
                                        FastChecks.Timeout = 5000
                                        AddHandler NetworkSecurity.StartStopwatch, AddressOf Me.StartStopwatch
                                        AddHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf Me.GetStopwatchMilliseconds
                                        FastChecks.FastFileCopy(.mnTrackReference, .mnVersion, .msPreviewDoc)
                                        RemoveHandler NetworkSecurity.StartStopwatch, AddressOf Me.StartStopwatch
                                        RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf Me.GetStopwatchMilliseconds
                                    End If
                                    bIsCurrentThread = False
                                    Me.moDispatcher.Invoke(Sub()
                                                               Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                           End Sub, DispatcherPriority.Normal)
                                    If bIsCurrentThread = False Then
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                        bIsCurrentThread = False
                        Me.moDispatcher.Invoke(Sub()
                                                   Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                               End Sub, DispatcherPriority.Normal)
                        If bIsCurrentThread = False Then
                            Exit Sub
                        End If
                        ' A copy counts only if the file exists and has a length greater than
                        ' zero.
                        If bIsCurrentThread = True Then
                            bFileExists = False
                            bFileExists = NetworkSecurity.FileExists(.msPreviewDoc)
                            If bFileExists = True Then
                                If NetworkSecurity.FileLength(.msPreviewDoc) = 0 Then
                                    bFileExists = False
                                End If
                            End If
                        End If
                        If bFileExists = True Then
                            bIsCurrentThread = False
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                   End Sub, DispatcherPriority.Normal)
                            If bIsCurrentThread = False Then
                                Exit Sub
                            End If
                            ' Tries NetworkSecurity.TryFileAccess every 50 ms for up to about one
                            ' second, about 20 tries, so a file still held open by the copy is not
                            ' handed to the renderer. If access never succeeds, the copy counts as
                            ' failed.
                            Dim bCopyDone As Boolean = False
                            Dim lTicks As Long = DateTime.Now.Ticks
                            While bCopyDone = False And TimeSpan.FromTicks((DateTime.Now.Ticks - lTicks)).TotalMilliseconds < 1000
                                bCopyDone = NetworkSecurity.TryFileAccess(.msPreviewDoc)
                                If bCopyDone = False Then
                                    System.Threading.Thread.Sleep(50)
                                End If
                            End While
                            If bCopyDone = False Then
                                bFileExists = False
                            End If
                        End If
                        ' On failure, the current worker clears the request fields, shows the
                        ' source in rDocName2 and the timed-out panel unless the source is
                        ' "about:blank", and resets the view through PreviewEmptyDoc. That call
                        ' takes PreviewFile's empty exit, so no new worker replaces this one. The
                        ' registry entry is then removed.
                        If bFileExists = False Then
                            bIsCurrentThread = False
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                   End Sub, DispatcherPriority.Normal)
                            If bIsCurrentThread = False Then
                                Exit Sub
                            End If
                            If bIsCurrentThread = True Then
                                Me.msPreviewIMDocID = String.Empty
                                Me.msPreviewDocName = String.Empty
                                Me.msPreviewDocType = String.Empty
                                Me.mnPreviewTrackReference = 0
                                If .msPreviewSource <> "about:blank" Then
                                    Me.moDispatcher.Invoke(Sub()
                                                               Me.rDocName2.Text = .msPreviewSource
                                                           End Sub, DispatcherPriority.Render)
                                    Me.moDispatcher.Invoke(Sub()
                                                               Me.gTimedOut.Visibility = Visibility.Visible
                                                           End Sub, DispatcherPriority.Render)
                                End If
                                Me.moDispatcher.Invoke(Sub()
                                                           Me.PreviewEmptyDoc()
                                                       End Sub, DispatcherPriority.Render)
                                Try
                                    If Not oStruct Is Nothing Then
                                        PreviewValues.ThreadPreviewDataSet.Remove(cThread)
                                    End If
                                Catch
                                End Try
                            End If
                            Exit Sub
                        End If
                    Else
                        ' Path-based copy. An empty source skips straight to the final step that
                        ' starts the render, and a source equal to the target is not copied.
                        If Not String.IsNullOrEmpty(.msPreviewSource) Then
                            bIsCurrentThread = False
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                   End Sub, DispatcherPriority.Normal)
                            If bIsCurrentThread = True Then
                                Me.moDispatcher.Invoke(Sub()
                                                           Me.gNotFound.Visibility = Visibility.Collapsed

                                                       End Sub, DispatcherPriority.Render)
                                Me.moDispatcher.Invoke(Sub()
                                                           Me.gTimedOut.Visibility = Visibility.Collapsed
                                                       End Sub, DispatcherPriority.Render)
                                If .msPreviewSource = .msPreviewDoc Then
                                Else
                                    Try
                                        bFileExists = NetworkSecurity.FileExists(.msPreviewDoc)
                                        bIsCurrentThread = False
                                        Me.moDispatcher.Invoke(Sub()
                                                                   Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                               End Sub, DispatcherPriority.Normal)
                                        If bIsCurrentThread = False Then
                                            Exit Sub
                                        Else
                                            If bFileExists = True Then
                                                Try
                                                    Globals.DeleteFileHard(.msPreviewDoc)
                                                    bFileExists = False
                                                Catch
                                                End Try
                                            End If
                                            bIsCurrentThread = False
                                            Me.moDispatcher.Invoke(Sub()
                                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                                   End Sub, DispatcherPriority.Normal)
                                            If bIsCurrentThread = False Then
                                                Exit Sub
                                            Else
                                                If bFileExists = False Then
                                                    If Directory.Exists(Path.GetDirectoryName(.msPreviewDoc)) = False Then
                                                        Try
                                                            Directory.CreateDirectory(Path.GetDirectoryName(.msPreviewDoc))
                                                        Catch
                                                        End Try
                                                    End If
                                                    FastChecks.Timeout = 5000
                                                    AddHandler NetworkSecurity.StartStopwatch, AddressOf Me.StartStopwatch
                                                    AddHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf Me.GetStopwatchMilliseconds
                                                    ' Same timing-handler pairing as the track-reference
                                                    ' copy, here copying from the source path to the
                                                    ' target.
                                                    FastChecks.FastFileCopy(.msPreviewSource, .msPreviewDoc)
                                                    RemoveHandler NetworkSecurity.StartStopwatch, AddressOf Me.StartStopwatch
                                                    RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf Me.GetStopwatchMilliseconds
                                                End If
                                                bIsCurrentThread = False
                                                Me.moDispatcher.Invoke(Sub()
                                                                           Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                                       End Sub, DispatcherPriority.Normal)
                                                If bIsCurrentThread = False Then
                                                    Exit Sub
                                                End If
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    bIsCurrentThread = False
                                    Me.moDispatcher.Invoke(Sub()
                                                               Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                           End Sub, DispatcherPriority.Normal)
                                    If bIsCurrentThread = False Then
                                        Exit Sub
                                    End If
                                    If bIsCurrentThread = True Then
                                        bFileExists = False
                                        bFileExists = NetworkSecurity.FileExists(.msPreviewDoc)
                                        If bFileExists = True Then
                                            If NetworkSecurity.FileLength(.msPreviewDoc) = 0 Then
                                                bFileExists = False
                                            End If
                                        End If
                                    End If
                                    ' The same existence, length and access checks as the
                                    ' track-reference branch; a failure leads to the same
                                    ' timed-out handling.
                                    If bFileExists = True Then
                                        bIsCurrentThread = False
                                        Me.moDispatcher.Invoke(Sub()
                                                                   Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                               End Sub, DispatcherPriority.Normal)
                                        If bIsCurrentThread = False Then
                                            Exit Sub
                                        End If
                                        Dim bCopyDone As Boolean = False
                                        Dim lTicks As Long = DateTime.Now.Ticks
                                        While bCopyDone = False And TimeSpan.FromTicks((DateTime.Now.Ticks - lTicks)).TotalMilliseconds < 1000
                                            bCopyDone = NetworkSecurity.TryFileAccess(.msPreviewDoc)
                                            If bCopyDone = False Then
                                                System.Threading.Thread.Sleep(50)
                                            End If
                                        End While
                                        If bCopyDone = False Then
                                            bFileExists = False
                                        End If
                                    End If
                                    If bFileExists = False Then
                                        bIsCurrentThread = False
                                        Me.moDispatcher.Invoke(Sub()
                                                                   Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                               End Sub, DispatcherPriority.Normal)
                                        If bIsCurrentThread = False Then
                                            Exit Sub
                                        End If
                                        If bIsCurrentThread = True Then
                                            Me.msPreviewIMDocID = String.Empty
                                            Me.msPreviewDocName = String.Empty
                                            Me.msPreviewDocType = String.Empty
                                            Me.mnPreviewTrackReference = 0
                                            If .msPreviewSource <> "about:blank" Then
                                                Me.moDispatcher.Invoke(Sub()
                                                                           Me.rDocName2.Text = .msPreviewSource
                                                                       End Sub, DispatcherPriority.Render)
                                                Me.moDispatcher.Invoke(Sub()
                                                                           Me.gTimedOut.Visibility = Visibility.Visible
                                                                       End Sub, DispatcherPriority.Render)
                                            End If
                                            Me.moDispatcher.Invoke(Sub()
                                                                       Me.PreviewEmptyDoc()
                                                                   End Sub, DispatcherPriority.Render)
                                            Try
                                                If Not oStruct Is Nothing Then
                                                    PreviewValues.ThreadPreviewDataSet.Remove(cThread)
                                                End If
                                            Catch
                                            End Try
                                        End If
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An aborted thread only removes its registry entry, without touching the
                    ' view.
                    If TypeOf (ex) Is System.Threading.ThreadAbortException Then
                        Try
                            If Not oStruct Is Nothing Then
                                PreviewValues.ThreadPreviewDataSet.Remove(cThread)
                            End If
                        Catch

                        End Try
                        Exit Sub
                    Else
                        bIsCurrentThread = False
                        ' Once dispatcher shutdown has started or finished, Invoke is not
                        ' attempted, and the worker treats itself as not current and leaves.
                        If moDispatcher.HasShutdownStarted = True Then
                            bIsCurrentThread = False
                        ElseIf moDispatcher.HasShutdownFinished = True Then
                            bIsCurrentThread = False
                        Else
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                                   End Sub, DispatcherPriority.Normal)
                        End If
                        If bIsCurrentThread = False Then
                            Exit Sub
                        End If
                        ' For any other exception, the current worker clears the request fields,
                        ' resets the view and removes its entry, but does not show the timed-out
                        ' panel.
                        If bIsCurrentThread = True Then
                            Me.msPreviewIMDocID = String.Empty
                            Me.msPreviewDocName = String.Empty
                            Me.msPreviewDocType = String.Empty
                            Me.mnPreviewTrackReference = 0
                            Me.moDispatcher.Invoke(Sub()
                                                       Me.PreviewEmptyDoc()
                                                   End Sub, DispatcherPriority.Render)

                            Try
                                If Not oStruct Is Nothing Then
                                    PreviewValues.ThreadPreviewDataSet.Remove(cThread)
                                End If
                            Catch
                            End Try
                        End If
                    End If
                    Exit Sub
                End Try
                ' On success, the source becomes msPreviewOriginal, which enables the open action,
                ' and the render timer is started on the UI thread.
                Try
                    bIsCurrentThread = False
                    Me.moDispatcher.Invoke(Sub()
                                               Me.IsThreadCurrent(cThread, PreviewValues.oCurrentThread, bIsCurrentThread)
                                           End Sub, DispatcherPriority.Normal)
                    If bIsCurrentThread = False Then
                        Exit Sub
                    End If
                    If bIsCurrentThread = True Then
                        Me.msPreviewOriginal = .msPreviewSource
                        Me.moDispatcher.Invoke(Sub()
                                                   Me.StartPreviewTimer()
                                               End Sub, DispatcherPriority.Render)
                    End If
                Catch
                End Try
                ' Every exit that reaches this point removes the worker's registry entry. An early
                ' exit by a superseded worker leaves its entry in the registry.
                Try
                    If Not oStruct Is Nothing Then
                        PreviewValues.ThreadPreviewDataSet.Remove(cThread)
                    End If
                Catch
                End Try
            End With
        End If

    End Sub
    ''' <summary>
    ''' Compares thread references by identity. Callers run it through the dispatcher, so
    ''' PreviewValues.oCurrentThread is read on the UI thread, where PreviewFile writes it.
    ''' </summary>
    Private Sub IsThreadCurrent(ByVal oActiveThread As System.Threading.Thread, ByVal oCurrentThread As System.Threading.Thread, ByRef bIsCurrent As Boolean)
        bIsCurrent = False
        Try
            If oActiveThread Is oCurrentThread Then
                bIsCurrent = True
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' PreviewFile with all arguments empty stops the timers, clears the view and exits before any
    ''' worker is started or the current worker is changed.
    ''' </summary>
    Private Sub PreviewEmptyDoc()
        Me.PreviewFile(String.Empty, String.Empty, String.Empty, String.Empty, 0)
    End Sub

    ''' <summary>
    ''' Replaces any pending render timer with a new 500 ms one, but only when no AmIVisible handler
    ''' sets the flag to False.
    ''' </summary>
    Private Sub StartPreviewTimer()
        If Not Me.mdtPreviewTimer Is Nothing Then
            Me.mdtPreviewTimer.Stop()
            Me.mdtPreviewTimer.Dispose()
            Me.mdtPreviewTimer = Nothing
        End If
        Dim bVisible As Boolean = True
        RaiseEvent AmIVisible(bVisible)
        If bVisible Then
            Me.mdtPreviewTimer = New Windows.Forms.Timer
            Me.mdtPreviewTimer.Interval = 500
            Me.mdtPreviewTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Passes the embedded viewer's zoom change on to the host, which can read PDFFitToWidth and
    ''' PDFZoomFactor.
    ''' </summary>
    Private Sub oEvlavelViewer_ZoomSettingChanged() Handles oEvlavelViewer.ZoomSettingChanged
        RaiseEvent PDFZoomSettingChanged()
    End Sub
    Public Property PDFFitToWidth As Boolean
        Get
            Return Me.oEvlavelViewer.FitToWidth
        End Get
        Set(ByVal value As Boolean)
            Me.oEvlavelViewer.FitToWidth = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 while fit-to-width is on, so 0 stands for fit-to-width, not for a real zoom. The
    ''' setter writes the factor and leaves FitToWidth unchanged.
    ''' </summary>
    Public Property PDFZoomFactor As Double
        Get
            If Me.oEvlavelViewer.FitToWidth = True Then
                Return 0
            Else
                Return Me.oEvlavelViewer.ZoomFactor
            End If
        End Get
        Set(ByVal value As Double)
            Me.oEvlavelViewer.ZoomFactor = value
        End Set
    End Property
    ''' <summary>
    ''' One-shot: fires 5000 ms after the newest worker started, disposes itself, and sets
    ''' NetworkSecurity.FastCopyThread to Nothing.
    ''' </summary>
    Private Sub mtEnoughAlready_Tick(sender As Object, e As EventArgs) Handles mtEnoughAlready.Tick
        If Not Me.mtEnoughAlready Is Nothing Then
            Me.mtEnoughAlready.Stop()
            Me.mtEnoughAlready.Dispose()
            Me.mtEnoughAlready = Nothing
        End If
        NetworkSecurity.FastCopyThread = Nothing
    End Sub
End Class
