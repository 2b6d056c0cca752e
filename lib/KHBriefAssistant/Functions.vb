Imports System.Drawing
Imports System.Drawing.Imaging
Imports Docnet.Core
Imports Docnet.Core.Models

''' <summary>
''' The classic brief generator's mirrors: each document of a brief is kept as page images
''' Page_0001.png, Page_0002.png ... in its mirror folder. sGuid names the working folder under the
''' temp path that a conversion may use.
''' </summary>
Public Class Functions

    ''' <summary>
    ''' The resolution the pages are drawn at (dots per inch).
    ''' </summary>
    Public Shared Property MirrorResolution As Integer = 150

    Private Shared Function PageFile(ByVal sMirror As String, ByVal nPage As Integer) As String
        Return Path.Combine(sMirror, "Page_" & (10000 + nPage).ToString.Substring(1) & ".png")
    End Function

    ''' <summary>
    ''' The mirror's page images in page order: Page_0001.png on until a page is missing.
    ''' </summary>
    Public Shared Function MirrorPages(ByVal sMirror As String) As List(Of String)
        Dim oPages As New List(Of String)
        Do While File.Exists(PageFile(sMirror, oPages.Count + 1))
            oPages.Add(PageFile(sMirror, oPages.Count + 1))
        Loop
        Return oPages
    End Function

    Private Shared Function WorkFolder(ByVal sGuid As String) As String
        If String.IsNullOrEmpty(sGuid) Then sGuid = Guid.NewGuid.ToString.Replace("-", "")
        Dim sFolder As String = Path.Combine(Path.GetTempPath, sGuid)
        If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Private Shared Sub CheckMirror(ByVal sMirror As String)
        If Not Directory.Exists(sMirror) Then Directory.CreateDirectory(sMirror)
    End Sub

    ''' <summary>
    ''' Every page of the PDF as an image; sPassword opens an encrypted one.
    ''' </summary>
    Public Shared Function CreateMirrorPDF(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String, ByVal sPassword As String) As Boolean
        Try
            If Not File.Exists(sOriginal) Then Return False
            CheckMirror(sMirror)
            Dim nScale As Double = MirrorResolution / 72.0
            Using oReader = If(String.IsNullOrEmpty(sPassword), DocLib.Instance.GetDocReader(sOriginal, New PageDimensions(nScale)), DocLib.Instance.GetDocReader(sOriginal, sPassword, New PageDimensions(nScale)))
                Dim nPages As Integer = oReader.GetPageCount()
                If nPages = 0 Then Return False
                For nPage As Integer = 0 To nPages - 1
                    Using oPage = oReader.GetPageReader(nPage)
                        Dim nWidth As Integer = oPage.GetPageWidth()
                        Dim nHeight As Integer = oPage.GetPageHeight()
                        Dim aPixels As Byte() = oPage.GetImage()
                        Using oBitmap As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppArgb)
                            Dim oData As BitmapData = oBitmap.LockBits(New Rectangle(0, 0, nWidth, nHeight), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                            Runtime.InteropServices.Marshal.Copy(aPixels, 0, oData.Scan0, Math.Min(aPixels.Length, oData.Stride * nHeight))
                            oBitmap.UnlockBits(oData)
                            Using oPageImage As New Bitmap(nWidth, nHeight)
                                Using g As Graphics = Graphics.FromImage(oPageImage)
                                    g.Clear(Color.White)
                                    g.DrawImage(oBitmap, 0, 0, nWidth, nHeight)
                                End Using
                                oPageImage.Save(PageFile(sMirror, nPage + 1), ImageFormat.Png)
                            End Using
                        End Using
                    End Using
                Next
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each frame of the TIFF as a page.
    ''' </summary>
    Public Shared Function CreateMirrorTIF(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean
        Try
            If Not File.Exists(sOriginal) Then Return False
            CheckMirror(sMirror)
            Using oImage As Image = Image.FromFile(sOriginal)
                Dim nFrames As Integer = oImage.GetFrameCount(FrameDimension.Page)
                For nFrame As Integer = 0 To nFrames - 1
                    oImage.SelectActiveFrame(FrameDimension.Page, nFrame)
                    Using oPage As New Bitmap(oImage)
                        oPage.Save(PageFile(sMirror, nFrame + 1), ImageFormat.Png)
                    End Using
                Next
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The picture as the one page.
    ''' </summary>
    Public Shared Function CreateMirrorIMG(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean
        Try
            If Not File.Exists(sOriginal) Then Return False
            CheckMirror(sMirror)
            Using oImage As Image = Image.FromFile(sOriginal)
                Using oPage As New Bitmap(oImage)
                    oPage.Save(PageFile(sMirror, 1), ImageFormat.Png)
                End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Word, text and HTML documents: converted to PDF in the working folder, then drawn.
    ''' </summary>
    Public Shared Function CreateMirrorWord(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String, ByVal bIncludeTrackChanges As Boolean) As Boolean
        Return MirrorThroughPDF(sOriginal, sMirror, sGuid, bIncludeTrackChanges)
    End Function

    Public Shared Function CreateMirrorExcel(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean
        Return MirrorThroughPDF(sOriginal, sMirror, sGuid, False)
    End Function

    Public Shared Function CreateMirrorMSG(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean
        Return MirrorThroughPDF(sOriginal, sMirror, sGuid, False)
    End Function

    Private Shared Function MirrorThroughPDF(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String, ByVal bIncludeTrackChanges As Boolean) As Boolean
        Try
            If Not File.Exists(sOriginal) Then Return False
            Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(sOriginal, WorkFolder(sGuid), Path.GetFileNameWithoutExtension(sOriginal), True, bIncludeTrackChanges, Nothing)
            If oResult.Response <> LanneVan.Pose.ConverterResponse.ok Then Return False
            Return CreateMirrorPDF(oResult.ConvertedFile, sMirror, sGuid, String.Empty)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A document that could not be mirrored gets one page saying so (sMessage, or a note naming
    ''' the document), so the brief keeps its place.
    ''' </summary>
    Public Shared Function CreateMirrorFallback(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String, ByVal sMessage As String) As Boolean
        Try
            CheckMirror(sMirror)
            If String.IsNullOrEmpty(sMessage) Then sMessage = "Unable to insert Document " & sOriginal & " at this location."
            Dim nWidth As Integer = CInt(8.27 * MirrorResolution)
            Dim nHeight As Integer = CInt(11.69 * MirrorResolution)
            Using oPage As New Bitmap(nWidth, nHeight)
                Using g As Graphics = Graphics.FromImage(oPage)
                    g.Clear(Color.White)
                    Using oFont As New Font("Arial", 14)
                        g.DrawString(sMessage, oFont, Brushes.Black, New RectangleF(MirrorResolution, MirrorResolution, nWidth - 2 * MirrorResolution, nHeight - 2 * MirrorResolution))
                    End Using
                End Using
                oPage.Save(PageFile(sMirror, 1), ImageFormat.Png)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Waits until the copies of the program sName that were started in this session after
    ''' acBefore was taken have ended; with bKill they are ended after 30 seconds.
    ''' </summary>
    Public Shared Sub WaitForEndOf(ByVal acBefore As List(Of Process), ByVal oThisProcess As Process, ByVal sName As String, ByVal bKill As Boolean)
        Dim dStop As Date = Date.Now.AddSeconds(30)
        Do
            Dim acStarted As New List(Of Process)
            For Each p As Process In Process.GetProcessesByName(sName)
                If p.SessionId = oThisProcess.SessionId AndAlso Not acBefore.Exists(Function(o) o.Id = p.Id) Then acStarted.Add(p)
            Next
            If acStarted.Count = 0 Then Exit Sub
            If Date.Now > dStop Then
                If bKill Then
                    For Each p As Process In acStarted
                        Try
                            p.Kill()
                        Catch
                        End Try
                    Next
                End If
                Exit Sub
            End If
            Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

End Class
