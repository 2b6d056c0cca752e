' Turns a PowerPoint file into a PDF in a per-call temp subfolder, then hands that PDF to
' CreateMirrorPDF and returns its result. PowerPoint is driven through COM to export the PDF
' directly. If the file cannot be opened, KHDTSearch.Converter is run to find out why, and for
' some error texts Word writes a one-line notice PDF in its place. If the export throws, the
' presentation is printed to a PDF printer driver set up through its COM settings object instead.
' Every path then polls until the file exists and its size stops changing, pumping events and
' BusyOrNot, and gives up with False when the application or form is closing.
Imports KHNetworkSecurity
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window

#Region " Mool Handlers "

#Region "Functions"

    ''' <summary>
    ''' Checked in every polling loop below together with Globals.ClosingDown. When True, the method
    ''' stops its timers, releases PowerPoint and returns False instead of waiting any longer for
    ''' the PDF.
    ''' </summary>
    Private mbFormClosed As Boolean
    ''' <summary>
    ''' Returns False unless a PDF was produced, either a real export or a Word notice. sMirror is
    ''' only passed on to CreateMirrorPDF, and sGuid names the temp subfolder.
    ''' </summary>
    Private Function CreateMirrorPowerpoint(sOriginal As String, sMirror As String, sGuid As String) As Boolean
        BusyOrNot.SetBusy()
        ' The first poll sleeps 50 ms and later polls sleep 500 ms, so a small file that is
        ' written quickly is picked up almost at once.
        Dim Delay As Integer = 50
        Dim bMirrored As Boolean = False
        ' A fresh Guid without dashes is 32 hex characters, which is used as the folder name.
        If String.IsNullOrEmpty(sGuid) Then sGuid = Guid.NewGuid.ToString.Replace("-", "")
        Dim sTempPath As String = IO.Path.GetTempPath
        Dim sFileName As String = ""
        Try
            ' LastIndexOf gives -1 when there is no backslash, so +1 yields 0 and the whole string
            ' is kept. The Try only swallows a failure such as a null path, which leaves sFileName
            ' empty.
            sFileName = sOriginal.Substring(sOriginal.LastIndexOf("\") + 1)
        Catch ex As Exception
        End Try
        ' Adds the missing separator first. For example, "C:\Temp" becomes "C:\Temp\" and then
        ' "C:\Temp\<guid>".
        If Right(sTempPath, 1) <> "\" Then sTempPath &= "\"
        sTempPath &= sGuid
        ' Snapshot of the powerpnt processes already running in this session, taken before
        ' PowerPoint is started here. It is passed with the current process to WaitForEndOf after
        ' every shutdown of PowerPoint below.
        Dim acCurrent As New List(Of Process)
        Dim thisProc As Process = Process.GetCurrentProcess
        For Each p As Process In Process.GetProcessesByName("powerpnt")
            If p.SessionId = thisProc.SessionId Then
                acCurrent.Add(p)
            End If
        Next
        Dim objPowerpoint As PowerPoint.Application = Nothing
        Dim objPres As PowerPoint.Presentation = Nothing
        ' For example, "C:\Docs\Deck.pptx" gives "<temp>\<guid>\Deck.PDF". A name without a dot
        ' makes Substring throw here, and this line sits outside any Try.
        Dim sFinalPdfFile As String = sTempPath & "\" & sFileName.Substring(0, sFileName.LastIndexOf(".")) & ".PDF"
        If Not NetworkSecurity.DirectoryExists(sTempPath) Then
            NetworkSecurity.DirectoryCreate(sTempPath)
        End If
        ' bOK means PowerPoint opened the file. bMirrored means a substitute notice PDF was
        ' written, so mirroring can go ahead even though bOK is False.
        Dim bOK As Boolean = True
        Try
            objPowerpoint = New PowerPoint.Application
            ' Opens the file read-only, with Untitled off and a window shown.
            objPres = objPowerpoint.Presentations.Open(sOriginal, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Catch ex As Exception
            ' When opening fails, any COM objects created so far are released and PowerPoint is
            ' shut down before the cause is looked into.
            If objPres IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(objPres)
                Catch
                End Try
                objPres = Nothing
            End If
            If objPowerpoint IsNot Nothing Then
                Try
                    objPowerpoint.Quit()
                Catch ex2 As Exception
                End Try
                Try
                    Marshal.ReleaseComObject(objPowerpoint)
                Catch ex3 As Exception
                End Try
                objPowerpoint = Nothing
            End If
            WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
            BusyOrNot.SetBusy()
            ' The converter is used only to learn why the file could not be opened. Its output
            ' goes to a string and it is allowed 10 seconds.
            Dim dt As KHDTSearch.Converter = Nothing
            Try
                dt = New KHDTSearch.Converter()
                dt.LogProcess = Globals.DebugLogging
                dt.InputFile = sOriginal
                dt.InputFields = ""
                dt.Hits = ""
                dt.AlphabetLocation = ""
                dt.OutputToString = True
                dt.OutputFormat = &HE2
                dt.TimeoutSeconds = 10
                dt.Execute()
                If dt.ErrorCount > 0 Then
                    Dim sError As String = String.Empty
                    sError = dt.Errors
                    ' Error text containing neither "13 " nor "17 " gets the too-large notice.
                    ' Text that starts with "17 " gets the encrypted-document notice. Any other
                    ' case, such as "13 " anywhere, writes nothing, so bMirrored stays False and
                    ' the method returns False.
                    If (sError.IndexOf("13 ") < 0) And (sError.IndexOf("17 ") < 0) Then
                        ' The notice is exported straight to sFinalPdfFile, so the wait loops
                        ' below find it like a normal export.
                        Dim objWord2 As New Word.Application
                        Dim oDoc As Word.Document = objWord2.Documents.Add()
                        oDoc.Activate()
                        objWord2.Selection.TypeText("Unable to insert Document " & sOriginal &
                                                             " at this location. The document may be too large.")
                        oDoc.ExportAsFixedFormat(OutputFileName:=sFinalPdfFile,
                              ExportFormat:=Word.WdExportFormat.wdExportFormatPDF)
                        oDoc.Close(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
                        objWord2.Quit(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
                        bMirrored = True
                    ElseIf sError.IndexOf("17 ") = 0 Then
                        Dim objWord2 As New Word.Application
                        Dim oDoc As Word.Document = objWord2.Documents.Add()
                        oDoc.Activate()
                        objWord2.Selection.TypeText("Unable to insert Document " & sOriginal &
                           " at this location. It is an encrypted document. Please re-generate the brief," & " " &
                           "pre-process this document again, and enter its password when prompted to do so.")
                        oDoc.ExportAsFixedFormat(OutputFileName:=sFinalPdfFile,
                              ExportFormat:=Word.WdExportFormat.wdExportFormatPDF)
                        oDoc.Close(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
                        objWord2.Quit(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
                        bMirrored = True
                    End If
                End If
                ' Disposing here and setting dt to Nothing means the cleanup after this Try only
                ' runs when Execute or a Word call threw.
                dt.Dispose()
                dt = Nothing
            Catch
            End Try
            If dt IsNot Nothing Then
                Try
                    dt.Dispose()
                Catch
                End Try
                dt = Nothing
            End If
            ' Always False on this path, so a notice PDF continues only through bMirrored, and
            ' nothing is exported from PowerPoint.
            bOK = False
        End Try
        BusyOrNot.SetBusy()
        If bOK Or bMirrored Then
            Try
                If bOK Then
                    ' Exports every slide with print intent and no frames. Hidden slides are
                    ' skipped and document properties are left out. IRM settings and structure
                    ' tags are kept, and missing fonts are bitmapped.
                    objPres.ExportAsFixedFormat(sFinalPdfFile,
                       PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, MsoTriState.msoFalse,
                       PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, PowerPoint.PpPrintOutputType.ppPrintOutputSlides, MsoTriState.msoFalse, Nothing,
                       PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False)
                End If
                BusyOrNot.SetBusy()
                ' Waits for the file to appear. FWDoEvents keeps the UI responsive and BusyOrNot
                ' is refreshed on each pass.
                Do Until NetworkSecurity.FileExists(sFinalPdfFile)
                    System.Threading.Thread.Sleep(Delay)
                    Delay = 500
                    Globals.FWDoEvents()
                    BusyOrNot.SetBusy()
                    ' Abort path: the same release sequence as the final cleanup, but it returns
                    ' False at once without mirroring.
                    If Globals.ClosingDown Or mbFormClosed Then
                        Try
                            KillMyTimers(True)
                        Catch
                        End Try
                        If objPres IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objPres)
                            Catch
                            End Try
                            objPres = Nothing
                        End If

                        If objPowerpoint IsNot Nothing Then
                            Try
                                objPowerpoint.Quit()
                            Catch
                            End Try
                            Try
                                Marshal.ReleaseComObject(objPowerpoint)
                            Catch
                            End Try
                            objPowerpoint = Nothing
                        End If
                        WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
                        BusyOrNot.SetBusy()
                        Return False
                    End If
                Loop
                ' OldSize starts at 0, so at least two reads are needed. The loop ends when two
                ' successive reads agree and are nonzero. For example, lengths 40000, 90000, 90000
                ' stop the loop on the third read.
                Delay = 50
                Dim fi As New FileInfo(sFinalPdfFile)
                Dim OldSize As Integer = 0
                Do Until OldSize <> 0 And OldSize = fi.Length
                    System.Threading.Thread.Sleep(Delay)
                    Delay = 500
                    Globals.FWDoEvents()
                    BusyOrNot.SetBusy()
                    If Globals.ClosingDown Or mbFormClosed Then
                        Try
                            KillMyTimers(True)
                        Catch
                        End Try
                        If objPres IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objPres)
                            Catch
                            End Try
                            objPres = Nothing
                        End If
                        If objPowerpoint IsNot Nothing Then
                            Try
                                objPowerpoint.Quit()
                            Catch
                            End Try
                            Try
                                Marshal.ReleaseComObject(objPowerpoint)
                            Catch
                            End Try
                            objPowerpoint = Nothing
                        End If
                        WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
                        BusyOrNot.SetBusy()
                        Return False
                    End If
                    OldSize = fi.Length
                    fi = New FileInfo(sFinalPdfFile)
                Loop
            Catch ex As Exception
                'Catch any errors with powerpoint, and revert to BullZIP PDf Printer
                Try
                    ' Tries two ProgIDs for the PDF printer settings object. If both fail, the
                    ' original export exception is logged and the fallback is abandoned.
                    Dim oPrinterSettings = Nothing
                    Try
                        oPrinterSettings = CreateObject("Bullzip.PDFPrinterSettings")
                    Catch
                    End Try
                    If oPrinterSettings Is Nothing Then
                        Try
                            oPrinterSettings = CreateObject("bioPDF.PDFPrinterSettings")
                        Catch ex3 As Exception
                            Application.LogHandledError(ex)
                            bOK = False
                        End Try
                    End If
                    If bOK Then
                        Try
                            ' These settings apply to the next print job: the output goes to
                            ' sFinalPdfFile at 150 dpi, with no dialogs, no progress display, no
                            ' PDF viewer and errors suppressed.
                            oPrinterSettings.setValue("Device", "pdfwrite")
                            oPrinterSettings.setValue("Output", sFinalPdfFile)
                            oPrinterSettings.setValue("ShowSettings", "never")
                            oPrinterSettings.setValue("ShowPDF", "no")
                            oPrinterSettings.setValue("ShowProgress", "no")
                            oPrinterSettings.setValue("ShowProgressFinished", "no")
                            oPrinterSettings.setValue("SuppressErrors", "yes")
                            oPrinterSettings.setValue("Res", "150")
                            ' Writing the settings has to happen before PrintOut, or the driver
                            ' would not pick up the output path.
                            oPrinterSettings.writeSettings(True)
                            Try
                                Marshal.ReleaseComObject(oPrinterSettings)
                            Catch
                            End Try
                            oPrinterSettings = Nothing
                        Catch ex2 As Exception
                            Application.LogHandledError(ex2)
                            bOK = False
                        End Try
                        If bOK Then
                            Try
                                ' Sends the job to the printer by name and prints in the
                                ' foreground, so PrintOut does not return while still printing in
                                ' the background.
                                objPres.PrintOptions.ActivePrinter = "BullZip PDF Printer"
                                objPres.PrintOptions.PrintInBackground = MsoTriState.msoFalse

                                objPres.PrintOut()
                                ' The same existence and size-stability polling as above, but at a
                                ' fixed 200 ms interval.
                                Do Until NetworkSecurity.FileExists(sFinalPdfFile)
                                    System.Threading.Thread.Sleep(200)
                                    Globals.FWDoEvents()
                                    BusyOrNot.SetBusy()
                                    If Globals.ClosingDown Or mbFormClosed Then
                                        Try
                                            KillMyTimers(True)
                                        Catch
                                        End Try
                                        If objPres IsNot Nothing Then
                                            Try
                                                Marshal.ReleaseComObject(objPres)
                                            Catch
                                            End Try
                                            objPres = Nothing
                                        End If

                                        If objPowerpoint IsNot Nothing Then
                                            Try
                                                objPowerpoint.Quit()
                                            Catch
                                            End Try
                                            Try
                                                Marshal.ReleaseComObject(objPowerpoint)
                                            Catch
                                            End Try
                                            objPowerpoint = Nothing
                                        End If
                                        WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
                                        BusyOrNot.SetBusy()
                                        Return False
                                    End If
                                Loop
                                Dim fi As New FileInfo(sFinalPdfFile)
                                Dim OldSize As Integer = 0
                                Do Until OldSize <> 0 And OldSize = fi.Length
                                    System.Threading.Thread.Sleep(200)
                                    Globals.FWDoEvents()
                                    BusyOrNot.SetBusy()
                                    If Globals.ClosingDown Or mbFormClosed Then
                                        Try
                                            KillMyTimers(True)
                                        Catch
                                        End Try
                                        If objPres IsNot Nothing Then
                                            Try
                                                Marshal.ReleaseComObject(objPres)
                                            Catch
                                            End Try
                                            objPres = Nothing
                                        End If
                                        If objPowerpoint IsNot Nothing Then
                                            Try
                                                objPowerpoint.Quit()
                                            Catch
                                            End Try
                                            Try
                                                Marshal.ReleaseComObject(objPowerpoint)
                                            Catch
                                            End Try
                                            objPowerpoint = Nothing
                                        End If
                                        WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
                                        BusyOrNot.SetBusy()
                                        Return False
                                    End If
                                    ' Each check compares the previous length with a fresh
                                    ' FileInfo, because fi keeps its first reading.
                                    OldSize = fi.Length
                                    fi = New FileInfo(sFinalPdfFile)
                                Loop
                            Catch ex4 As Exception
                                ' A print failure only clears bOK, so the cleanup below still runs
                                ' and the method returns False.
                                Application.LogHandledError(ex4)
                                bOK = False
                            End Try
                        End If
                    End If
                Catch ex5 As Exception
                    Application.LogHandledError(ex5)
                    bOK = False
                End Try
            End Try
        End If
        BusyOrNot.SetBusy()
        ' Final cleanup runs on every path that has not already returned. Each step has its own
        ' Try so that one failure does not skip the release and quit that follow. When opening
        ' failed, both objects are already Nothing and only WaitForEndOf runs.
        If objPres IsNot Nothing Then
            Try
                ' The window is closed before the presentation, because it was opened with a
                ' window.
                objPowerpoint.Activate()
                objPowerpoint.ActiveWindow.Close()
            Catch
            End Try
            Try
                objPres.Close()
            Catch
            End Try
            Try
                Marshal.ReleaseComObject(objPres)
            Catch
            End Try
            objPres = Nothing
        End If


        If objPowerpoint IsNot Nothing Then
            Try
                objPowerpoint.Quit()
            Catch
            End Try
            Try
                Marshal.ReleaseComObject(objPowerpoint)
            Catch
            End Try
            objPowerpoint = Nothing
        End If
        WaitForEndOf(acCurrent, thisProc, "powerpnt", False)
        BusyOrNot.SetBusy()
        ' Mirrors only when a PDF was produced. A fallback failure that cleared bOK still mirrors
        ' if bMirrored is set.
        If bOK Or bMirrored Then
            Return CreateMirrorPDF(sFinalPdfFile, sMirror, sGuid, String.Empty)
        Else
            BusyOrNot.SetBusy()
            Return False
        End If
    End Function


#End Region


#End Region


End Class
