' Runs as a one-shot OCR worker driven by files in a temp subfolder: Main deletes any earlier
' response, reads the imagefile attribute of an OCRRequest element, runs OCR on that image and
' writes a Response document with the outcome. OCR first registers licences for the three Aspose
' libraries. Each licence is cached in a shared field so it is set at most once per process, and
' all are built from the single XML string that GetAsposeLicence assembles and caches. Before
' recognition the image is turned to grayscale and re-encoded as JPEG in memory; if that cannot be
' done, the original file is read instead. The outcome travels back to Main in an OCRResult, whose
' Response, Action and Data hold the result code, the step reached and either the input file or an
' error text.
Imports Aspose.Imaging.ImageOptions
Imports Aspose.Imaging.Sources
Imports System.IO
Imports System.Text

Imports System.Xml

Class Application
    Inherits System.Windows.Application
    ''' <summary>
    ''' Cached licence XML. Empty means it has not been built yet in this process.
    ''' </summary>
    Private Shared msAsposeLicense As String = String.Empty
    ''' <summary>
    ''' These three licence objects are assigned before SetLicense is called, so once a field is
    ''' non-Nothing, later calls return early and make no further attempt.
    ''' </summary>
    Private Shared moAsposeOCRLicence As Aspose.OCR.License = Nothing
    Private Shared moAsposePDFLicence As Aspose.Pdf.License = Nothing
    Private Shared moAsposeImagingLicence As Aspose.Imaging.License = Nothing

    ''' <summary>
    ''' Resolved working folder, filled on first use of AsposeTemp and reused afterwards.
    ''' </summary>
    Private Shared msAsposeTemp As String = String.Empty

    ''' <summary>
    ''' Resolves lazily: the system temp path, then its LanneVanTemp subfolder, which is created if
    ''' missing. The subfolder is used only if it exists after that step; otherwise the plain temp
    ''' path is kept. CreateDirectory failures are not caught here, so they reach the caller.
    ''' </summary>
    Private Shared ReadOnly Property AsposeTemp

        Get
            If String.IsNullOrEmpty(msAsposeTemp) Then
                Try
                    ' If GetTempPath throws, msAsposeTemp stays empty and Path.Combine yields the
                    ' relative path "LanneVanTemp" under the current directory.
                    msAsposeTemp = Path.GetTempPath
                Catch
                End Try
                If Not Directory.Exists(Path.Combine(msAsposeTemp, "LanneVanTemp")) Then
                    Directory.CreateDirectory(Path.Combine(msAsposeTemp, "LanneVanTemp"))
                End If
                ' The existence check is repeated so the path switches to the subfolder only when
                ' the folder is really there.
                If Directory.Exists(Path.Combine(msAsposeTemp, "LanneVanTemp")) Then
                    msAsposeTemp = Path.Combine(msAsposeTemp, "LanneVanTemp")
                End If
            End If
            Return msAsposeTemp
        End Get
    End Property

    ''' <summary>
    ''' Reads OCRRequest.xml from the temp folder, performs the OCR and writes OCRResponse.xml.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Dim sPath As String = String.Empty
        Dim sImageFile As String = String.Empty

        Try
            ' The old response is removed first, so an OCRResponse.xml present after this run can
            ' only have come from this run. Every early Return leaves no response file at all.
            sPath = Path.Combine(AsposeTemp, "OCRResponse.xml")
        Catch
            Return
        End Try
        Try
            If File.Exists(sPath) Then
                File.Delete(sPath)
            End If
        Catch ex As Exception
            Return
        End Try

        Try
            sPath = Path.Combine(AsposeTemp, "OCRRequest.xml")
        Catch
            Return
        End Try
        Try
            ' Without a request file there is nothing to do, and no response is written.
            If Not File.Exists(sPath) Then
                Return
            End If
        Catch
            Return
        End Try

        Dim oRequest As XmlDocument = Nothing
        Try
            oRequest = New XmlDocument
        Catch
            Return
        End Try
        If oRequest IsNot Nothing Then
            Try
                ' With no resolver, Load does not fetch external DTDs or entities referenced by
                ' the request.
                oRequest.XmlResolver = Nothing
                oRequest.Load(sPath)
            Catch ex As Exception
                Return
            End Try

            Dim oElt As Xml.XmlElement = Nothing
            Try
                ' SelectSingleNode("OCRRequest") on the document matches only a root element of
                ' that name, e.g. <OCRRequest imagefile="C:\scan.tif"/>. Any other root gives
                ' Nothing and the run ends silently.
                oElt = CType(oRequest.SelectSingleNode("OCRRequest"), XmlElement)
            Catch
                Return
            End Try
            If oElt IsNot Nothing Then
                Dim oAttrib As Xml.XmlAttribute = Nothing
                Try
                    oAttrib = oElt.Attributes.GetNamedItem("imagefile")
                Catch ex As Exception
                    Return
                End Try
                ' A request without an imagefile attribute produces no response.
                If oAttrib IsNot Nothing Then
                    Try
                        sImageFile = oAttrib.Value
                    Catch
                        Return
                    End Try
                    Dim oResult As OCRResult = Nothing
                    Dim sData As String = String.Empty

                    Try
                        ' OCR reports its own failures through oResult. This Catch only covers
                        ' exceptions that escape it, such as a failure while building the licence.
                        sData = OCR(sImageFile, oResult)
                    Catch ex As Exception
                        Return
                    End Try

                    Try
                        sPath = Path.Combine(AsposeTemp, "OCRResponse.xml")
                    Catch
                        Return
                    End Try
                    ' The oRequest variable is reused for a new response document. On success it
                    ' looks like <Response imagefile="C:\scan.tif" response="ok" data="recognized
                    ' text"/>. On failure data holds oResult.Data and an action attribute is
                    ' added, e.g. response="filenotfound" data="C:\scan.tif" action="Check File
                    ' Existence".
                    oRequest = New XmlDocument
                    oElt = oRequest.CreateElement("Response")
                    oRequest.AppendChild(oElt)
                    oAttrib = oRequest.CreateAttribute("imagefile")
                    oAttrib.Value = sImageFile
                    oElt.Attributes.SetNamedItem(oAttrib)

                    oAttrib = oRequest.CreateAttribute("response")
                    ' ToString on the enum writes the member name, such as "ok" or "filetoolarge",
                    ' not its number.
                    oAttrib.Value = oResult.Response.ToString
                    oElt.Attributes.SetNamedItem(oAttrib)

                    oAttrib = oRequest.CreateAttribute("data")
                    ' On success data is the recognized text. It can be empty when the engine's
                    ' Process returned False, since that still counts as ok.
                    If oResult.Response = OCRResponse.ok Then
                        oAttrib.Value = sData
                    Else
                        oAttrib.Value = oResult.Data
                    End If
                    oElt.Attributes.SetNamedItem(oAttrib)

                    If oResult.Response <> OCRResponse.ok Then
                        oAttrib = oRequest.CreateAttribute("action")
                        oAttrib.Value = oResult.Action
                        oElt.Attributes.SetNamedItem(oAttrib)
                    End If

                    oRequest.Save(sPath)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Provides the Aspose License.
    ''' </summary>
    Friend Shared Function GetAsposeLicence() As String
        ' Built once per process and then served from the cache.
        If Not String.IsNullOrEmpty(msAsposeLicense) Then
            Return msAsposeLicense
        End If

        ' Assembles an XML tree: a root element, one child under it holding a series of text
        ' elements, one nested element with a single child, and a final element appended to the
        ' root after that child. Element names and texts come from Encryption.Decrypt. Some values
        ' are decrypted twice, some are cut to a fixed leading length, and some are split at a
        ' fixed offset into a name part and a text part.
        Dim oDoc As New XmlDocument
        Dim oE As XmlElement = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oDoc.AppendChild(oE)
        Dim [oF] As XmlElement = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oE.AppendChild([oF])
        Dim oG As XmlElement = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        [oF].AppendChild(oG)
        ' Only the leading characters of each decrypted value are kept here: 3 for the name and 33
        ' for the text.
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER").Substring(0, 3))
        oG.InnerText = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER").Substring(0, 33)
        [oF].AppendChild(oG)
        Dim oH As XmlElement = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        [oF].AppendChild(oH)
        oG = oDoc.CreateElement(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oG.InnerText = Encryption.Decrypt(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER"))
        oH.AppendChild(oG)
        oG = oDoc.CreateElement(Encryption.Decrypt(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER").Substring(0, 24)))
        oG.InnerText = Encryption.Decrypt(Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER").Substring(0, 24))
        [oF].AppendChild(oG)
        Dim s As String = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        ' One decrypted string carries both the element name (its first 12 characters) and the
        ' text (the rest). Substring throws if the string is shorter than the offset, and the
        ' exception leaves the cache empty.
        oG = oDoc.CreateElement(s.Substring(0, 12))
        oG.InnerText = s.Substring(12)
        [oF].AppendChild(oG)
        s = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        oG = oDoc.CreateElement(s.Substring(0, 18))
        oG.InnerText = s.Substring(18)
        [oF].AppendChild(oG)
        s = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        oG = oDoc.CreateElement(s.Substring(0, 14))
        oG.InnerText = s.Substring(14)
        [oF].AppendChild(oG)
        s = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        oG = oDoc.CreateElement(s.Substring(0, 19))
        oG.InnerText = s.Substring(19)
        [oF].AppendChild(oG)
        s = Encryption.Decrypt("ENCRYPTED_LICENSE_PLACEHOLDER")
        oG = oDoc.CreateElement(s.Substring(0, 9))
        oG.InnerText = Encryption.Decrypt(s.Substring(9))
        oE.AppendChild(oG)

        ' OuterXml serialises the whole tree. This string is what the three licence methods feed
        ' to SetLicense as UTF-8 bytes.
        msAsposeLicense = oDoc.OuterXml
        Return msAsposeLicense
    End Function

    ''' <summary>
    ''' Get the Aspose.OCR license validated
    ''' </summary>
    Friend Shared Sub GetOCRLicence()
        ' The licence text is fetched before the Try, so an exception while building it propagates
        ' out of OCR.
        If moAsposeOCRLicence IsNot Nothing Then
            Return
        End If

        'Get the licence content.
        Dim dataRow() As Byte = Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oLicStream As System.IO.MemoryStream = Nothing

        ' Any exception here, including one from SetLicense, is swallowed, and OCR carries on
        ' regardless.
        Try
            oLicStream = New System.IO.MemoryStream(dataRow)
            'Create an instance of Aspose.OCR License class.
            moAsposeOCRLicence = New Aspose.OCR.License
            'Use Aspose.OCR License Set Licence Method to validate the license.
            moAsposeOCRLicence.SetLicense(oLicStream)
            ' The stream is closed only after SetLicense returns. If an exception occurs first,
            ' the stream is simply left unreferenced.
            Try
                oLicStream.Close()
            Catch
            End Try
            Try
                oLicStream.Dispose()
            Catch
            End Try
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Get the Aspose.Pdf license validated
    ''' </summary>
    Friend Shared Sub GetPDFLicence()
        ' Same pattern as GetOCRLicence, but for the PDF library.
        If moAsposePDFLicence IsNot Nothing Then
            Return
        End If

        'Get the licence content.
        Dim dataRow() As Byte = Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oLicStream As System.IO.MemoryStream = Nothing

        Try
            oLicStream = New System.IO.MemoryStream(dataRow)
            'Create an instance of Aspose.Pdf License class.
            moAsposePDFLicence = New Aspose.Pdf.License
            'Use Aspose.Pdf License Set Licence Method to validate the license.
            moAsposePDFLicence.SetLicense(oLicStream)
            Try
                oLicStream.Close()
            Catch
            End Try
            Try
                oLicStream.Dispose()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as GetOCRLicence, but for the Imaging library, which is needed before
    ''' Image.Load in OCR.
    ''' </summary>
    Friend Shared Sub GetImageLicence()

        If moAsposeImagingLicence IsNot Nothing Then
            Return
        End If

        'Get the licence content.
        Dim dataRow() As Byte = Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oLicStream As System.IO.MemoryStream = Nothing

        Try
            oLicStream = New System.IO.MemoryStream(dataRow)
            'Create an instance of Aspose.Imaging License class.
            moAsposeImagingLicence = New Aspose.Imaging.License
            'Use Aspose.Imaging License Set Licence Method to validate the license.
            moAsposeImagingLicence.SetLicense(oLicStream)
            Try
                oLicStream.Close()
            Catch
            End Try
            Try
                oLicStream.Dispose()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' OCRs an image file
    ''' </summary>
    ''' <param name="sImageFile">full filename of image file</param>
    ''' <param name="Result">The result of OCR attempt. ok=Success</param>
    ''' <returns>If successful, the OCR result, otherwise, String.Empty</returns>
    Public Shared Function OCR(ByVal sImageFile As String, ByRef Result As OCRResult) As String
        ' Stays empty unless the engine processes successfully.
        Dim sResult As String = String.Empty
        Result = New OCRResult
        ' Starts as unknownerror, so any early return without a more specific code reports
        ' unknownerror, with Data holding the exception message.
        Result.Response = OCRResponse.unknownerror

        ' All three licences are requested before any image work. After the first call in a
        ' process, each returns immediately.
        GetOCRLicence()
        GetPDFLicence()
        GetImageLicence()

        'Open the Image File
        'Convert image file into Grayscale, then to MemoryStream to avoid but in Imaging (throws exception)
        Dim oImage As Aspose.Imaging.Image = Nothing
        Dim oRaster As Aspose.Imaging.RasterCachedImage = Nothing
        Dim oMemStrm As MemoryStream = Nothing

        Try
            ' Action is updated before each stage, so a failure report names the stage that was
            ' reached.
            Result.Action = "Check File Existence"
            If Not File.Exists(sImageFile) Then
                Result.Response = OCRResponse.filenotfound
                Result.Data = sImageFile
                Return String.Empty
            End If
        Catch ex As Exception
            Result.Data = ex.Message
            Return String.Empty
        End Try
        Try
            Result.Action = "Load File for Imaging"
            oImage = Aspose.Imaging.Image.Load(sImageFile)
        Catch ex As Exception
            Result.Data = ex.Message
            Return String.Empty
        End Try
        If oImage IsNot Nothing Then
            ' Only raster cached images are converted. For any other image type oMemStrm stays
            ' Nothing, and the engine later reads the original file.
            oRaster = TryCast(oImage, Aspose.Imaging.RasterCachedImage)
        End If
        If oRaster IsNot Nothing Then
            'Make GrayScale
            oRaster.Grayscale()
            Dim oJpg As Aspose.Imaging.ImageOptions.JpegOptions = Nothing
            Try
                oMemStrm = New MemoryStream()
                Try
                    ' If JpegOptions cannot be constructed, oJpg stays Nothing and Save receives
                    ' Nothing as the options.
                    oJpg = New Aspose.Imaging.ImageOptions.JpegOptions()
                Catch
                End Try
                ' If saving fails, the stream is discarded and set to Nothing. Recognition then
                ' falls back to the original file rather than failing.
                oRaster.Save(oMemStrm, oJpg)
            Catch ex As Exception
                If oMemStrm IsNot Nothing Then
                    Try
                        oMemStrm.Close()
                    Catch
                    End Try
                    Try
                        oMemStrm.Dispose()
                    Catch
                    End Try
                    oMemStrm = Nothing
                End If
            Finally
                Try
                    ' The Finally releases the options and the raster on both success and failure.
                    ' Disposing a Nothing oJpg throws, and that exception is swallowed.
                    DirectCast(oJpg, Aspose.Imaging.DisposableObject).Dispose()
                Catch
                End Try
                oJpg = Nothing
                Try
                    ' oRaster is the same object as oImage, so the Dispose of oImage below repeats
                    ' this one inside its own Try.
                    oRaster.Dispose()
                Catch
                End Try
                oRaster = Nothing
            End Try
        End If
        If oImage IsNot Nothing Then
            Try
                CType(oImage, Aspose.Imaging.DisposableObject).Dispose()
            Catch
            End Try
            oImage = Nothing
        End If
        'Prepare to OCR
        Dim oEngine As Aspose.OCR.OcrEngine = Nothing

        Try
            Result.Action = "Create OCR Engine"
            'Create Aspose.OCR.OcrEngine instance to do the OCR
            oEngine = New Aspose.OCR.OcrEngine
        Catch ex As Exception
            ' The converted stream is released before returning, because no engine exists to
            ' consume it.
            If oMemStrm IsNot Nothing Then
                Try
                    oMemStrm.Close()
                Catch
                End Try
                Try
                    oMemStrm.Dispose()
                Catch
                End Try
                oMemStrm = Nothing
            End If
            Result.Data = ex.Message
            Return String.Empty
        End Try
        If oEngine IsNot Nothing Then
            Try
                Result.Action = "Perform OCR"
                ' Earlier notifications and recognition blocks are cleared before the detection
                ' options are set for this image.
                oEngine.ClearNotifies()
                oEngine.Config.ClearRecognitionBlocks()
                'few DetectTextRegion or RemoveNonText will yield less text
                oEngine.Config.DetectTextRegions = True
                oEngine.Config.DetectReadingOrder = True
                oEngine.Config.RemoveNonText = True

                If oMemStrm IsNot Nothing Then
                    ' The in-memory JPEG is wrapped for the engine. The stream is then closed and
                    ' set to Nothing, so the cleanup at the end of the method skips it.
                    oEngine.Image = Aspose.OCR.ImageStream.FromStream(oMemStrm, CType(3, Aspose.OCR.ImageStreamFormat))
                    Try
                        oMemStrm.Close()
                    Catch
                    End Try
                    Try
                        oMemStrm.Dispose()
                    Catch
                    End Try
                    oMemStrm = Nothing
                Else
                    oEngine.Image = Aspose.OCR.ImageStream.FromFile(sImageFile)
                End If
                ' A False from Process leaves sResult empty but is still reported as ok, with
                ' Action and Data empty.
                If oEngine.Process Then
                    sResult = oEngine.Text.ToString
                End If
                Result.Action = String.Empty
                Result.Response = OCRResponse.ok
                Result.Data = String.Empty
            Catch ex As Exception
                ' The check is a case-insensitive substring search for "out of memory", first in
                ' the exception's message, then in its inner exception's message. A match maps to
                ' filetoolarge with Data left empty. Any other exception keeps unknownerror, and
                ' Data gets the messages plus the relevant stack trace.
                If ex.Message.IndexOf("out of memory", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Result.Response = OCRResponse.filetoolarge
                ElseIf ex.InnerException IsNot Nothing Then
                    If ex.InnerException.Message.IndexOf("out of memory", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Result.Response = OCRResponse.filetoolarge
                    Else
                        Result.Data = ex.Message & vbCrLf & ex.InnerException.Message & vbCrLf & ex.InnerException.StackTrace
                    End If
                Else
                    Result.Data = ex.Message & vbCrLf & ex.StackTrace
                End If
            End Try
            Try
                ' The engine is disposed whether recognition succeeded or failed.
                oEngine.Dispose()
            Catch
            End Try
            oEngine = Nothing
        End If
        ' A final guard that releases the converted stream if the engine branch did not consume
        ' it.
        If oMemStrm IsNot Nothing Then
            Try
                oMemStrm.Close()
            Catch
            End Try
            Try
                oMemStrm.Dispose()
            Catch
            End Try
            oMemStrm = Nothing
        End If
        If oRaster IsNot Nothing Then
            Try
                oRaster.Dispose()
            Catch
            End Try
            oRaster = Nothing
        End If
        ' Returns the recognized text. Callers must check Result.Response to tell an empty text
        ' from a failure.
        Return sResult
    End Function

    ''' <summary>
    ''' retrieves the assembly information (useful for Console and WPF application)
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' A new AssemblyInfo for the executing assembly is created on every access, so nothing
            ' is cached.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
    ''' <summary>
    ''' Main writes these as member names in the response attribute. ok is 0 and therefore also the
    ''' default value of an unset Response.
    ''' </summary>
    Public Enum OCRResponse
        ok = 0
        filetoolarge = 1
        filenotfound = 2
        unknownerror = 3
    End Enum
End Class
''' <summary>
''' A carrier for the outcome of one OCR call. Action names the stage reached, and Data holds the
''' input file name or the error text.
''' </summary>
Friend Class OCRResult
    Public Property Response As Application.OCRResponse
    Public Property Action As String
        Get
            Return _Action
        End Get
        Set(value As String)
            _Action = value
        End Set
    End Property
    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(value As String)
            _Data = value
        End Set
    End Property
    ''' <summary>
    ''' Action and Data start as empty strings so they can be written as attributes without a null
    ''' check. Response keeps its default of ok until OCR sets it.
    ''' </summary>
    Public Sub New()
        Action = String.Empty
        Data = String.Empty
    End Sub
    Private _Action As String
    Private _Data As String
End Class
