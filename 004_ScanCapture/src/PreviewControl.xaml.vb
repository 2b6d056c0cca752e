Imports System.IO

''' <summary>
''' WPF user control that shows one document at a time in a WebBrowser inside gPreview. PreviewFile
''' only records the request and arms a short timer. The Tick handler copies the file into a
''' per-instance temp folder, asks GetPreviewDoc to turn it into something the browser can load
''' (usually a sibling ".html" file), and navigates to it. Search terms in SearchText are either
''' passed to PDFs as a search fragment or injected into HTML by GetFileHits and SetHit as red,
''' linked hit markers.
''' </summary>
Public Class PreviewControl
    Implements IDisposable
    ''' <summary>
    ''' One-shot timer that defers rendering. PreviewFile replaces it on each call, so a burst of
    ''' calls within 500 ms renders only the last document.
    ''' </summary>
    Private WithEvents mdtPreviewTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Timer that raises Refocus repeatedly after a PDF is shown with UseAdobe set. It stops early
    ''' once the mouse is over the preview browser.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Ticks left for mdtRefocusTimer. It is set to 20 when the timer starts and counted down by
    ''' its Tick handler.
    ''' </summary>
    Private mnRefocusCounter As Integer
    ''' <summary>
    ''' Full path of the source document as given to PreviewFile. It is only read from, by copying
    ''' it into msTempFolder.
    ''' </summary>
    Private msPreviewDoc As String = ""
    Private msPreviewIMDocID As String = ""
    Private msPreviewDocName As String = ""
    ''' <summary>
    ''' Per-instance working folder created in the constructor. The copies, the generated .html
    ''' files and, normally, the rendered TIFF pages all go under it.
    ''' </summary>
    Private msTempFolder As String = ""
    ''' <summary>
    ''' Backing field for the Shared UseAdobe property, so the setting applies to every
    ''' PreviewControl at once.
    ''' </summary>
    Private Shared mbUseAdobe As Boolean
    ''' <summary>
    ''' Removes and disposes every WebBrowser child of gPreview and leaves other children in place.
    ''' The index only advances past non-browser children, because RemoveAt shifts the next child
    ''' into the same index.
    ''' </summary>
    Public Sub Clear()
        Dim i As Integer = 0
        While i < gPreview.Children.Count
            Dim oWebBrowser As Windows.Controls.WebBrowser = TryCast(gPreview.Children(i), Windows.Controls.WebBrowser)
            If oWebBrowser Is Nothing Then
                i += 1
                Continue While
            End If

            gPreview.Children.RemoveAt(i)
            oWebBrowser.Dispose()
            oWebBrowser = Nothing
        End While
    End Sub
    ''' <summary>
    ''' Records the document to show and restarts the 500 ms render timer; nothing is loaded here.
    ''' Any pending render and any running refocus cycle are cancelled first. Existing browsers are
    ''' removed at once, so a stale document is not left on screen during the delay. SearchInDoc and
    ''' mnuShowSearch_Click call this again with the stored fields to re-render the current
    ''' document.
    ''' </summary>
    Public Sub PreviewFile(sPreviewDocName As String, sPreviewDoc As String, sPreviewIMDocID As String)
        If (mdtPreviewTimer IsNot Nothing) Then
            Try
                mdtPreviewTimer.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtPreviewTimer.IsEnabled = False
            Catch ex As Exception

            End Try
            Try
                ' Assigning Nothing to a WithEvents field also detaches its Tick handler, so the
                ' old timer cannot call back into this control.
                mdtPreviewTimer = Nothing
            Catch ex As Exception

            End Try
        End If
        If (mdtRefocusTimer IsNot Nothing) Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtRefocusTimer.IsEnabled = False
            Catch ex As Exception

            End Try
            Try
                mdtRefocusTimer = Nothing
            Catch ex As Exception

            End Try
        End If


        Clear()
        msPreviewDoc = sPreviewDoc
        msPreviewIMDocID = sPreviewIMDocID
        msPreviewDocName = sPreviewDocName

        ' With ApplicationIdle priority the tick waits both for the 500 ms interval and for the
        ' dispatcher to finish higher-priority work.
        mdtPreviewTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        mdtPreviewTimer.Interval = TimeSpan.FromMilliseconds(500)
        mdtPreviewTimer.IsEnabled = True
        mdtPreviewTimer.Start()
    End Sub
    ''' <summary>
    ''' The temp folder is requested before InitializeComponent. The Tick handler recreates the
    ''' folder if it has vanished since.
    ''' </summary>
    Public Sub New()
        msTempFolder = Globals.CreateATempFolder(False)

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Performs the deferred render for the fields set by PreviewFile. It first cancels both timers
    ''' so this tick runs once, then makes sure msTempFolder exists and replaces any browser with a
    ''' fresh one. It copies the source into msTempFolder under its leaf name and hands the copy to
    ''' GetPreviewDoc. GetPreviewDoc and GetFileHits write ".html" files and hit markers next to the
    ''' file they are given, so working on the copy leaves the source untouched. The failure paths
    ''' hide the browser and blank tbDocumentName.
    ''' </summary>
    Private Sub mdtPreviewTimer_Tick(sender As Object, e As EventArgs) Handles mdtPreviewTimer.Tick
        If mdtPreviewTimer IsNot Nothing Then
            Try
                mdtPreviewTimer.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtPreviewTimer.IsEnabled = False
            Catch ex As Exception

            End Try
            Try
                mdtPreviewTimer = Nothing
            Catch ex As Exception

            End Try
        End If
        If mdtRefocusTimer IsNot Nothing Then
            mnRefocusCounter = 0

            Try
                mdtRefocusTimer.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtRefocusTimer.IsEnabled = False
            Catch ex As Exception

            End Try
            Try
                mdtRefocusTimer = Nothing
            Catch ex As Exception

            End Try
        End If

        ' Every later step writes into this folder, so it is recreated here if it is missing.
        If Not (IO.Directory.Exists(msTempFolder)) Then IO.Directory.CreateDirectory(msTempFolder)

        Clear()

        Dim oWebBrowser As New System.Windows.Controls.WebBrowser()
        gPreview.Children.Add(oWebBrowser)

        Dim sImageName As String = ""
        ' With no source path nothing can be shown, whatever msPreviewIMDocID holds; both inner
        ' branches end with a hidden, blank browser.
        If msPreviewDoc = "" Then
            If msPreviewIMDocID = "" Then
                tbDocumentName.Text = ""
                oWebBrowser.Source = New System.Uri("about:blank")
                oWebBrowser.Visibility = System.Windows.Visibility.Hidden
                oWebBrowser = Nothing
                Exit Sub
            Else
                If msPreviewDoc = "" Then
                    tbDocumentName.Text = ""
                    oWebBrowser.Source = New System.Uri("about:blank")
                    oWebBrowser.Visibility = System.Windows.Visibility.Hidden
                    oWebBrowser = Nothing
                    Exit Sub
                Else
                    sImageName = msPreviewDoc
                    Try
                        ' Keeps only the part after the last backslash, so "C:\Scans\a.pdf"
                        ' becomes "a.pdf". With no backslash, LastIndexOf gives -1 and the whole
                        ' string is used.
                        sImageName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
                    Catch ex As Exception

                    End Try
                End If

            End If
        Else
            sImageName = msPreviewDoc
            Try
                sImageName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
            Catch ex As Exception

            End Try

            sImageName = MakeFilePathEvenSafer(sImageName)
            Try
                ' File.Copy without the overwrite flag throws if the target exists, so a copy left
                ' by an earlier preview of a same-named file is removed first. An exception here
                ' is ignored, and the retry below then decides.
                If File.Exists(msTempFolder & "\" & sImageName) Then
                    File.Delete(msTempFolder & "\" & sImageName)
                End If
                BusyOrNot.SetBusy()
                File.Copy(msPreviewDoc, msTempFolder & "\" & sImageName)
            Catch ex As Exception

            End Try
        End If
        If sImageName = "" Then
            tbDocumentName.Text = ""
            oWebBrowser.Source = New System.Uri("about:blank")
            oWebBrowser.Visibility = System.Windows.Visibility.Hidden
            oWebBrowser = Nothing
            Exit Sub
        End If

        ' Second chance for the copy: if the first attempt failed and no copy exists, the file is
        ' copied again when the source exists. If this throws, the preview is hidden and rendering
        ' stops.
        Try
            If msPreviewDoc <> "about:blank" Then
                If Not (File.Exists(msTempFolder & "\" & sImageName)) Then
                    If File.Exists(msPreviewDoc) Then File.Copy(msPreviewDoc, msTempFolder & "\" & sImageName)
                End If
            End If
        Catch ex As Exception
            Try
                tbDocumentName.Text = ""
                oWebBrowser.Source = New System.Uri("about:blank")
                oWebBrowser.Visibility = System.Windows.Visibility.Hidden
                oWebBrowser = Nothing
                Exit Sub
            Catch exx As Exception

            End Try
        End Try

        If String.IsNullOrEmpty(msPreviewDoc) Then
            tbDocumentName.Text = ""
            oWebBrowser.Source = New System.Uri("about:blank")
            oWebBrowser.Visibility = System.Windows.Visibility.Hidden
            oWebBrowser = Nothing
        Else
            Try
                ' The browser was created in this tick and its Source has not been set.
                ' GetPreviewDoc treats a missing URI as about:blank when it checks whether the
                ' target is already showing.
                Dim oDoc As Uri = GetPreviewDoc(msTempFolder & "\" & sImageName, msPreviewDoc, oWebBrowser.Source)

                oWebBrowser.Navigate(oDoc.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://127.0.0.1/"))
                If oDoc.ToString = "about:blank" Then
                    oWebBrowser.Visibility = System.Windows.Visibility.Hidden
                Else
                    oWebBrowser.Visibility = System.Windows.Visibility.Visible
                End If

                ' The document name is shown only once navigation has started; every blank path
                ' clears it instead.
                tbDocumentName.Text = msPreviewDocName

                oWebBrowser = Nothing

                ' mbIsPDF is set by the GetPreviewDoc call above, so this test must follow it. The
                ' refocus cycle runs only for PDFs while the Shared UseAdobe flag is on.
                ' SystemIdle priority places its ticks below ApplicationIdle work.
                If (UseAdobe = True And mbIsPDF = True) Then
                    mnRefocusCounter = 20
                    mdtRefocusTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.SystemIdle)
                    mdtRefocusTimer.Interval = TimeSpan.FromMilliseconds(500)
                    mdtRefocusTimer.IsEnabled = True
                    mdtRefocusTimer.Start()
                End If

            Catch ex As Exception
                Try
                    tbDocumentName.Text = ""
                    oWebBrowser.Source = New System.Uri("about:blank")
                    oWebBrowser.Visibility = System.Windows.Visibility.Hidden
                    oWebBrowser = Nothing
                    Exit Sub
                Catch exx As Exception

                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Turns the temp copy newDoc into a URI the browser can load, writing helper files beside it.
    ''' Most branches write "newDoc.html" and fall through to the final return of
    ''' "newDoc.html#Hit001". PDF, HTM/HTML and XPS return a URI to the copy itself, and CurrentUri
    ''' comes back when the browser already shows the generated page. originalDocLocation is used
    ''' only in the not-found message. Failures usually give about:blank, and Nothing only if even
    ''' that URI cannot be built.
    ''' </summary>
    Private Function GetPreviewDoc(newDoc As String, originalDocLocation As String, CurrentUri As Uri) As Uri
        mbIsPDF = False
        Try
            If String.IsNullOrEmpty(newDoc) Then
                Return New System.Uri("about:blank")
            End If
        Catch ex As Exception

        End Try

        If newDoc = "about:blank" Then
            Try
                Return New System.Uri("about:blank")
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Dim sTodaysHTML As String = ""

        Dim bSame As Boolean = False
        Try
            If CurrentUri Is Nothing Then CurrentUri = New System.Uri("about:blank")
            ' Compares the URI of the generated page with what the browser shows. If they match,
            ' CurrentUri is returned unchanged and no files are touched. Any exception leaves
            ' bSame False.
            bSame = (New System.Uri(newDoc & ".html").ToString = CurrentUri.ToString)
        Catch ex As Exception

        End Try
        If bSame = True Then Return CurrentUri

        ' A ".html" left from an earlier render is deleted so that it is regenerated for the
        ' current copy and search terms. If the delete fails, bCreated stays True and all
        ' generation is skipped, so the old page is returned at the end.
        Dim bCreated As Boolean = False
        Try
            bCreated = File.Exists(newDoc & ".html")
            If bCreated = True Then
                Try
                    File.Delete(newDoc & ".html")
                    bCreated = False
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        If bCreated = False Then
            bCreated = False
            Try
                bCreated = File.Exists(newDoc)
            Catch ex As Exception

            End Try

            ' The copy is missing, so a notice page naming the original location is written
            ' instead. It is returned through the final "#Hit001" return, and a failed write gives
            ' about:blank.
            If bCreated = False Then
                Try
                    Dim sFilePath As String = ""
                    Try
                        sFilePath = (New System.Uri(originalDocLocation)).AbsoluteUri.ToString
                    Catch ex As Exception
                        Try
                            sFilePath = HTMLEncode(originalDocLocation)
                        Catch exx As Exception

                        End Try
                    End Try

                    sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                    sTodaysHTML += vbCrLf & "<html>"
                    sTodaysHTML += vbCrLf & "  <head>"
                    sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                    sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                    sTodaysHTML += vbCrLf & "  </head>"
                    sTodaysHTML += vbCrLf & ""
                    sTodaysHTML += vbCrLf & "  <body>"
                    sTodaysHTML += vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                    sTodaysHTML += vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & sFilePath & " cannot be previewed.<br><br>The file could not be found."
                    sTodaysHTML += vbCrLf & "    </div>"
                    sTodaysHTML += vbCrLf & "  </body>"
                    sTodaysHTML += vbCrLf & "</html>"

                    File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                Catch ex As Exception
                    Try
                        Return New System.Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try
                End Try
            Else

                Dim sExt As String = ""
                Try
                    ' Upper-cased text after the last dot, so "Scan.Tiff" gives "TIFF". With no
                    ' dot, LastIndexOf returns -1 and the whole name is taken, which usually lands
                    ' in Case Else.
                    sExt = newDoc.Substring(newDoc.LastIndexOf(".") + 1).ToUpper
                Catch ex As Exception

                End Try
                Select Case sExt
                    Case "PDF"
                        mbIsPDF = True
                        ' Cuts the name at its last ".pdf", ignoring case, and appends a
                        ' lower-case ".pdf", so "a.PDF" becomes "a.pdf". On the case-insensitive
                        ' Windows file system this still names the same copy.
                        newDoc = newDoc.Substring(0, newDoc.LastIndexOf(".pdf", StringComparison.CurrentCultureIgnoreCase)) & ".pdf"
                        Try
                            ' Builds a PDF "#search=" fragment with every term joined by spaces
                            ' inside one pair of quotes. Quotes and asterisks are stripped, and
                            ' terms left empty are skipped. For the terms tax* and "due date" the
                            ' fragment is "tax due date" with its quotes. If all terms end up
                            ' empty, only the opening quote remains and the plain file URI is
                            ' returned.
                            If Not (SearchText Is Nothing) Then
                                If SearchText.Count > 0 Then
                                    Dim sFullSearchText As String = """"
                                    For Each sSearchText As String In SearchText
                                        sSearchText = sSearchText.Replace("""", "").Replace("*", "")
                                        If Not (String.IsNullOrEmpty(sSearchText)) Then
                                            If Not (sFullSearchText = """") Then sFullSearchText += " "
                                            sFullSearchText += sSearchText.Replace("""", "")
                                        End If
                                    Next
                                    If Not (sFullSearchText = """") Then
                                        sFullSearchText += """"
                                        Return New System.Uri(newDoc & "#search=" & sFullSearchText)
                                    Else
                                        Return New System.Uri(newDoc)
                                    End If

                                Else
                                    Return New System.Uri(newDoc)
                                End If
                            Else
                                Return New System.Uri(newDoc)
                            End If
                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch exx As Exception
                                Return Nothing
                            End Try
                        End Try
                    Case "TIF", "TIFF"
                        BusyOrNot.SetBusy()
                        Dim oTiffReader As New TiffReader.TiffReader()
                        ' Each render goes to a new folder named by a GUID without hyphens, placed
                        ' beside the copy and so normally inside msTempFolder. If building that
                        ' path throws, a fresh temp folder is used instead. A failure to create
                        ' the folder is ignored.
                        Dim sTiffReaderTempFolder As String = Guid.NewGuid.ToString.Replace("-", "")
                        oTiffReader.FileName = newDoc
                        Dim sRenderTo As String = ""
                        Try
                            sRenderTo = newDoc.Substring(0, newDoc.LastIndexOf("\") + 1) & sTiffReaderTempFolder
                            Try
                                Directory.CreateDirectory(sRenderTo)
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception
                            sRenderTo = Globals.CreateATempFolder(False)
                        End Try
                        oTiffReader.RenderTo = sRenderTo

                        ' The loop below links to Page001.png, Page002.png and so on in sRenderTo,
                        ' one per NumberOfPages. Render therefore has to run after FileName and
                        ' RenderTo are set.
                        oTiffReader.Render()
                        sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                        sTodaysHTML += vbCrLf & "<html>"
                        sTodaysHTML += vbCrLf & "  <head>"
                        sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                        sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                        sTodaysHTML += vbCrLf & "  </head>"
                        sTodaysHTML += vbCrLf & ""
                        sTodaysHTML += vbCrLf & "  <body>"


                        ' Counting from 1001 and dropping the first digit gives zero-padded
                        ' three-digit page numbers: 1001 gives "001". A 3-page TIFF therefore
                        ' links Page001.png to Page003.png as full-width images stacked in order.
                        For i As Integer = 1001 To 1000 + oTiffReader.NumberOfPages
                            sTodaysHTML += vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & (New System.Uri(sRenderTo & "\Page" & i.ToString.Substring(1) & ".png")).AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                        Next

                        oTiffReader = Nothing

                        sTodaysHTML += vbCrLf & "    </div>"
                        sTodaysHTML += vbCrLf & "  </body>"
                        sTodaysHTML += vbCrLf & "</html>"

                        ' No hit marking is done for TIFF pages; the page is returned through the
                        ' final "#Hit001" return.
                        File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                    Case "HTM", "HTML"
                        ' For HTML the copy itself is marked up in place. It is then returned
                        ' directly rather than through a ".html" sibling.
                        GetFileHits(newDoc)

                        Try

                            Return New System.Uri(newDoc)
                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch exx As Exception
                                Return Nothing
                            End Try
                        End Try
                    Case "MSG", "OFT"
                        Try
                            ' Converts an Outlook message or template to HTML through MsgReader,
                            ' with headers included. TempGuid becomes PreviewTempSubfolder plus
                            ' the last segment of msTempFolder, for example "KHScanCapture\abc"
                            ' when msTempFolder ends in "\abc". With no backslash or an empty
                            ' folder, only PreviewTempSubfolder is used. HTMLBody goes to
                            ' "newDoc.html", which then gets hit markers.
                            Dim oOutlook As New MsgReader.MsgReader()
                            oOutlook.IncludeHeader = True
                            oOutlook.NoLDAP(True)
                            If msTempFolder <> "" Then
                                If msTempFolder.LastIndexOf("\") > -1 Then
                                    oOutlook.TempGuid = Me.PreviewTempSubfolder & "\" & msTempFolder.Substring(msTempFolder.LastIndexOf("\") + 1)
                                Else
                                    oOutlook.TempGuid = Me.PreviewTempSubfolder
                                End If
                            Else
                                oOutlook.TempGuid = Me.PreviewTempSubfolder
                            End If
                            oOutlook.LoadFile(newDoc)
                            File.WriteAllText(newDoc & ".html", oOutlook.HTMLBody, System.Text.Encoding.UTF8)
                            GetFileHits(newDoc & ".html")
                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch exx As Exception
                                Return Nothing
                            End Try
                        End Try

                    Case "DOC", "DOCX", "RTF", "PPT", "PPTX", "XLS", "XLSX", "INI", "TXT", "LOG"
                        ' Documents in this group are passed to KHDTSearch.Converter, which writes
                        ' HTML to "newDoc.html". If the copy is missing, about:blank is returned.
                        Dim bFileExists As Boolean = False
                        Try
                            bFileExists = File.Exists(newDoc)
                        Catch ex As Exception

                        End Try
                        If bFileExists = True Then
                            Dim oConverter As KHDTSearch.Converter = Nothing
                            Try


                                oConverter = New KHDTSearch.Converter()

                                ' Hit templates for the converter, in the same anchor shape that
                                ' SetHit produces. Hits is set empty below, and GetFileHits adds
                                ' markers to the output after conversion.
                                oConverter.BeforeHit = "<a HREF=#Hit%%PrevHit%%>&lt;&lt;</a><a NAME=Hit%%ThisHit%%><Font Color=red><b>"
                                oConverter.AfterHit = "</b></Font></a><a HREF=#Hit%%NextHit%%>&gt;&gt;</a>"



                                oConverter.InputFile = newDoc
                                oConverter.InputFields = ""
                                oConverter.Hits = ""
                                oConverter.AlphabetLocation = ""
                                oConverter.OutputToString = False
                                oConverter.OutputFile = newDoc & ".html"
                                oConverter.OutputFormat = 226
                                oConverter.TimeoutSeconds = 10
                                oConverter.MaxSize = 500000
                                oConverter.Execute()
                                ' When there are errors, the error text decides the outcome. With
                                ' no "13 " and no "17 " anywhere, a "may be too large" notice is
                                ' written. With "17 " at the very start, an "encrypted" notice is
                                ' written. Anything else (containing "13 ", or "17 " later in the
                                ' text) disposes the converter and returns about:blank. The
                                ' notices overwrite "newDoc.html" and continue to GetFileHits and
                                ' the final return.
                                If oConverter.ErrorCount > 0 Then
                                    Dim sErr As String = oConverter.Errors
                                    If sErr.IndexOf("13 ") < 0 And sErr.IndexOf("17 ") < 0 Then
                                        sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                        sTodaysHTML += vbCrLf & "<html>"
                                        sTodaysHTML += vbCrLf & "  <head>"
                                        sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                        sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                                        sTodaysHTML += vbCrLf & "  </head>"
                                        sTodaysHTML += vbCrLf & ""
                                        sTodaysHTML += vbCrLf & "  <body>"
                                        sTodaysHTML += vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                        sTodaysHTML += vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It may be too large."
                                        sTodaysHTML += vbCrLf & "    </div>"
                                        sTodaysHTML += vbCrLf & "  </body>"
                                        sTodaysHTML += vbCrLf & "</html>"
                                        File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                                    ElseIf sErr.IndexOf("17 ") = 0 Then
                                        sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                        sTodaysHTML += vbCrLf & "<html>"
                                        sTodaysHTML += vbCrLf & "  <head>"
                                        sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                        sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                                        sTodaysHTML += vbCrLf & "  </head>"
                                        sTodaysHTML += vbCrLf & ""
                                        sTodaysHTML += vbCrLf & "  <body>"
                                        sTodaysHTML += vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                        sTodaysHTML += vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is encrypted."
                                        sTodaysHTML += vbCrLf & "    </div>"
                                        sTodaysHTML += vbCrLf & "  </body>"
                                        sTodaysHTML += vbCrLf & "</html>"
                                        File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                                    Else
                                        Try
                                            oConverter.Dispose()
                                        Catch ex As Exception

                                        End Try
                                        Return New System.Uri("about:blank")


                                    End If

                                End If
                                ' Dispose is attempted on every path that does not return early,
                                ' including after a notice. The catch below disposes the converter
                                ' if conversion itself threw.
                                Try
                                    oConverter.Dispose()
                                Catch ex As Exception

                                End Try
                                oConverter = Nothing
                                GetFileHits(newDoc & ".html")
                            Catch ex As Exception
                                If oConverter IsNot Nothing Then
                                    Try
                                        oConverter.Dispose()
                                    Catch exx As Exception

                                    End Try
                                End If
                                Try
                                    Return New System.Uri("about:blank")
                                Catch exx As Exception
                                    Return Nothing
                                End Try
                            End Try

                        Else
                            Try
                                Return New System.Uri("about:blank")
                            Catch ex As Exception
                                Return Nothing
                            End Try
                        End If

                    ' Images are wrapped in a page holding one full-width img whose src is the
                    ' copy's file URI. The page is returned through the final "#Hit001" return.
                    Case "JPG", "JPEG", "GIF", "BMP", "PNG", "G3N"
                        Try


                            sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sTodaysHTML += vbCrLf & "<html>"
                            sTodaysHTML += vbCrLf & "  <head>"
                            sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                            sTodaysHTML += vbCrLf & "  </head>"
                            sTodaysHTML += vbCrLf & ""
                            sTodaysHTML += vbCrLf & "  <body>"

                            sTodaysHTML += vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & (New System.Uri(newDoc)).AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                            sTodaysHTML += vbCrLf & "    </div>"
                            sTodaysHTML += vbCrLf & "  </body>"
                            sTodaysHTML += vbCrLf & "</html>"

                            File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch exx As Exception
                                Return Nothing
                            End Try
                        End Try
                    ' XPS copies are handed to the browser directly, with no generated page.
                    Case "XPS"
                        Return New System.Uri(newDoc)
                    ' Any other extension, including names without a dot, gets a notice that shows
                    ' the copy's URI and the upper-cased extension.
                    Case Else
                        Try


                            sTodaysHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sTodaysHTML += vbCrLf & "<html>"
                            sTodaysHTML += vbCrLf & "  <head>"
                            sTodaysHTML += vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sTodaysHTML += vbCrLf & "    <title>Fabrikam Solutions for your Firm</title>"
                            sTodaysHTML += vbCrLf & "  </head>"
                            sTodaysHTML += vbCrLf & ""
                            sTodaysHTML += vbCrLf & "  <body>"
                            sTodaysHTML += vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                            sTodaysHTML += vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & (New System.Uri(newDoc)).AbsoluteUri.ToString & " cannot be previewed.<br><br>""" & sExt & """ files are not supported by the Previewer."
                            sTodaysHTML += vbCrLf & "    </div>"
                            sTodaysHTML += vbCrLf & "  </body>"
                            sTodaysHTML += vbCrLf & "</html>"

                            File.WriteAllText(newDoc & ".html", sTodaysHTML, System.Text.Encoding.UTF8)
                        Catch ex As Exception
                            Try
                                Return New System.Uri("about:blank")
                            Catch exx As Exception
                                Return Nothing
                            End Try
                        End Try
                End Select
            End If
        End If

        ' Hit001 is the anchor SetHit gives the first marker, because GetFileHits numbers from 1,
        ' so the browser opens at the first hit. A page without hits has no such anchor and opens
        ' at the top.
        Try
            Return New System.Uri(newDoc & ".html#Hit001")
        Catch ex As Exception
            Try
                Return New System.Uri("about:blank")
            Catch exx As Exception
                Return Nothing
            End Try
        End Try
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stops both timers and removes the browsers when called through Dispose(). Because
        ' disposedValue is set, later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If (Me.mdtPreviewTimer IsNot Nothing) Then
                    Try
                        Me.mdtPreviewTimer.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        Me.mdtPreviewTimer.IsEnabled = False
                    Catch ex As Exception

                    End Try
                    Try
                        Me.mdtPreviewTimer = Nothing
                    Catch ex As Exception

                    End Try
                End If
                If (mdtRefocusTimer IsNot Nothing) Then
                    mnRefocusCounter = 0
                    Try
                        mdtRefocusTimer.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        mdtRefocusTimer.IsEnabled = False
                    Catch ex As Exception

                    End Try
                    Try
                        mdtRefocusTimer = Nothing
                    Catch ex As Exception

                    End Try
                End If
                Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
    ''' <summary>
    ''' Set by the PDF branch of GetPreviewDoc and read right after that call in the Tick handler to
    ''' decide on the refocus cycle.
    ''' </summary>
    Private mbIsPDF As Boolean
    ''' <summary>
    ''' Search terms for the current document, replaced by SearchInDoc and cleared by
    ''' mnuShowSearch_Click. Nothing or an empty list means no hit marking and no PDF search
    ''' fragment.
    ''' </summary>
    Public Property SearchText As List(Of String)
    ''' <summary>
    ''' Combined with the last segment of msTempFolder to form TempGuid for MsgReader.
    ''' </summary>
    Public Property PreviewTempSubfolder As String = "KHScanCapture"
    ''' <summary>
    ''' The setter stores the flag first, then shows or collapses gSearch; an exception from the
    ''' visibility change is ignored.
    ''' </summary>
    Public Property ShowSearchBox As Boolean
        Get
            Return mbShowSearchBox
        End Get
        Set(value As Boolean)
            mbShowSearchBox = value
            Try
                If mbShowSearchBox Then
                    gSearch.Visibility = Windows.Visibility.Visible
                Else
                    gSearch.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    Private mbShowSearchBox As Boolean
    Private mbReload As Boolean
    ''' <summary>
    ''' Marks each term in SearchText in sFile in turn. nCurrentHit is passed ByRef, so hit numbers
    ''' keep rising across terms instead of restarting at 1 for each term.
    ''' </summary>
    Private Sub GetFileHits(sFile As String)
        Dim nCurrentHit As Integer = 1

        If SearchText Is Nothing Then Return
        If SearchText.Count = 0 Then Return

        For Each sSearchString As String In SearchText
            GetFileHits(sFile, sSearchString, nCurrentHit)
        Next
    End Sub
    ''' <summary>
    ''' Marks one term in the body of an HTML file and rewrites the file. The file is read and
    ''' written once per term, so a later term is searched in text that already holds earlier
    ''' markers, though only outside tags. Within each term the links form a ring, and one number is
    ''' skipped after each term that matched.
    ''' </summary>
    Private Sub GetFileHits(sFile As String, sSearchString As String, ByRef nCurrentHit As Integer)
        Dim sOriginalFileContents As String = File.ReadAllText(sFile, System.Text.Encoding.UTF8)
        Dim sNewFileContents As String = ""
        Dim nIndexStart As Integer = -1
        Dim nIndexEnd As Integer = -1
        Dim nLastEnd As Integer = -1
        Dim nStartOfTag As Integer = -1

        ' Don't search for a partial word - when user uses "*" to show 'all words starting with X", just take out the "*" and search (or scan?) as usual
        If sSearchString.IndexOf("*") > -1 Then
            ' "tax*" becomes "tax". A leading asterisk, as in "*tax", leaves nothing, and the term
            ' is dropped.
            sSearchString = sSearchString.Substring(0, sSearchString.IndexOf("*"))
            If sSearchString = "" Then Exit Sub
        End If

        Try
            ' Finds the last "<body" in the file: the loop keeps searching past the latest match
            ' until none is left, so the ">" found next ends the last body tag.
            nIndexStart = sOriginalFileContents.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch ex As Exception

        End Try

        If nIndexStart < 0 Then Exit Sub

        Dim nTemp As Integer = nIndexStart

        While nTemp > -1
            nTemp = -1
            Try
                nTemp = sOriginalFileContents.IndexOf("<body", nIndexStart + 1, StringComparison.CurrentCultureIgnoreCase)
            Catch ex As Exception

            End Try
            If nTemp > -1 Then nIndexStart = nTemp
        End While


        ' Find the end of the BODY tag
        nIndexStart = sOriginalFileContents.IndexOf(">", nIndexStart)
        If nIndexStart < 0 Then Return ' We did not find the beginning of the body - return the original instead of this mess.
        ' We have checked for "<body" so the end of the tag with its attributes, >, should be easy to find.


        Try
            ' The body end is the first "</body" in the file, not the last. If it is missing or
            ' does not come after the body tag's ">", the file is left unchanged.
            nIndexEnd = sOriginalFileContents.IndexOf("</body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch ex As Exception

        End Try
        If (nIndexEnd <= nIndexStart) Then Exit Sub

        ' Only the text between the body tag's ">" and "</body" is taken, so the head is never
        ' touched.
        sNewFileContents = sOriginalFileContents.Substring(nIndexStart + 1, nIndexEnd - nIndexStart - 1)

        Dim nOldCurrentHit As Integer = nCurrentHit

        ' Break the document up into 2 parts - 
        ' tags and anything else (called strings below)
        ' We need to find the search string within a string only (not within tags)
        ' find the search string, replacing it with its markers.
        'Lastly, we rebuild the document
        Dim lstDividedDocument As New List(Of String)


        ' Splits the body into alternating text runs and tags. Only the text runs pass through
        ' SetHit, so a term never matches inside tag names or attributes. For "Hi <b>tax</b>" the
        ' pieces are "Hi ", "<b>", "tax" (marked) and "</b>". When no "<" is left, the remaining
        ' text becomes the final run. If a "<" has no closing ">", the loop stops there.
        nLastEnd = -1
        nStartOfTag = sNewFileContents.IndexOf("<", nLastEnd + 1)
        If (nStartOfTag = -1) Then nStartOfTag = sNewFileContents.Length
        Dim sStringSection As String
        Dim sTagSection As String
        While (nStartOfTag > nLastEnd)
            sStringSection = sNewFileContents.Substring(nLastEnd + 1, nStartOfTag - nLastEnd - 1)
            If Not (String.IsNullOrEmpty(sStringSection)) Then
                sStringSection = SetHit(sStringSection, sSearchString, nCurrentHit)
                lstDividedDocument.Add(sStringSection)
            End If
            nLastEnd = sNewFileContents.IndexOf("<", nStartOfTag)
            If (nLastEnd < 0) Then
                Exit While
            Else
                nStartOfTag = sNewFileContents.IndexOf(">", nLastEnd + 1)
                If (nStartOfTag < 0) Then
                    Exit While
                Else
                    sTagSection = sNewFileContents.Substring(nLastEnd, nStartOfTag - nLastEnd + 1)
                    lstDividedDocument.Add(sTagSection)
                    nLastEnd = nStartOfTag
                    nStartOfTag = sNewFileContents.IndexOf("<", nLastEnd + 1)
                    If (nStartOfTag = -1) Then
                        nStartOfTag = sNewFileContents.Length
                    End If
                End If
            End If
        End While

        Dim sbFullOutput As New System.Text.StringBuilder()
        Dim sOutput As String
        For Each sOutput In lstDividedDocument
            sbFullOutput.Append(sOutput)
        Next

        sNewFileContents = sbFullOutput.ToString
        ' Example: a term matching three times from nOldCurrentHit 1 gives anchors 001 to 003 and
        ' leaves nCurrentHit at 4. The first Replace turns "HREF=#Hit000" into "HREF=#Hit003", and
        ' the second turns "HREF=#Hit004" into "HREF=#Hit001". The first hit's back link and the
        ' last hit's forward link therefore wrap round. nCurrentHit then becomes 5, so the next
        ' term starts at Hit005.
        If (nCurrentHit > nOldCurrentHit) Then
            ' Before anything else, fix the hit linking - there is only one Hit per displayed page, but there might be more than 1 version of search text on that page, so fix the hit links...
            sNewFileContents = sNewFileContents.Replace("HREF=#Hit" & (999 + nOldCurrentHit).ToString.Substring(1), "HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1))
            sNewFileContents = sNewFileContents.Replace("HREF=#Hit" & (1000 + nCurrentHit).ToString.Substring(1), "HREF=#Hit" & (1000 + nOldCurrentHit).ToString.Substring(1))
            nCurrentHit += 1
        End If

        ' Splices the marked body back in between the original text (up to and including the body
        ' tag's ">") and everything from "</body" onward.
        sOriginalFileContents = sOriginalFileContents.Substring(0, nIndexStart + 1) & sNewFileContents & sOriginalFileContents.Substring(nIndexEnd)
        File.WriteAllText(sFile, sOriginalFileContents, System.Text.Encoding.UTF8)
    End Sub
    ''' <summary>
    ''' Wraps each case-insensitive match of sSearchString in sOriginal with a back link, a named
    ''' red bold anchor and a forward link. Numbering starts at nCurrentHit, which advances once per
    ''' match. The matched text keeps its original case.
    ''' </summary>
    Private Function SetHit(sOriginal As String, sSearchString As String, ByRef nCurrentHit As Integer)
        Dim nHit As Integer = sOriginal.IndexOf(sSearchString, 0, StringComparison.CurrentCultureIgnoreCase)

        Dim sHead As String
        Do While nHit >= 0
            sHead = sOriginal.Substring(0, nHit)
            ' Labels are the last three digits of 999, 1000 and 1001 plus nCurrentHit. For hit 1
            ' the back link targets Hit000, the anchor is Hit001 and the forward link targets
            ' Hit002. Links past the first and last match of a term are rewired by GetFileHits.
            sHead &= "<a HREF=#Hit" & (999 + nCurrentHit).ToString.Substring(1) & ">&lt;&lt;</a><a NAME=Hit" & (1000 + nCurrentHit).ToString.Substring(1) & "><Font Color=red><b>"
            sHead &= sOriginal.Substring(nHit, sSearchString.Length)
            sHead &= "</b></Font></a><a HREF=#Hit" & (1001 + nCurrentHit).ToString.Substring(1) & ">&gt;&gt;</a>"
            nCurrentHit += 1

            ' If anything remains in this string, search again, starting at the length of the string. If not, end this loop

            If nHit + sSearchString.Length < sOriginal.Length Then
                sOriginal = sHead & sOriginal.Substring(nHit + sSearchString.Length)

                ' The search resumes after the inserted markup and the matched text, so a term
                ' that also appears in the markup, such as "red" or "Hit", is not matched again
                ' inside it. For "tax and tax" the second search starts just before " and tax".
                nHit = sHead.Length
                nHit = sOriginal.IndexOf(sSearchString, nHit, StringComparison.CurrentCultureIgnoreCase)
            Else
                ' A match that ends the string leaves nothing more to search, so the loop ends
                ' with the marked text.
                sOriginal = sHead
                nHit = -1
            End If


        Loop

        Return sOriginal
    End Function

    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()
    Public Event DockToggle()
    ''' <summary>
    ''' Raised by mdtRefocusTimer_Tick once per tick during a refocus cycle.
    ''' </summary>
    Public Event Refocus()
    Public Property IsDocked As Boolean
        Get
            Return mbIsDocked
        End Get
        Set(value As Boolean)
            mbIsDocked = value
        End Set
    End Property
    Private mbIsDocked As Boolean
    ''' <summary>
    ''' Shared across all instances. Together with mbIsPDF it decides whether a refocus cycle starts
    ''' after a render.
    ''' </summary>
    Public Shared Property UseAdobe As Boolean
        Get
            Return mbUseAdobe
        End Get
        Set(value As Boolean)
            mbUseAdobe = value
        End Set
    End Property
    Private Sub gNextImage_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gNextImage.MouseUp

    End Sub
    Private Sub gPrevImage_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gPrevImage.MouseUp

    End Sub
    Private Sub PreviewControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
    Private Sub gDock_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gDock.MouseUp

    End Sub
    ''' <summary>
    ''' Runs while a refocus cycle is active. If the mouse is inside the screen rectangle of a
    ''' preview browser, or measuring it throws, the timer is dropped and no further ticks come.
    ''' Either way, this tick still counts down and raises Refocus. With the counter starting at 20,
    ''' the timer is dropped on the tick that sees 0, after 21 ticks of about 500 ms each.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As EventArgs) Handles mdtRefocusTimer.Tick
        If mdtRefocusTimer IsNot Nothing Then
            For i As Integer = 0 To gPreview.Children.Count - 1
                Dim oWebBrowser As Windows.Controls.WebBrowser = TryCast(gPreview.Children(i), Windows.Controls.WebBrowser)
                If oWebBrowser IsNot Nothing Then
                    Try
                        Dim oControl As Windows.UIElement = gPreview.Children(i)
                        Dim topLeftDisplay As New Windows.Point(0, 0)
                        Dim topLeftScreen As Windows.Point
                        ' The browser's top-left corner in screen coordinates is compared with
                        ' System.Windows.Forms.Control.MousePosition, using ActualWidth and
                        ' ActualHeight for the far edges. Any Exit Try means the mouse is outside,
                        ' and the timer keeps running.
                        topLeftScreen = oControl.PointToScreen(topLeftDisplay)

                        If System.Windows.Forms.Control.MousePosition.X < topLeftScreen.X Then
                            Exit Try
                        End If

                        If System.Windows.Forms.Control.MousePosition.X > topLeftScreen.X + oWebBrowser.ActualWidth Then
                            Exit Try
                        End If

                        If System.Windows.Forms.Control.MousePosition.Y < topLeftScreen.Y Then
                            Exit Try
                        End If

                        If System.Windows.Forms.Control.MousePosition.Y > topLeftScreen.Y + oWebBrowser.ActualHeight Then
                            Exit Try
                        End If

                        Try
                            mdtRefocusTimer.Stop()
                        Catch ex As Exception

                        End Try
                        Try
                            mdtRefocusTimer.IsEnabled = False
                        Catch ex As Exception

                        End Try
                        Try
                            mdtRefocusTimer = Nothing
                        Catch ex As Exception

                        End Try

                    Catch ex As Exception
                        Try
                            mdtRefocusTimer.Stop()
                        Catch exx As Exception

                        End Try
                        Try
                            mdtRefocusTimer.IsEnabled = False
                        Catch exx As Exception

                        End Try
                        Try
                            mdtRefocusTimer = Nothing
                        Catch exx As Exception

                        End Try
                    End Try

                End If
            Next

            If mnRefocusCounter = 0 Then

                Try
                    mdtRefocusTimer.Stop()
                Catch ex As Exception

                End Try
                Try
                    mdtRefocusTimer.IsEnabled = False
                Catch ex As Exception

                End Try
                Try
                    mdtRefocusTimer = Nothing
                Catch ex As Exception

                End Try
            End If

            mnRefocusCounter -= 1

            ' Raised on every tick that gets this far, including the one that stopped the timer.
            RaiseEvent Refocus()
        End If

    End Sub

    Private Sub btnSearchInDoc_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSearchInDoc.Click
        SearchInDoc()

    End Sub
    Private Sub txtSearchInDoc_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearchInDoc.KeyUp
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = System.Windows.Input.Key.Return Then
            SearchInDoc()
        End If
    End Sub
    ''' <summary>
    ''' Replaces SearchText with the terms that SplitSearchStrings returns for the text in
    ''' txtSearchInDoc. It then re-runs PreviewFile on the stored document, so the document is
    ''' rendered again after the usual delay with new hit markers or a new PDF search fragment.
    ''' </summary>
    Private Sub SearchInDoc()
        SearchText = New List(Of String)()

        mbReload = True

        Dim sSearchText As String
        Dim sText As String = txtSearchInDoc.Text
        sSearchText = sText

        SearchText = SplitSearchStrings(sSearchText)

        Me.PreviewFile(msPreviewDocName, msPreviewDoc, msPreviewIMDocID)
    End Sub

    ''' <summary>
    ''' Hiding the search bar clears SearchText and re-renders the current document without markers.
    ''' Showing it only focuses the text box; nothing is re-rendered until a search is run.
    ''' </summary>
    Private Sub mnuShowSearch_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuShowSearch.Click
        If gSearch.Visibility = Windows.Visibility.Visible Then
            SearchText = Nothing
            gSearch.Visibility = Windows.Visibility.Collapsed
            mbReload = True
            Me.PreviewFile(msPreviewDocName, msPreviewDoc, msPreviewIMDocID)
        Else
            gSearch.Visibility = Windows.Visibility.Visible
            Try
                txtSearchInDoc.Focus()
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
