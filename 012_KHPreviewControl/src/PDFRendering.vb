Imports System.Windows.Forms
Imports System.Diagnostics
''' <summary>
''' PDF rendering functions
''' </summary>
''' <remarks></remarks>
Public Class PDFRendering

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only the PDFFile setter assigns this path.
    ''' </summary>
    Private msFileDoc As String = ""


    ''' <summary>
    ''' GetSet password for PDF
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Password() As String
        Get
            Return msPassword
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so RenderImages can compare against
            ' String.Empty to decide whether a password argument is added.
            If String.IsNullOrEmpty(value) Then
                msPassword = ""
            Else
                msPassword = value
            End If
        End Set
    End Property

    Private msPassword As String = String.Empty

    ''' <summary>
    ''' Output folder
    ''' </summary>
    ''' <remarks></remarks>
    Private msRenderTo As String


    ''' <summary>
    ''' Output folder for the rendered images
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RenderTo() As String
        Get
            Return msRenderTo
        End Get
        Set(value As String)
            ' An empty folder makes RenderImages return the PDF path instead of an image.
            If String.IsNullOrEmpty(value) Then
                msRenderTo = ""
            Else
                msRenderTo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' First page to export
    ''' </summary>
    ''' <remarks></remarks>
    Private mnFirstPage As Integer

    ''' <summary>
    ''' First page to export
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FirstPage() As Integer
        Get
            Return mnFirstPage
        End Get
        Set(value As Integer)
            ' FirstPage is at least 1 and pushes LastPage up to keep First <= Last. With LastPage
            ' 3, setting FirstPage to 5 makes LastPage 5.
            If value < 1 Then value = 1
            mnFirstPage = value
            If mnFirstPage > mnLastPage Then
                mnLastPage = mnFirstPage
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last page to export
    ''' </summary>
    ''' <remarks></remarks>
    Private mnLastPage As Integer

    ''' <summary>
    ''' last page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LastPage() As Integer
        Get
            Return mnLastPage
        End Get
        Set(value As Integer)
            ' LastPage pulls FirstPage down to keep First <= Last. With FirstPage 4, setting
            ' LastPage to 2 makes FirstPage 2. If FirstPage was never set it stays 0, and
            ' RenderImages then passes no page range.
            If value < 1 Then value = 1
            mnLastPage = value
            If mnFirstPage > mnLastPage Then
                mnFirstPage = mnLastPage
            End If
        End Set
    End Property


    ''' <summary>
    ''' Resolution for export
    ''' </summary>
    ''' <remarks></remarks>
    Private mnResolution As Integer = 300

    ''' <summary>
    ''' Resolution for export
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Resolution() As Integer
        Get
            ' Zero or negative values always read back as 300.
            If mnResolution < 1 Then
                mnResolution = 300
            End If
            Return mnResolution
        End Get
        Set(value As Integer)
            If value < 1 Then
                value = 300
            End If
            mnResolution = value
        End Set
    End Property

    ''' <summary>
    ''' Colour depth for export
    ''' </summary>
    ''' <remarks></remarks>
    Private mnColourDepth As Integer


    ''' <summary>
    ''' Colour depth for export, 0 (mono) to 3 (full colour)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColourDepth() As Integer
        Get
            Return mnColourDepth
        End Get
        Set(value As Integer)
            ' The value selects the Ghostscript device in RenderImages. Out-of-range input becomes
            ' 2 (png256). The field starts at 0, so pngmono is used unless this is set.
            Select Case value
                Case 0, 1, 2, 3
                    mnColourDepth = value
                Case Else
                    mnColourDepth = 2
            End Select
        End Set
    End Property


    ''' <summary>
    ''' Paper size for export
    ''' </summary>
    ''' <remarks></remarks>
    Private msPaperSize As String = "a4"

    ''' <summary>
    ''' Set the paper size
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PaperSize() As String
        Get
            ' The value goes unquoted after -sPAPERSIZE, so it must be a single word with no
            ' spaces.
            If String.IsNullOrEmpty(msPaperSize) Then msPaperSize = "a4"
            Return msPaperSize
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    msPaperSize = "a4"
                Else
                    msPaperSize = value
                End If
            Catch ex As Exception
                msPaperSize = "a4"
            End Try
        End Set
    End Property


    ''' <summary>
    ''' File we are converting
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PDFFile() As String
        Get
            Return msFileDoc
        End Get
        Set(value As String)
            ' Setting the file resets the output folder to the text before the last backslash, for
            ' example C:\Docs\a.pdf gives C:\Docs. Any RenderTo value must therefore be set after
            ' PDFFile.
            msFileDoc = value
            msRenderTo = ""
            Try
                msRenderTo = msFileDoc.Substring(0, msFileDoc.LastIndexOf("\"))
            Catch ex As Exception

            End Try
            ' A value with no backslash, or Nothing, makes Substring throw, and CreateATempFolder
            ' supplies the folder instead.
            If msRenderTo = "" Then
                msRenderTo = CreateATempFolder(False)
            End If
            ' this will store our parts.
        End Set
    End Property

    ''' <summary>
    ''' Render PDF to images - returns the path to a image file which represents the entry point - its a form of mini viewer
    ''' </summary>
    ''' <param name="sGuid">the guid or other id which this image can be assigned to</param>
    ''' <returns>path to a image file which represents the entry point - its a form of mini viewer</returns>
    ''' <remarks></remarks>
    Public Function RenderImages(ByVal sGuid As String) As String


        Dim sReturnLoco As String
        Dim sGhostScript As String = ""

        ' sGuid becomes the file name prefix. An empty value gives Page_0001.png and so on.
        If String.IsNullOrEmpty(sGuid) Then sGuid = "Page"

        Dim sOutFolder As String
        Dim sOutputFile As String
        Dim sPassword As String
        Dim sColourDepth As String


        Select Case mnColourDepth
            Case 0
                sColourDepth = "pngmono"
            Case 1
                sColourDepth = "png16"
            Case 2
                sColourDepth = "png256"
            Case 3
                sColourDepth = "png16m"
            Case Else
                sColourDepth = "png256"
        End Select

        ' -dNOPAUSE and -dBATCH make Ghostscript run without prompting and exit after the last
        ' page.
        Dim sComms As String = " -dNOPAUSE -dBATCH -sDEVICE=" + sColourDepth + " -dGraphicsAlphaBits=4"

        ' When Ghostscript is unavailable or no output folder is known, the PDF path itself is
        ' returned. Callers get either an image path or the original file.
        If RegCode.IsGhostscriptActive = False Then
            sReturnLoco = msFileDoc
        Else
            Dim sStdO As String

            sGhostScript = RegCode.GhostScriptPath

            If String.IsNullOrEmpty(sGhostScript) = True Then
                sReturnLoco = msFileDoc
            Else
                If String.IsNullOrEmpty(msRenderTo) Then
                    sReturnLoco = msFileDoc
                Else
                    If Right(msRenderTo, 1) <> "\" Then
                        sOutFolder = msRenderTo + "\"
                    Else
                        sOutFolder = msRenderTo
                    End If

                    sStdO = " -sstdout=" + Chr(34) + sOutFolder + "LOG.txt" + Chr(34)

                    If String.IsNullOrEmpty(msPaperSize) = True Then
                        msPaperSize = "a4"
                    Else
                        msPaperSize = msPaperSize
                    End If

                    Dim sPaperSize As String = (" -sPAPERSIZE=" + msPaperSize)
                    ' Ghostscript replaces %04d with the output page count starting at 1. Pages 3
                    ' to 5 produce X_0001.png to X_0003.png, not X_0003.png onwards.
                    sOutputFile = (sOutFolder + sGuid + "_%04d.png")

                    Dim sOut As String = (" -sOutputFile=" + Chr(34) + sOutputFile + Chr(34))
                    Dim sPageRange As String
                    ' A FirstPage of 0 means it was never set, so no page range is passed and all
                    ' pages are rendered.
                    If mnFirstPage = 0 Then
                        sPageRange = ""
                    Else
                        sPageRange = " -dFirstPage=" + mnFirstPage.ToString + " -dLastPage=" + mnLastPage.ToString

                    End If

                    If mnResolution < 1 Then
                        mnResolution = 300
                    End If

                    If Me.msPassword = String.Empty Then
                        sPassword = String.Empty
                    Else
                        sPassword = (" -sPDFPassword=" + QuoteArgumentValue(Me.msPassword))
                    End If

                    ' All options come before the quoted input file, because Ghostscript applies
                    ' only options given ahead of the file name.
                    sComms = (sComms + sOut + sPageRange + sPaperSize + sPassword + " -r" + mnResolution.ToString + " -dQUIET " + Chr(34) + msFileDoc + Chr(34))

                    Try

                        Dim oStartPropsLocal As New ProcessStartInfo()
                        oStartPropsLocal.FileName = (sGhostScript)
                        oStartPropsLocal.Arguments = (sComms)
                        oStartPropsLocal.CreateNoWindow = True
                        oStartPropsLocal.WindowStyle = ProcessWindowStyle.Hidden

                        Dim rdProcess As New Process()
                        rdProcess.StartInfo = oStartPropsLocal
                        ' A failure to start or to wait is swallowed. The image path below is
                        ' still returned.
                        Try
                            If rdProcess.Start Then
                                rdProcess.WaitForExit()
                            End If
                        Catch

                        End Try
                        ' Close and Dispose are in separate Try blocks, so a failure in one does
                        ' not skip the other.
                        Try
                            rdProcess.Close()
                        Catch

                        End Try
                        Try
                            rdProcess.Dispose()
                        Catch

                        End Try

                        rdProcess = Nothing
                        oStartPropsLocal = Nothing
                    Catch ex As Exception
                    End Try

                    ' This path matches the first %04d file. It is returned whether or not
                    ' Ghostscript produced it.
                    sReturnLoco = (sOutFolder + sGuid + "_0001.png")
                End If
            End If
        End If
        Return sReturnLoco

    End Function

    ''' <summary>
    ''' Wraps a value in quotes so it reaches the process as a single argument
    ''' </summary>
    ''' <param name="sValue">the value to quote</param>
    ''' <returns>the quoted value</returns>
    ''' <remarks></remarks>
    Private Shared Function QuoteArgumentValue(ByVal sValue As String) As String
        Dim oSb As New System.Text.StringBuilder()
        Dim nSlashes As Integer = 0
        oSb.Append(ChrW(34))
        For Each c As Char In sValue
            If c = "\"c Then
                nSlashes += 1
            ElseIf c = ChrW(34) Then
                oSb.Append("\"c, nSlashes + 1)
                nSlashes = 0
            Else
                nSlashes = 0
            End If
            oSb.Append(c)
        Next
        oSb.Append("\"c, nSlashes)
        oSb.Append(ChrW(34))
        Return oSb.ToString()
    End Function


End Class
