' Wraps the Aspose libraries behind shared methods that OCR images, convert files to PDF, HTML or
' DOCX, password-protect and check PDFs, stamp page footers, build a table of contents and merge
' documents into one brief. Each public entry point first calls the Get...Licence routine for
' every library it uses; those routines apply the licence XML that GetAsposeLicence builds and
' caches, at most once per process. Conversions run PrepareConverter to settle the target path,
' then one branch chosen by the source extension, then CheckConvertedFile. They report through a
' ConverterResult whose Action names the last step tried. The brief path runs ConvertToPDF, page
' counting, AddFooter (which fills its tokens through InsertPageInfo), CreateTOC and ProduceBrief
' in that order. All of these share the AsposeTemp folder, which ClearAsposeTemp prunes of files
' more than a day old.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' All members are Shared, so the licence fields and the cached temp path and licence text are
''' process-wide state: each is set on first use and never cleared by this class.
''' </summary>
Public Class Pose
	''' <summary>
	''' Each licence field stays Nothing until its Get...Licence routine runs; once set, later calls
	''' to that routine return at once.
	''' </summary>
	Private Shared moAsposePDFLicence As Aspose.Pdf.License = Nothing
	Private Shared moAsposeWordsLicence As Aspose.Words.License = Nothing
	Private Shared moAsposeCellsLicence As Aspose.Cells.License = Nothing
	Private Shared moAsposeEmailLicence As Aspose.Email.License = Nothing
	Private Shared moAsposeHTMLLicence As Aspose.Html.License = Nothing
	Private Shared moAsposeImagingLicence As Aspose.Imaging.License = Nothing
    Private Shared moAsposeOCRLicence As Aspose.OCR.License = Nothing
    Private Shared moAsposeSlidesLicence As Aspose.Slides.License = Nothing
	''' <summary>
	''' Licence XML cached by GetAsposeLicence; empty until the first call builds it.
	''' </summary>
	Private Shared msAsposeLicense As String = String.Empty
	''' <summary>
	''' Working folder cached by AsposeTemp; empty until the property is first read.
	''' </summary>
	Private Shared msAsposeTemp As String = String.Empty

#Region "Methods - Shared - Private - Temp Folder"

	''' <summary>
	''' Resolves the working folder once and caches it. It prefers a LanneVanTemp subfolder of the
	''' system temp path, creating it if missing, and falls back to the bare temp path if the
	''' subfolder still isn't there after CreateDirectory.
	''' </summary>
	Private Shared ReadOnly Property AsposeTemp
		Get
			If String.IsNullOrEmpty(msAsposeTemp) Then
				Try
                    ' If GetTempPath throws, the field stays empty, and the Combine calls below
                    ' then yield the relative path LanneVanTemp, resolved against the current
                    ' directory.
                    msAsposeTemp = System.IO.Path.GetTempPath
                Catch
				End Try
				' CreateDirectory sits outside any Try, so a failure to create the folder escapes
				' from this property to whichever caller read it.
				If Not System.IO.Directory.Exists(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) Then System.IO.Directory.CreateDirectory(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp"))
				' The field switches to the subfolder only once the subfolder is confirmed
				' present. Once the field is non-empty, the test above skips this whole block on
				' every later read.
				If System.IO.Directory.Exists(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) Then msAsposeTemp = System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")
			End If
			Return msAsposeTemp
		End Get
    End Property

	''' <summary>
	''' Deletes the files in the temp folder that are more than a day old
	''' </summary>
	Private Shared Sub ClearAsposeTemp()
		Dim sFiles() As String
		Try
			' A missing or unreadable folder gives an empty list, so the sweep then does nothing.
			' GetFiles is not recursive, so subfolders and their contents are left alone.
			sFiles = System.IO.Directory.GetFiles(AsposeTemp)
		Catch
			sFiles = {}
		End Try
		For Each sFile As String In sFiles
			Try
				If System.IO.File.Exists(sFile) Then
					' The cut-off is a rolling 24 hours by last write time: a file written 25
					' hours ago is deleted and one written 23 hours ago is kept. Each file's
					' failure is swallowed, so one locked file doesn't stop the rest.
					If System.IO.File.GetLastWriteTime(sFile) < Date.Now.AddDays(-1) Then System.IO.File.Delete(sFile)
				End If
			Catch
			End Try
		Next
	End Sub

#End Region

#Region "Methods - Shared - Public - OCR"

    ''' <summary>
    ''' Outcome codes for OCR. unknownerror is the starting value and stays for any failure not
    ''' recognised. filenotfound comes from the existence check, filetoolarge from an out-of-memory
    ''' message, and ok is set only after the engine step completes.
    ''' </summary>
    Enum OCRResponse
        ok
        filetoolarge
        filenotfound
        unknownerror
    End Enum
    ''' <summary>
    ''' Given an image file, will perform OCR on it
    ''' </summary>
    ''' <param name="sImageFile">Fully qualified physical image file path to be processed (.bmp, .jpg, .png)</param>
    ''' <returns>The text output as a string</returns>
    ''' <remarks></remarks>
    Public Shared Function OCR(ByVal sImageFile As String, ByRef Result As OCRResult) As String

        'Notes:
        'https://docs.asposeocr.com/ocr/ocr-performance-and-memory-optimization/

        'Initialise
        Dim sText As String = String.Empty
        ' Result is replaced rather than reused, so nothing from a previous call carries over.
        ' Because the default is unknownerror, every early Return reports that unless a more
        ' specific code was set.
        Result = New OCRResult
        Result.Response = OCRResponse.unknownerror

        'Set Aspose Licence
        GetOCRLicence()

        'Set Aspose PDF Licence
        GetPDFLicence()

        'Set Aspose Image Licence
        GetImageLicence()

        'Check File Exists
        Try
            ' Action records the stage in progress, so a caller reading Result after a failure
            ' knows where it stopped; Data then carries the path or the exception text.
            Result.Action = "Check File Existence"
            If Not System.IO.File.Exists(sImageFile) Then
                Result.Response = OCRResponse.filenotfound
                Result.Data = sImageFile
                Return String.Empty
            End If
        Catch ex As Exception
            ' An exception from File.Exists, such as one raised by a malformed path, keeps
            ' Response at unknownerror with the message in Data.
            Result.Data = ex.Message
            Return String.Empty
        End Try

        ' Apply greyscale filter to the image (Desable if performance is critical)
        Dim oImage As Aspose.Imaging.Image = Nothing
        Dim oRasterImage As Aspose.Imaging.RasterCachedImage = Nothing
        Dim oMS As System.IO.MemoryStream = Nothing
        Try
            Result.Action = "Load File for Imaging"
            ' The image is loaded through Aspose.Imaging only to make a greyscale copy. If loading
            ' throws, the whole call returns empty rather than handing the raw file to the OCR
            ' engine.
            oImage = Aspose.Imaging.Image.Load(sImageFile)
        Catch ex As Exception
            Result.Data = ex.Message
            Return String.Empty
        End Try
        ' TryCast yields Nothing for images that are not raster-cached. The greyscale step is then
        ' skipped, and the engine later reads the original file.
        If oImage IsNot Nothing Then oRasterImage = TryCast(oImage, Aspose.Imaging.RasterCachedImage)
        If oRasterImage IsNot Nothing Then
            ' Greyscale changes only the in-memory image; the file on disk is untouched.
            oRasterImage.Grayscale()

            ' Save the image to a memory stream (In JPG format)
            Dim oJpegOptions As Aspose.Imaging.ImageOptions.JpegOptions = Nothing
            Try
                oMS = New System.IO.MemoryStream
                Try
                    ' If JpegOptions cannot be created, Nothing is passed on to Save; should Save
                    ' then throw, the outer Catch handles it like any other save failure.
                    oJpegOptions = New Aspose.Imaging.ImageOptions.JpegOptions
                Catch
                End Try
                oRasterImage.Save(oMS, oJpegOptions)
                ' Rewinds the stream so its content is read from the first byte when handed to the
                ' OCR engine.
                oMS.Position = 0
            Catch ex As Exception
                ' A failed JPEG save disposes the stream and sets it to Nothing. That Nothing is
                ' the signal further down to read the original file instead.
                If oMS IsNot Nothing Then
                    Try
                        oMS.Close()
                    Catch
                    End Try
                    Try
                        oMS.Dispose()
                    Catch
                    End Try
                    oMS = Nothing
                End If
            Finally
                Try
                    ' On a Nothing options object, Dispose throws and the inner Try swallows it;
                    ' this Finally runs on success and failure alike.
                    oJpegOptions.Dispose()
                Catch
                End Try
                oJpegOptions = Nothing
                Try
                    ' Through TryCast, oRasterImage refers to the same object as oImage, so this
                    ' disposes the loaded image; the later Dispose on oImage also runs inside a
                    ' Try.
                    oRasterImage.Dispose()
                Catch
                End Try
                oRasterImage = Nothing
            End Try
        End If
        If oImage IsNot Nothing Then
            Try
                oImage.Dispose()
            Catch
            End Try
            oImage = Nothing
        End If

        ' Create OCR engine
        Dim oEngine As Aspose.OCR.OcrEngine = Nothing
        Try
            Result.Action = "Create OCR Engine"
            ' Creating the engine depends on the OCR licence set at the top. A failure here must
            ' release the JPEG stream itself, because the Return skips the normal cleanup further
            ' down.
            oEngine = New Aspose.OCR.OcrEngine

        Catch ex As Exception
            If oMS IsNot Nothing Then
                Try
                    oMS.Close()
                Catch
                End Try
                Try
                    oMS.Dispose()
                Catch
                End Try
                oMS = Nothing
            End If
            Result.Data = ex.Message
            Return String.Empty
        End Try

        If oEngine IsNot Nothing Then

            Try

                ' Recognize the image
                Result.Action = "Perform OCR"
                ' Clears notifies and recognition blocks before configuring, then asks for
                ' text-region detection, reading order and removal of non-text areas.
                oEngine.ClearNotifies()
                oEngine.Config.ClearRecognitionBlocks()
                oEngine.Config.DetectTextRegions = True
                oEngine.Config.DetectReadingOrder = True
                oEngine.Config.RemoveNonText = True

                ' The greyscale JPEG stream is used when it exists. When the image wasn't
                ' raster-cached or the save failed, the engine reads the original file instead.
                If oMS IsNot Nothing Then
                    oEngine.Image = Aspose.OCR.ImageStream.FromStream(oMS, Aspose.OCR.ImageStreamFormat.Jpg)
                Else
                    oEngine.Image = Aspose.OCR.ImageStream.FromFile(sImageFile)
                End If

                ' If Process returns False, the text stays empty but Response is still set to ok
                ' below. An empty string with ok therefore means nothing was recognised, not that
                ' an error occurred.
                If oEngine.Process() Then

                    ' Get the recognized text
                    sText = oEngine.Text.ToString()

                End If

                Result.Action = String.Empty
                Result.Response = OCRResponse.ok
                Result.Data = String.Empty

            Catch ex As Exception
                ' An out-of-memory message on the exception or its inner exception maps to
                ' filetoolarge. Any other failure keeps unknownerror and puts the messages and
                ' stack trace in Data. The match is a case-insensitive substring search, so any
                ' casing of the phrase counts.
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
                ' The engine is disposed whether or not recognition succeeded; no engine is kept
                ' between calls.
                oEngine.Dispose()
            Catch
            End Try
            oEngine = Nothing

        End If

        ' The memory stream is released only after the engine, whose image was built from it, has
        ' been disposed.
        If oMS IsNot Nothing Then
            Try
                oMS.Close()
            Catch
            End Try
            Try
                oMS.Dispose()
            Catch
            End Try
            oMS = Nothing
        End If

        If oRasterImage IsNot Nothing Then
            Try
                oRasterImage.Dispose()
            Catch
            End Try
            oRasterImage = Nothing
        End If

        'Return result
        Return sText

    End Function

#End Region

#Region "Methods - Shared - Internal"

    ''' <summary>
    ''' Returns the Aspose Licence information as a string (Cannot be Public or it has to go into (end result is the signature can be ripped off the DLL and used for other Aspose components that have not been purchased!)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetAsposeLicence() As String

		' Once a build has succeeded, the cached text is returned, so the decryption calls below
		' run only until the first success.
		If Not String.IsNullOrEmpty(msAsposeLicense) Then Return msAsposeLicense

		' Assembles the licence XML element by element. Every element name and text value comes
		' from LanneVan.Encryption.Decrypt, so this code fixes only the shape of the document.
		Dim oDoc As New System.Xml.XmlDocument

		' Root element. It later holds the container built next and, at the very end, one more
		' direct child.
		Dim oEle As System.Xml.XmlElement = oDoc.CreateElement(LanneVan.Encryption.Decrypt("fQiKsIgKsQ=="))
		oDoc.AppendChild(oEle)
		' Container for the name-and-value child elements appended below, and for a nested element
		' that holds one child of its own.
		Dim oElePack As System.Xml.XmlElement = oDoc.CreateElement(LanneVan.Encryption.Decrypt("UTysvHRQYI="))
		oEle.AppendChild(oElePack)
		Dim oElePart As System.Xml.XmlElement = oDoc.CreateElement(LanneVan.Encryption.Decrypt("bTWsHw=="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("MZh5QxKOdSfttgJI")
		oElePack.AppendChild(oElePart)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("wCjfdKUPuuM="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("1tUNSVG1a8I=")
		oElePack.AppendChild(oElePart)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("OJxKFCc7KbE="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("xBj15KH7hD0=")
		oElePack.AppendChild(oElePart)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("19MFGXV8E7/M7A=="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("nyZ2cvjY1NeyDKykth4FcA==")
		oElePack.AppendChild(oElePart)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("XsO2QMwTiKTBSgr4h45vyw=="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("bET/HEXnenibBrwvp21qzYwkWSOd0tE9")
		oElePack.AppendChild(oElePart)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("WLXYlEkxsKQ="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("Tt881RpT0w2bKrnqJJhDRA==")
		oElePack.AppendChild(oElePart)
		' Only a leading part of each decrypted string is used here: the first 3 characters for
		' the element name and the first 33 for its text.
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("cYM9qtfUSjE=").Substring(0, 3))
		oElePart.InnerText = LanneVan.Encryption.Decrypt("eWNOqTbvkUK9j68arD92AasEHZ7HeqS2YQBoQw").Substring(0, 33)
		oElePack.AppendChild(oElePart)

		' Nested element inside the container, holding a single child whose text passes through
		' Decrypt twice.
		Dim oEleKey As System.Xml.XmlElement = oDoc.CreateElement(LanneVan.Encryption.Decrypt("5lAJdoIhU0Cz"))
		oElePack.AppendChild(oEleKey)
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt("0HFRc/NsY+o="))
		oElePart.InnerText = LanneVan.Encryption.Decrypt(LanneVan.Encryption.Decrypt("5hdfh5QHjWrmDkC9AwoY61NytdB4gig19ibW+lhqot0="))
		oEleKey.AppendChild(oElePart)
		' The name and the text of this element come from the same doubly decrypted input, cut to
		' its first 24 characters before the second Decrypt.
		oElePart = oDoc.CreateElement(LanneVan.Encryption.Decrypt(LanneVan.Encryption.Decrypt("TCHfYtNM5xHtDCbzzSCW7w==").Substring(0, 24)))
		oElePart.InnerText = LanneVan.Encryption.Decrypt(LanneVan.Encryption.Decrypt("TCHfYtNM5xHtDCbzzSCW7w==").Substring(0, 24))
		oElePack.AppendChild(oElePart)
		' From here on, one decrypted string supplies both parts of an element. The characters
		' before a fixed offset (12, then 18, 14 and 19) form the element name, and the rest forms
		' its text.
		Dim sPart As String = LanneVan.Encryption.Decrypt("Py+tkB5PlRY=")
		oElePart = oDoc.CreateElement(sPart.Substring(0, 12))
		oElePart.InnerText = sPart.Substring(12)
		oElePack.AppendChild(oElePart)
		sPart = LanneVan.Encryption.Decrypt("iF9eeOPreXjzX+QX5dDy4A==")
		oElePart = oDoc.CreateElement(sPart.Substring(0, 18))
		oElePart.InnerText = sPart.Substring(18)
		oElePack.AppendChild(oElePart)
		sPart = LanneVan.Encryption.Decrypt("ZwzLToaBsJU=")
		oElePart = oDoc.CreateElement(sPart.Substring(0, 14))
		oElePart.InnerText = sPart.Substring(14)
		oElePack.AppendChild(oElePart)
		sPart = LanneVan.Encryption.Decrypt("Hi0zTE0OHw0p8d0XXVNN8NMozYHDN5KK")
		oElePart = oDoc.CreateElement(sPart.Substring(0, 19))
		oElePart.InnerText = sPart.Substring(19)
		oElePack.AppendChild(oElePart)
		' The last element is appended to the root rather than to the container. Its name is the
		' first 9 characters, and its text is the remainder passed through Decrypt once more.
		sPart = LanneVan.Encryption.Decrypt("TmFSUIyFSUj41Q==")
		oElePart = oDoc.CreateElement(sPart.Substring(0, 9))
		oElePart.InnerText = LanneVan.Encryption.Decrypt(sPart.Substring(9))
		oEle.AppendChild(oElePart)

		' OuterXml serialises the tree without an XML declaration, since none was added. That text
		' is what each Get...Licence routine encodes as UTF-8 and passes to SetLicense.
		msAsposeLicense = oDoc.OuterXml
		Return msAsposeLicense

	End Function

	''' <summary>
	''' Applies the licence to all eight Aspose libraries in one go; each call does nothing once its
	''' own licence field is already set.
	''' </summary>
	Private Shared Sub SetAsposeLicence()

		'Purpose : Sets the Various Aspose Components Licences
		'Updated: 07/01/2017 Add TIFF capability and GetImageLicence

		GetPDFLicence()  'Set Aspose PDF Licence
		GetWordsLicence() 'Set Aspose Word Licence
		GetCellsLicence() 'Set Aspose Cells Licence
		GetEmailLicence() 'Set Aspose Email Licence
		GetHTMLLicence() 'Set Aspose HTML Licence
		GetImageLicence() 'Set Aspose Image Licence
		GetSlidesLicence() 'Set Aspose Slides Licence
		GetOCRLicence() 'Set Aspose OCR Licence

	End Sub

	''' <summary>
	''' Each Get...Licence routine follows one pattern. It returns at once if its field is set;
	''' otherwise it encodes the licence XML as UTF-8 bytes, wraps them in a MemoryStream and passes
	''' that to the library's License.SetLicense. The field is assigned before SetLicense runs, so
	''' one attempt is made per process whatever its outcome. Every exception is swallowed, so
	''' callers are never told whether licensing worked.
	''' </summary>
	Friend Shared Sub GetOCRLicence()
		If (moAsposeOCRLicence IsNot Nothing) Then Exit Sub
        ' On its first call, GetAsposeLicence builds and caches the XML, so every later routine
        ' reuses the same text.
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
		Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeOCRLicence = New Aspose.OCR.License
            moAsposeOCRLicence.SetLicense(oMS)
            Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Pdf.
	''' </summary>
	Friend Shared Sub GetPDFLicence()
		If (moAsposePDFLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposePDFLicence = New Aspose.Pdf.License
			moAsposePDFLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Imaging, which OCR uses for the greyscale step and ConvertToPDF uses
	''' for single-frame images.
	''' </summary>
	Friend Shared Sub GetImageLicence()
		If (moAsposeImagingLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeImagingLicence = New Aspose.Imaging.License
			moAsposeImagingLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Words, which also serves the DOCX round trip applied to PDFs with
	''' rotated pages.
	''' </summary>
	Friend Shared Sub GetWordsLicence()
		If (moAsposeWordsLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeWordsLicence = New Aspose.Words.License
			moAsposeWordsLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Cells, used for spreadsheet conversions.
	''' </summary>
	Friend Shared Sub GetCellsLicence()
		If (moAsposeCellsLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeCellsLicence = New Aspose.Cells.License
			moAsposeCellsLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Email, used for msg and eml files.
	''' </summary>
	Friend Shared Sub GetEmailLicence()
		If (moAsposeEmailLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeEmailLicence = New Aspose.Email.License
			moAsposeEmailLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Html; it is called from SetAsposeLicence, while HTML files
	''' themselves are converted here through Aspose.Pdf and Aspose.Words.
	''' </summary>
	Friend Shared Sub GetHTMLLicence()
		If (moAsposeHTMLLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeHTMLLicence = New Aspose.Html.License
			moAsposeHTMLLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

	''' <summary>
	''' Same pattern for Aspose.Slides, used when presentations are converted to HTML.
	''' </summary>
	Friend Shared Sub GetSlidesLicence()
		If (moAsposeSlidesLicence IsNot Nothing) Then Exit Sub
        Dim oData() As Byte = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
        Dim oMS As MemoryStream = Nothing
		Try
            oMS = New MemoryStream(oData)
            moAsposeSlidesLicence = New Aspose.Slides.License
			moAsposeSlidesLicence.SetLicense(oMS)
			Try
				oMS.Close()
			Catch
			End Try
			Try
				oMS.Dispose()
			Catch
			End Try
		Catch
		End Try
    End Sub

#End Region

#Region "Methods - Shared - Public - Protects PDF with a Password"

    ''' <summary>
    ''' Encrypts a PDF in place. It does nothing for a missing file, a non-pdf extension (compared
    ''' case-insensitively) or an empty password. Any load, encrypt or save error is swallowed, so
    ''' the caller gets no signal of failure.
    ''' </summary>
    Public Shared Sub SetPDFPassword(ByVal sFile As String, ByVal sPassword As String)

        Try
            If Not System.IO.File.Exists(sFile) Then Exit Sub
        Catch
            Exit Sub
        End Try

        Dim sExtension As String = String.Empty
        Try
            sExtension = System.IO.Path.GetExtension(sFile).ToLower
        Catch
            Exit Sub
        End Try

        If String.IsNullOrEmpty(sExtension) Then Exit Sub

        If sExtension <> ".pdf" Then Exit Sub
        If String.IsNullOrEmpty(sPassword) Then Exit Sub

        GetPDFLicence()
        Dim oDocument As Aspose.Pdf.Document = Nothing
        Try
            oDocument = New Aspose.Pdf.Document(sFile)
            ' sPassword becomes the user password and the owner password is empty. Permissions 0
            ' sets no permission flags, and AES-256 is the cipher.
            oDocument.Encrypt(sPassword, String.Empty, CType(0, Aspose.Pdf.Permissions), Aspose.Pdf.CryptoAlgorithm.AESx256)
            ' Saving to the path it was loaded from overwrites the original file.
            oDocument.Save(sFile)
        Catch
        Finally
            If oDocument IsNot Nothing Then
                Try
                    oDocument.Dispose()
                Catch
                End Try
            End If
        End Try
    End Sub

#End Region

#Region "Methods - Shared - Public - Checks a PDF can be Opened"

    ''' <summary>
    ''' Checks that a PDF file can be opened (with its password, if it has one) and has pages
    ''' </summary>
    Public Shared Function IsValidPDF(ByVal sFile As String, ByVal sPassword As String) As Boolean

        Try
            If Not System.IO.File.Exists(sFile) Then Return False
        Catch
            Return False
        End Try

        GetPDFLicence()
        Dim oDocument As Aspose.Pdf.Document = Nothing
        Try
            ' An empty password opens the file without one. A protected PDF opened without its
            ' correct password throws and so reports False.
            If String.IsNullOrEmpty(sPassword) Then
                oDocument = New Aspose.Pdf.Document(sFile)
            Else
                oDocument = New Aspose.Pdf.Document(sFile, sPassword)
            End If
            ' A file that opens but has zero pages also counts as invalid.
            Return oDocument.Pages.Count > 0
        Catch
            Return False
        Finally
            ' This Finally runs after either Return above, so the document is disposed whether the
            ' result is True or False.
            If oDocument IsNot Nothing Then
                Try
                    oDocument.Dispose()
                Catch
                End Try
            End If
        End Try

    End Function

#End Region

#Region "Methods - Shared - Public - Convert Office and Email Files to PDF"

    ''' <summary>
    ''' Outcome codes for conversions. PrepareConverter sets filenotfound for a missing source,
    ''' filetypenotsupported for a source without extension, targetfilenamemustnothaveanextension
    ''' and targetfilealreadyexists. Every other failure, including an extension no branch handles,
    ''' ends as unknownerror.
    ''' </summary>
    Enum ConverterResponse
		ok
		filenotfound
		filetypenotsupported
		targetfilenamemustnothaveanextension
		targetfilealreadyexists
		unknownerror
	End Enum

    ''' <summary>
    ''' Shortest form: the target name comes from the source, an existing target is overwritten,
    ''' tracked changes are hidden and page numbering starts at 1.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal sFile As String, ByVal sToFolder As String) As ConverterResult
        Return ConvertToPDF(sFile, sToFolder, String.Empty, True, False, Nothing)
    End Function

    ''' <summary>
    ''' As above, but the caller may choose to show tracked changes in word-processing documents.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal sFile As String, ByVal sToFolder As String, ByVal bIncludeTrackChanges As Boolean) As ConverterResult
        Return ConvertToPDF(sFile, sToFolder, String.Empty, True, bIncludeTrackChanges, Nothing)
    End Function

    ''' <summary>
    ''' The caller names the target (without extension) and decides whether an existing file may be
    ''' replaced; tracked changes are hidden.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean) As ConverterResult
		Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, False, Nothing)
    End Function

    ''' <summary>
    ''' Adds a BriefInformation whose LastPageNumber offsets the FirstPage and LastPage reported
    ''' back.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean, ByVal oBriefInfo As BriefInformation) As ConverterResult
        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, False, oBriefInfo)
    End Function

    ''' <summary>
    ''' Dispatches on the lower-cased source extension to one Aspose conversion, then checks that
    ''' the target exists. An exception swallowed inside a branch still surfaces, because
    ''' CheckConvertedFile then finds no target and reports unknownerror. An extension that no
    ''' branch handles ends the same way.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean, ByVal bIncludeTrackChanges As Boolean, ByVal oBriefInfo As BriefInformation) As ConverterResult

		'Converts any Office or Email File to PDF using the Aspose Components

		'Check target
		Dim oResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "pdf")
		' After PrepareConverter, sToFileName holds the full target path ending in .pdf, and any
		' earlier target has already been deleted when overwriting was allowed.
		If oResult.Response <> Pose.ConverterResponse.ok Then Return oResult

		'Set LastPage
		If oBriefInfo Is Nothing Then
			' Without brief details, LastPageNumber 0 makes FirstPage 1 and LastPage equal to the
			' document's page count.
			oBriefInfo = New BriefInformation
			oBriefInfo.Footer = LanneVan.BriefInformation.FooterFormat.NoFooter
			oBriefInfo.Weight = LanneVan.BriefInformation.FooterWeight.Normal
			oBriefInfo.LastPageNumber = 0
		End If

		'Determine Conversion to Perform
		Dim sExtension As String = System.IO.Path.GetExtension(sFile)
        ' Drops the leading dot and lower-cases the rest, so Report.DOCX gives docx; a path with
        ' no extension leaves an empty string.
        If Not String.IsNullOrEmpty(sExtension) Then sExtension = sExtension.Substring(1).ToLower

		If sFile.Substring(0, 4).ToLower = "http" Then
			Select Case sExtension
				Case "html", "htm", "xhtml", "mhtml", String.Empty
                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sExtension = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sExtension = "webpage"
                    End If
            End Select
		End If

        Select Case sExtension
			Case "pdf" 'Simply Copy the PDF

				oResult.Action = "Simply copy the PDF"
				Try
					' File.Copy is called without overwrite. A target that existed was removed
					' earlier by PrepareConverter when overwriting was allowed.
					System.IO.File.Copy(sFile, sToFileName)
				Catch ex As Exception
					oResult.Data = ex.Message
					oResult.Response = ConverterResponse.unknownerror
					Return oResult
				End Try

				'So we can check if there are strange pages in the PDF
				GetPDFLicence()
				' The Words licence is needed only if a rotated page forces the DOCX round trip
				' below.
				GetWordsLicence()

				' Load existing PDF document
				Dim oPDF As Aspose.Pdf.Document = Nothing
                Dim oWords As Aspose.Words.Document = Nothing
                oResult.Action = "Load PDF to count pages"
				Try
					Try
						oPDF = New Aspose.Pdf.Document(sToFileName)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					If oPDF IsNot Nothing Then
						Dim nTotalPages As Integer = oPDF.Pages.Count
						Dim nPage As Integer = 0
                        Dim bPageIssue As Boolean = False
						' Pages are 1-based, so the counter is incremented before use, running
						' from 1 to nTotalPages. Any page with a Rotate setting marks the whole
						' file for rework.
						While nPage < nTotalPages
							nPage += 1
							Dim oPage As Aspose.Pdf.Page = Nothing
							oPage = oPDF.Pages(nPage)
                            If oPage.Rotate <> Aspose.Pdf.Rotation.None Then bPageIssue = True
                        End While
                        If bPageIssue Then
                            ' A file with rotated pages is saved as DOCX beside the target and
                            ' reloaded by Aspose.Words. Words writes it back over the target PDF,
                            ' and the PDF is then reopened for counting. The PDF document is
                            ' disposed before Words writes to the same path, and the intermediate
                            ' DOCX is deleted afterwards.
                            oPDF.Save(sToFileName & ".docx", Aspose.Pdf.SaveFormat.DocX)
                            Try
                                oPDF.Dispose()
                            Catch ex As Exception
                            End Try
                            Try
                                oWords = New Aspose.Words.Document(sToFileName & ".docx")
                                oWords.Save(sToFileName, Aspose.Words.SaveFormat.Pdf)
                                Try
                                    System.IO.File.Delete(sToFileName & ".docx")
                                Catch
                                End Try
                                oPDF = New Aspose.Pdf.Document(sToFileName)
                            Catch
                            End Try
                            oWords = Nothing
                        End If
                    End If
                    If oPDF IsNot Nothing Then
						' Example: LastPageNumber 12 and a 5-page PDF give FirstPage 13 and
						' LastPage 17.
						oResult.LastPage = oBriefInfo.LastPageNumber + oPDF.Pages.Count
						oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					End If
				Catch
				Finally
                    If oWords IsNot Nothing Then oWords = Nothing
                    If oPDF IsNot Nothing Then
                        Try
                            oPDF.Dispose()
                        Catch
                        End Try
                        Try
                            oPDF = Nothing
                        Catch
                        End Try
                    End If
                End Try

			' Word-processing formats, plain text included, go through Aspose.Words.
			Case "doc", "docx", "rtf", "odt", "txt"
				oResult.Action = "Load Word Processing Document"
				GetWordsLicence()
				GetPDFLicence()
				Dim oWord As Aspose.Words.Document = Nothing
				Dim oCheck As Aspose.Pdf.Document = Nothing
				Try
					Try
						oWord = New Aspose.Words.Document(sFile)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Turns off revision bars and marks for the PDF rendering when tracked changes
					' are not wanted. With bIncludeTrackChanges True, the document's own revision
					' display is kept.
					If bIncludeTrackChanges = False Then
						Dim oView As Aspose.Words.Layout.RevisionOptions = oWord.LayoutOptions.RevisionOptions
						oView.ShowRevisionBars = False
						oView.ShowRevisionMarks = False
						oView = Nothing
					End If
					oResult.Action = "Save Word Processing Document to PDF"
					Try
						oWord.Save(sToFileName, Aspose.Words.SaveFormat.Pdf)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Attempt to load saved pdf document
					Try
						' The saved PDF is reopened only to count its actual pages; if that fails,
						' Aspose.Words' PageCount is used instead.
						oCheck = New Aspose.Pdf.Document(sToFileName)
					Catch
					End Try
					If oCheck Is Nothing Then
						oResult.LastPage = oBriefInfo.LastPageNumber + oWord.PageCount
						oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					Else
						oResult.LastPage = oBriefInfo.LastPageNumber + oCheck.Pages.Count
						oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					End If
				Catch
				Finally
					If oCheck IsNot Nothing Then
						Try
							oCheck.Dispose()
						Catch
						End Try
						Try
							oCheck = Nothing
						Catch
						End Try
					End If
					oWord = Nothing
				End Try

			' Spreadsheet and delimited-text formats go through Aspose.Cells.
			Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods", "csv", "tsv"

				oResult.Action = "Load Spreadsheet Document"
				GetCellsLicence()
				GetPDFLicence()
				Dim oBook As Aspose.Cells.Workbook = Nothing
				Dim oCheck As Aspose.Pdf.Document = Nothing
				Try
					oBook = New Aspose.Cells.Workbook(sFile)
				Catch ex As Exception
					oResult.Data = ex.Message
					oResult.Response = ConverterResponse.unknownerror
					Return oResult
				End Try

				oResult.Action = "Save Spreasheet Document as pdf"
				Try
					oBook.Save(sToFileName, Aspose.Cells.SaveFormat.Pdf)

					'Attempt to load PDF
					Try
						oCheck = New Aspose.Pdf.Document(sToFileName)
					Catch
					End Try

					If oCheck Is Nothing Then
						' Fallback when the saved PDF can't be reopened: one page per worksheet,
						' which can differ from the number of pages actually written.
						oResult.LastPage = oBriefInfo.LastPageNumber + oBook.Worksheets.Count
						oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					Else
						oResult.LastPage = oBriefInfo.LastPageNumber + oCheck.Pages.Count
						oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					End If

				Catch ex As Exception
					' Unlike most branches, a save failure here is caught and reported directly,
					' and the Finally still disposes the workbook.
					oResult.Data = ex.Message
					oResult.Response = ConverterResponse.unknownerror
					Return oResult
				Finally
					If oCheck IsNot Nothing Then
						Try
							oCheck.Dispose()
						Catch
						End Try
						Try
							oCheck = Nothing
						Catch
						End Try
					End If
					Try
						oBook.Dispose()
					Catch
					End Try
					oBook = Nothing
				End Try

			' A single-frame image becomes a one-page PDF, with the image as that page's only
			' paragraph.
			Case "jpg", "jpeg", "jpe", "jif", "png", "bmp", "g3n"
				oResult.Action = "Instantiate Image Converter"
				GetImageLicence()
				GetPDFLicence()

				Dim oPDFDoc As Aspose.Pdf.Document = Nothing
				Dim oImage As Aspose.Imaging.Image = Nothing
				Dim oPDFImage As Aspose.Pdf.Image = Nothing
				Dim oImageStream As MemoryStream = Nothing

				Try

					'Instantiate
					Try
						oPDFDoc = New Aspose.Pdf.Document
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					'Load image into stream
					oResult.Action = "Load Image"
					Try
						oImage = Aspose.Imaging.Image.Load(sFile)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					'Add page
					oResult.Action = "Add Page for Image"
					Try
						oPDFDoc.Pages.Add()
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					'Checkimage height width to rotate
					oResult.Action = "Check image height and width and rotate image if necessary"
					Try
						' The usable area is the first page's size less its four margins.
						Dim dImageHeight As Double = oPDFDoc.Pages(1).PageInfo.Height - oPDFDoc.Pages(1).PageInfo.Margin.Top - oPDFDoc.Pages(1).PageInfo.Margin.Bottom
						Dim dImageWidth As Double = oPDFDoc.Pages(1).PageInfo.Width - oPDFDoc.Pages(1).PageInfo.Margin.Left - oPDFDoc.Pages(1).PageInfo.Margin.Right
						' Only landscape images are turned: one wider than tall that doesn't fit
						' the area is rotated 90 degrees. Example: in an area of 500 by 700, an
						' 800 by 600 image becomes 600 by 800. A portrait image that is too large
						' is left as it is.
						If oImage.Width > oImage.Height Then
							If oImage.Width <= dImageWidth And oImage.Height <= dImageHeight Then
								' do nothing
							Else
								oImage.RotateFlip(Aspose.Imaging.RotateFlipType.Rotate90FlipNone)
							End If
						End If
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					'Save Image to Memory Stream
					oResult.Action = "Save Image to Memory Stream"
					Try
						oImageStream = New MemoryStream
						' The image is written to a memory stream that the PDF image reads from.
						' The stream is closed only in the Finally, after the document has been
						' saved.
						oImage.Save(oImageStream)
						Try
							oImage.Dispose()
						Catch
						End Try
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					'Add Image to Page in PDF Document
					oResult.Action = "Add Image to PDF "
					Try
						oPDFImage = New Aspose.Pdf.Image
						oPDFImage.ImageStream = oImageStream
						oPDFDoc.Pages(1).Paragraphs.Add(oPDFImage)
						oPDFDoc.Save(sToFileName)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					' An image always adds exactly one page: with LastPageNumber 12, both
					' FirstPage and LastPage are 13.
					oResult.FirstPage = oBriefInfo.LastPageNumber + 1
					oResult.LastPage = oResult.FirstPage

				Catch
				Finally
					If oImageStream IsNot Nothing Then
						Try
							oImageStream.Close()
						Catch
						End Try
						Try
							oImageStream.Dispose()
						Catch
						End Try
						oImageStream = Nothing
					End If
					If oPDFImage IsNot Nothing Then
						oPDFImage = Nothing
					End If
					If oImage IsNot Nothing Then
						Try
							oImage.Dispose()
						Catch
						End Try
						oImage = Nothing
					End If
					If oPDFDoc IsNot Nothing Then
						Try
							oPDFDoc.Dispose()
						Catch
						End Try
						oPDFDoc = Nothing
					End If
				End Try

			' Multi-frame formats are split with System.Drawing instead, one PDF page per frame.
			Case "tiff", "tif", "gif"
				oResult.Action = "Instantiate Image Converter"
				GetImageLicence()
				GetPDFLicence()

				' Create output document
				Dim oPDFDoc As Aspose.Pdf.Document = Nothing
				Dim oAspose As Aspose.Imaging.Image = Nothing
				Dim oPDFImage As Aspose.Pdf.Image = Nothing
				Dim oImageStream As MemoryStream = Nothing

				Dim oMSList As New List(Of MemoryStream)
				Dim oBmp As Bitmap = Nothing
				Dim dimension As FrameDimension = Nothing
				Dim oFS As FileStream = Nothing
				Dim oPage As Aspose.Pdf.Page = Nothing
				Dim oList As New List(Of Aspose.Pdf.Page)

				Try

					oFS = New FileStream(sFile, FileMode.Open, FileAccess.Read)
					oBmp = New System.Drawing.Bitmap(oFS)
					' The first frame dimension the bitmap reports is used both to count frames
					' and to select them.
					dimension = New FrameDimension(oBmp.FrameDimensionsList(0))

					' Create output document
					Try
						oPDFDoc = New Aspose.Pdf.Document
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					Dim nPageCount As Integer = 0
					nPageCount = oBmp.GetFrameCount(dimension)

					Dim nCount As Integer = 0
					While nCount < nPageCount

						' Each frame gets its own page and its own JPEG memory stream. The stream
						' is kept in oMSList because that page's image still refers to it until
						' the document is saved.
						oPage = oPDFDoc.Pages.Add()
						oList.Add(oPage)

						' Save frame as Stream
						oBmp.SelectActiveFrame(dimension, nCount)
						oImageStream = New System.IO.MemoryStream
						oMSList.Add(oImageStream)
						oBmp.Save(oImageStream, ImageFormat.Jpeg)
						' Add image to Pdf file page
						oPDFImage = New Aspose.Pdf.Image
						oPDFImage.ImageStream = oImageStream
						oPage.Paragraphs.Add(oPDFImage)

						Try
							oPDFImage = Nothing
						Catch
						End Try
						oPage = Nothing
						nCount += 1

					End While

					Try
						oBmp.Dispose()
					Catch
					End Try
					oBmp = Nothing

					' Save update Pdf
					oResult.Action = "Save PDF "
					Try
						oPDFDoc.Save(sToFileName)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try

					' Example: a 3-frame TIFF with LastPageNumber 10 gives pages 11 to 13.
					oResult.LastPage = oBriefInfo.LastPageNumber + nPageCount
					oResult.FirstPage = oBriefInfo.LastPageNumber + 1

					Try
						' Pages and streams are released only now that the document has been
						' saved.
						While oList.Count > 0
							oPage = oList(0)
							oList.Remove(oPage)
							Try
								oPage.Dispose()
							Catch ex As Exception
							End Try
							oPage = Nothing
						End While
					Catch
					End Try
					oList = Nothing

					Try
						While oMSList.Count > 0
							oImageStream = oMSList.Item(0)
							oMSList.Remove(oImageStream)
							Try
								oImageStream.Close()
							Catch
							End Try
							Try
								oImageStream.Dispose()
							Catch ex As Exception
							End Try
							oImageStream = Nothing
						End While
					Catch
					End Try
					oMSList = Nothing

				Catch ex As Exception
				Finally
					If oImageStream IsNot Nothing Then
						Try
							oImageStream.Close()
						Catch
						End Try
						Try
							oImageStream.Dispose()
						Catch
						End Try
						oImageStream = Nothing
					End If
					If oPage IsNot Nothing Then
						Try
							oPage.Dispose()
						Catch
						End Try
						oPage = Nothing
					End If
					If oPDFDoc IsNot Nothing Then
						Try
							oPDFDoc.Dispose()
						Catch
						End Try
						oPDFDoc = Nothing
					End If
					If oBmp IsNot Nothing Then
						Try
							oBmp.Dispose()
						Catch
						End Try
						oBmp = Nothing
					End If
					If oFS IsNot Nothing Then
						Try
							oFS.Close()
						Catch
						End Try
						Try
							oFS.Dispose()
						Catch
						End Try
						oFS = Nothing
					End If
				End Try

			' Emails are rendered to HTML by Aspose.Email, loaded into Aspose.Words as HTML and
			' saved from there as PDF.
			Case "msg", "eml"

				oResult.Action = "Instantiate Mail Reader"
				GetEmailLicence()
				GetWordsLicence()
				GetPDFLicence()
				Dim oMail As Aspose.Email.MailMessage = Nothing
				Dim oOptions As Aspose.Email.HtmlSaveOptions = Nothing
				Dim oStream As MemoryStream = Nothing
				Dim oDocument As Aspose.Words.Document = Nothing
				Dim oLoadOptions As Aspose.Words.LoadOptions = Nothing
				Dim oNode As Aspose.Words.Node = Nothing
				Dim oOutputDoc As Aspose.Pdf.Document = Nothing
				Try
					oMail = Aspose.Email.MailMessage.Load(sFile)

					'Load just the body and content into word
					oOptions = New Aspose.Email.HtmlSaveOptions
					' The HTML includes the header block, complete email addresses and rendered
					' calendar events.
					oOptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.None + Aspose.Email.HtmlFormatOptions.WriteHeader + Aspose.Email.HtmlFormatOptions.WriteCompleteEmailAddress + Aspose.Email.HtmlFormatOptions.RenderCalendarEvent
					oOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat
					oStream = New MemoryStream
					oMail.Save(oStream, oOptions)
					' Rewinds the stream so Aspose.Words reads the HTML from its first byte.
					oStream.Position = 0
					oLoadOptions = New Aspose.Words.LoadOptions
					oLoadOptions.LoadFormat = Aspose.Words.LoadFormat.Html
					oDocument = New Aspose.Words.Document(oStream, oLoadOptions)
					oNode = oDocument.First
					oResult.Action = "Save Email as pdf"
					Try
						oDocument.Save(sToFileName, Aspose.Words.SaveFormat.Pdf)
                    Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
                    Try
                        ' Reopening the saved PDF gives its actual page count; Aspose.Words'
                        ' PageCount is the fallback.
                        oOutputDoc = New Aspose.Pdf.Document(sToFileName)
                    Catch
                    End Try
                    If oOutputDoc Is Nothing Then
                        oResult.LastPage = oBriefInfo.LastPageNumber + oDocument.PageCount
                        oResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    Else
                        oResult.LastPage = oBriefInfo.LastPageNumber + oOutputDoc.Pages.Count
                        oResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    End If

				Catch ex As Exception
				Finally
                    If oOutputDoc IsNot Nothing Then
                        Try
                            oOutputDoc.Dispose()
                        Catch
                        End Try
                        Try
                            oOutputDoc = Nothing
                        Catch
                        End Try
                    End If
                    If oNode IsNot Nothing Then oNode = Nothing
					If oLoadOptions IsNot Nothing Then oLoadOptions = Nothing
					If oDocument IsNot Nothing Then oDocument = Nothing
					If oStream IsNot Nothing Then
						Try
							oStream.Close()
						Catch
						End Try
						Try
							oStream.Dispose()
						Catch
						End Try
						oStream = Nothing
					End If
					If oOptions IsNot Nothing Then oOptions = Nothing
					If oMail IsNot Nothing Then
						Try
							oMail.Dispose()
						Catch
						End Try
						oMail = Nothing
					End If
				End Try

			' Local HTML files are rendered by Aspose.Pdf.
			Case "html", "htm", "xhtml", "mhtml"

				oResult.Action = "Get HTML Load Options"
				GetPDFLicence()
				Dim oOptions As Aspose.Pdf.HtmlLoadOptions = Nothing
				Dim oDocument As Aspose.Pdf.Document = Nothing
				Try
					Try
						' The source path is passed to HtmlLoadOptions as its base path, so
						' relative links and images in the file resolve from there.
						oOptions = New Aspose.Pdf.HtmlLoadOptions(sFile)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Convert HTML to PDF
					Try
						oDocument = New Aspose.Pdf.Document(sFile, oOptions)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Save PDF Document
					Try
						oDocument.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					oResult.LastPage = oBriefInfo.LastPageNumber + oDocument.Pages.Count
					oResult.FirstPage = oBriefInfo.LastPageNumber + 1
				Catch
				Finally
					If oDocument IsNot Nothing Then
						Try
							oDocument.Dispose()
						Catch
						End Try
						oDocument = Nothing
					End If
					If oOptions IsNot Nothing Then
						oOptions = Nothing
					End If
				End Try

			' XPS files open directly in Aspose.Pdf with XPS load options.
			Case "xps", "oxps"

				oResult.Action = "Get XPS"
				GetPDFLicence()
				Dim oOptions As Aspose.Pdf.XpsLoadOptions = Nothing
				Dim oDocument As Aspose.Pdf.Document = Nothing
				Try
					Try
						oOptions = New Aspose.Pdf.XpsLoadOptions
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Convert XPS to PDF
					Try
						oDocument = New Aspose.Pdf.Document(sFile, oOptions)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					' Save PDF Document
					Try
						oDocument.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					oResult.LastPage = oBriefInfo.LastPageNumber + oDocument.Pages.Count
					oResult.FirstPage = oBriefInfo.LastPageNumber + 1
				Catch
				Finally
					If oDocument IsNot Nothing Then
						Try
							oDocument.Dispose()
						Catch
						End Try
						oDocument = Nothing
					End If
					If oOptions IsNot Nothing Then
						oOptions = Nothing
					End If
				End Try

			' A remote page is fetched over HTTP, read as a string and rendered by Aspose.Pdf from
			' a memory stream.
			Case "webpage"

				oResult.Action = "Get WebPage"
				GetPDFLicence()
				Dim oWebRequest As System.Net.HttpWebRequest = Nothing
				Dim oWebResponse As System.Net.HttpWebResponse = Nothing
				Dim oStream As MemoryStream = Nothing
				Dim oStreamReader As IO.StreamReader = Nothing
				Dim sContentString As String
				Dim oOptions As Aspose.Pdf.HtmlLoadOptions = Nothing
				Dim oPDF As Aspose.Pdf.Document = Nothing
				Try
					' Fetch the page from URL and save to a MemoryStream
					oWebRequest = System.Net.HttpWebRequest.Create(New System.Uri(sFile))
                    ' For HTTPS only, the request sends the default credentials of the current
                    ' user.
                    If sFile.ToLower.IndexOf("https://") = 0 Then
                        Try
                            oWebRequest.UseDefaultCredentials = True
                        Catch ex As Exception
                        End Try
                    End If
                    ' GetResponse throws for an unreachable host or an error status. The Catch
                    ' below swallows it, and CheckConvertedFile then reports the missing target.
                    oWebResponse = oWebRequest.GetResponse()

					' StreamReader decodes the body as UTF-8 unless a byte-order mark says
					' otherwise, and the text is then re-encoded as UTF-8 for Aspose.Pdf.
					oStreamReader = New System.IO.StreamReader(oWebResponse.GetResponseStream())
					sContentString = oStreamReader.ReadToEnd()
					If oStreamReader IsNot Nothing Then
						Try
							oStreamReader.Close()
						Catch
						End Try
						Try
							oStreamReader.Dispose()
						Catch
						End Try
						oStreamReader = Nothing
					End If
					Try
						oWebResponse.Close()
					Catch
					End Try
					Try
						oWebResponse.Dispose()
					Catch
					End Try
					oWebResponse = Nothing
					' Convert HTML (fetched from remote server) to PDF
					' Instantiate HTML load options
					oStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sContentString))
					oResult.Action = "Load into PDF"
					Try
						' The URL serves as the base path, so relative links in the page resolve
						' against the site.
						oOptions = New Aspose.Pdf.HtmlLoadOptions(sFile)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					Try
						oPDF = New Aspose.Pdf.Document(oStream, oOptions)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					Try
						oPDF.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
					Catch ex As Exception
						oResult.Data = ex.Message
						oResult.Response = ConverterResponse.unknownerror
						Return oResult
					End Try
					oResult.LastPage = oBriefInfo.LastPageNumber + oPDF.Pages.Count
					oResult.FirstPage = oBriefInfo.LastPageNumber + 1
				Catch ex As Exception
				Finally
					If oPDF IsNot Nothing Then
						Try
							oPDF.Dispose()
						Catch
						End Try
						oPDF = Nothing
					End If
					If oOptions IsNot Nothing Then
						oOptions = Nothing
					End If
					If oStream IsNot Nothing Then
						Try
							oStream.Close()
						Catch
						End Try
						Try
							oStream.Dispose()
						Catch
						End Try
						oStream = Nothing
					End If
					If oStreamReader IsNot Nothing Then
						Try
							oStreamReader.Close()
						Catch
						End Try
						Try
							oStreamReader.Dispose()
						Catch
						End Try
						oStreamReader = Nothing
					End If
					If oWebResponse IsNot Nothing Then
						Try
							oWebResponse.Close()
						Catch
						End Try
						Try
							oWebResponse.Dispose()
						Catch
						End Try
						oWebResponse = Nothing
					End If
					If oWebRequest IsNot Nothing Then
						oWebRequest = Nothing
					End If
				End Try

		End Select

		' Every branch that doesn't return early ends here, as does an extension that matched no
		' branch.
		Return CheckConvertedFile(oResult, sToFileName)

	End Function

	''' <summary>
	''' Final gate for every conversion: the target must exist on disk. On success, Action and Data
	''' are cleared and ConvertedFile is set; Response is left as it came in.
	''' </summary>
	Private Shared Function CheckConvertedFile(ByVal oResult As ConverterResult, ByVal sToFileName As String) As ConverterResult

		oResult.Action = "Check that target file exists after conversion"
		Dim bExists As Boolean = False
		Try
			bExists = System.IO.File.Exists(sToFileName)
		Catch ex As Exception
			oResult.Data = ex.Message
			oResult.Response = ConverterResponse.unknownerror
			Return oResult
		End Try

		If Not bExists Then
			' Covers branches whose exceptions were swallowed and extensions that matched no
			' branch, as well as a library call that returned without writing the file.
			oResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
			oResult.Response = ConverterResponse.unknownerror
			Return oResult
		End If

		'All worked fine
		oResult.Action = String.Empty
		oResult.Data = String.Empty
		oResult.ConvertedFile = sToFileName
		Return oResult

	End Function

	''' <summary>
	''' Validates the source, makes sure the target folder exists and turns the ByRef sToFileName
	''' into the full target path. The result has Response ok only when conversion may go ahead.
	''' Example: C:\in\Report.docx, folder C:\out and no name give C:\out\Report.pdf.
	''' </summary>
	Private Shared Function PrepareConverter(ByVal sFile As String, ByVal sToFolder As String, ByRef sToFileName As String, ByVal bOverWriteIfExists As Boolean, ByVal sTargetExtension As String) As ConverterResult

		Dim bSourceFileExists As Boolean = False
		Dim bTargetFolderExists As Boolean = False
		Dim bTargetFileExists As Boolean = False
		Dim oResult As New ConverterResult
        Dim sFileFolder As String = sFile.ToLower

        bSourceFileExists = False
		oResult.Action = "Check Source File Existence"
        Dim bIsWebPage As Boolean = False
		Try
            If sFile.IndexOf("http://") = 0 Or sFile.IndexOf("https://") = 0 Then
                bIsWebPage = True
                bSourceFileExists = True
            Else
                bSourceFileExists = System.IO.File.Exists(sFile)
            End If
		Catch ex As Exception
			' An exception from File.Exists is recorded in Data, but the result is still reported
			' as filenotfound.
			oResult.Data = ex.Message
		End Try
		'SOURCE
		If Not bSourceFileExists Then
			oResult.Response = ConverterResponse.filenotfound
			Return oResult
		End If

		'Target folder Exists
		bTargetFolderExists = False
		oResult.Action = "Check Target Folder Existence"
		Try
			bTargetFolderExists = System.IO.Directory.Exists(sToFolder)
		Catch ex As Exception
			oResult.Data = ex.Message
			oResult.Response = ConverterResponse.unknownerror
			Return oResult
		End Try

		If Not bTargetFolderExists Then
			Try
				oResult.Action = "Try to Create missing Target Folder"
				' A missing target folder, nested parents included, is created rather than treated
				' as an error.
				System.IO.Directory.CreateDirectory(sToFolder)
			Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
		End If

		'Target File
		oResult.Action = "Check Target Filename"
		If Not String.IsNullOrEmpty(sToFileName) Then
			Try
				' A caller-supplied name must be bare, because the target extension is appended
				' below: MyFile is accepted and MyFile.pdf is rejected.
				If Not String.IsNullOrEmpty(System.IO.Path.GetExtension(sToFileName)) Then
					oResult.Data = String.Empty
					oResult.Response = ConverterResponse.targetfilenamemustnothaveanextension
					Return oResult
				End If
			Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
		Else
			Try
                If bIsWebPage Then
                    sToFileName = sFile.Substring(sFile.LastIndexOf("/") + 1)
                    Try
                        sToFileName = System.IO.Path.GetFileNameWithoutExtension(sToFileName)
                    Catch
                    End Try
                Else
                    sToFileName = System.IO.Path.GetFileNameWithoutExtension(sFile)
                End If
            Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
		End If

		If Not bIsWebPage Then
			Dim extension As String = IO.Path.GetExtension(sFile)
			' A local source without an extension is refused here, before any existing target is
			' touched.
			If String.IsNullOrEmpty(extension) Then
				oResult.Data = "Source file has No extension"
				oResult.Response = ConverterResponse.filetypenotsupported
				Return oResult
			End If
		End If

		sToFileName = sToFileName & "." & sTargetExtension
		bTargetFileExists = False
		oResult.Action = "Build Target File Path"
		Try
			sToFileName = System.IO.Path.Combine(sToFolder, sToFileName)
		Catch ex As Exception
			oResult.Data = ex.Message
			oResult.Response = ConverterResponse.unknownerror
			Return oResult
		End Try

		oResult.Action = "Check Target File Existence"
		Try
			bTargetFileExists = System.IO.File.Exists(sToFileName)
		Catch ex As Exception
			oResult.Data = ex.Message
			oResult.Response = ConverterResponse.unknownerror
			Return oResult
		End Try
		' An existing target blocks conversion unless overwriting is allowed.
		If bTargetFileExists And Not bOverWriteIfExists Then
			oResult.Data = String.Empty
			oResult.Response = ConverterResponse.targetfilealreadyexists
			Return oResult
		End If

		If bTargetFileExists Then
			Try
				oResult.Action = "Set Target File Attributes to Normal before Deletion"
				' Attributes are reset first so that a read-only target can be deleted.
				System.IO.File.SetAttributes(sToFileName, IO.FileAttributes.Normal)
			Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
			Try
				oResult.Action = "Delete existing Target File"
				System.IO.File.Delete(sToFileName)
			Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
			Try
				bTargetFileExists = False
				' The re-check catches a delete that raised no error but left the file in place.
				bTargetFileExists = System.IO.File.Exists(sToFileName)
			Catch ex As Exception
				oResult.Data = ex.Message
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End Try
			If bTargetFileExists Then
				oResult.Data = "Target File still exists after attempted Deletion. No error was raised."
				oResult.Response = ConverterResponse.unknownerror
				Return oResult
			End If
		End If

		Return oResult

	End Function

#End Region

#Region "Methods - Shared - Public - Convert Office, PDF and Email Files to HTML or DOCX"

    ''' <summary>
    ''' Converts a Word Processing, Text, Spreadsheet, Presentation, PDF or Email File to HTML (for previewing)
    ''' </summary>
    ''' <returns>The result, with the HTML file in ConvertedFile</returns>
    Public Shared Function ConvertToHTML(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean) As ConverterResult
        Return ConvertToHTMLOrDocX(sFile, sToFolder, sToFileName, bOverWriteIfExists, True)
    End Function

    ''' <summary>
    ''' Converts a Word Processing, HTML or PDF File to DOCX
    ''' </summary>
    ''' <returns>The result, with the DOCX file in ConvertedFile</returns>
    Public Shared Function ConvertToDocX(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean) As ConverterResult
        Return ConvertToHTMLOrDocX(sFile, sToFolder, sToFileName, bOverWriteIfExists, False)
    End Function

    ''' <summary>
    ''' Shared body of ConvertToHTML and ConvertToDocX: PrepareConverter with an html or docx
    ''' target, one branch by source extension, then CheckConvertedFile. For a DOCX target,
    ''' spreadsheets, presentations and emails leave the Select at once, so no file is written and
    ''' the result ends as unknownerror. Any extension not listed ends the same way.
    ''' </summary>
    Private Shared Function ConvertToHTMLOrDocX(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean, ByVal bHTML As Boolean) As ConverterResult

        'Check target
        Dim sTarget As String = If(bHTML, "html", "docx")
        Dim oResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, sTarget)
        If oResult.Response <> Pose.ConverterResponse.ok Then Return oResult

        Dim sExtension As String = System.IO.Path.GetExtension(sFile)
        If Not String.IsNullOrEmpty(sExtension) Then sExtension = sExtension.Substring(1).ToLower

        'Spreadsheets, presentations and emails are only converted to HTML
        Select Case sExtension

            ' Aspose.Words handles these, including plain-text ini and log files and HTML sources.
            Case "doc", "docx", "rtf", "odt", "txt", "ini", "log", "htm", "html", "xhtml", "mhtml"
                oResult.Action = "Load Word Processing Document"
                GetWordsLicence()
                Try
                    Dim oWord As New Aspose.Words.Document(sFile)
                    oResult.Action = "Save Word Processing Document as " & sTarget
                    oWord.Save(sToFileName, If(bHTML, Aspose.Words.SaveFormat.Html, Aspose.Words.SaveFormat.Docx))
                Catch ex As Exception
                    oResult.Data = ex.Message
                    oResult.Response = ConverterResponse.unknownerror
                    Return oResult
                End Try

            Case "pdf"
                oResult.Action = "Load PDF"
                GetPDFLicence()
                Dim oPDF As Aspose.Pdf.Document = Nothing
                Try
                    oPDF = New Aspose.Pdf.Document(sFile)
                    oResult.Action = "Save PDF as " & sTarget
                    ' Uses Aspose.Pdf's own HTML or DOCX export; the Finally disposes the document
                    ' whether or not saving worked.
                    oPDF.Save(sToFileName, If(bHTML, Aspose.Pdf.SaveFormat.Html, Aspose.Pdf.SaveFormat.DocX))
                Catch ex As Exception
                    oResult.Data = ex.Message
                    oResult.Response = ConverterResponse.unknownerror
                    Return oResult
                Finally
                    If oPDF IsNot Nothing Then
                        Try
                            oPDF.Dispose()
                        Catch
                        End Try
                    End If
                End Try

            Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods", "csv", "tsv"
                If Not bHTML Then Exit Select
                oResult.Action = "Load Spreadsheet Document"
                GetCellsLicence()
                Dim oBook As Aspose.Cells.Workbook = Nothing
                Try
                    oBook = New Aspose.Cells.Workbook(sFile)
                    oResult.Action = "Save Spreadsheet Document as html"
                    ' Spreadsheets reach this point only for an HTML target; the workbook is
                    ' disposed in the Finally.
                    oBook.Save(sToFileName, Aspose.Cells.SaveFormat.Html)
                Catch ex As Exception
                    oResult.Data = ex.Message
                    oResult.Response = ConverterResponse.unknownerror
                    Return oResult
                Finally
                    If oBook IsNot Nothing Then
                        Try
                            oBook.Dispose()
                        Catch
                        End Try
                    End If
                End Try

            Case "ppt", "pptx", "pps", "ppsx", "odp"
                If Not bHTML Then Exit Select
                oResult.Action = "Load Presentation"
                GetSlidesLicence()
                Dim oPresentation As Aspose.Slides.Presentation = Nothing
                Try
                    oPresentation = New Aspose.Slides.Presentation(sFile)
                    oResult.Action = "Save Presentation as html"
                    ' Presentations likewise reach this point only for an HTML target, through
                    ' Aspose.Slides.
                    oPresentation.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Html)
                Catch ex As Exception
                    oResult.Data = ex.Message
                    oResult.Response = ConverterResponse.unknownerror
                    Return oResult
                Finally
                    If oPresentation IsNot Nothing Then
                        Try
                            oPresentation.Dispose()
                        Catch
                        End Try
                    End If
                End Try

            Case "msg", "eml"
                If Not bHTML Then Exit Select
                oResult.Action = "Instantiate Mail Reader"
                GetEmailLicence()
                Dim oMail As Aspose.Email.MailMessage = Nothing
                Dim oStream As FileStream = Nothing
                Try
                    oMail = Aspose.Email.MailMessage.Load(sFile)
                    Dim oOptions As New Aspose.Email.HtmlSaveOptions
                    oOptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.None + Aspose.Email.HtmlFormatOptions.WriteHeader + Aspose.Email.HtmlFormatOptions.WriteCompleteEmailAddress + Aspose.Email.HtmlFormatOptions.RenderCalendarEvent
                    oOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat
                    oResult.Action = "Save Email as html"
                    ' The email HTML is written through a FileStream that creates or truncates the
                    ' target and is closed in the Finally.
                    oStream = New FileStream(sToFileName, FileMode.Create, FileAccess.Write)
                    oMail.Save(oStream, oOptions)
                Catch ex As Exception
                    oResult.Data = ex.Message
                    oResult.Response = ConverterResponse.unknownerror
                    Return oResult
                Finally
                    If oStream IsNot Nothing Then
                        Try
                            oStream.Close()
                        Catch
                        End Try
                    End If
                    If oMail IsNot Nothing Then
                        Try
                            oMail.Dispose()
                        Catch
                        End Try
                    End If
                End Try

        End Select

        Return CheckConvertedFile(oResult, sToFileName)

    End Function

#End Region

#Region "Methods - Shared - Public - Footers"

	''' <summary>
	''' Replaces every footer token in sOriginal with its value and returns the result; any other
	''' text is left as it is. Short-name tokens are handled first, because they carry a number that
	''' the plain replacements can't match. Every token is bounded by % on both sides, so
	''' %TotalPage% can't match inside %TotalPages%, nor %SectionPage% inside %TotalSectionPages%.
	''' </summary>
	Private Shared Function InsertPageInfo(ByVal sOriginal As String, ByVal sDocumentName As String, ByVal nPageNumber As Integer, ByVal nSectionNumber As Integer, ByVal sSectionName As String, ByVal nTotalStartPage As Integer, ByVal nSectionStartPage As Integer, ByVal nTotalPages As Integer, ByVal nTotalSectionPages As Integer, nLastPage As Integer, nLastSectionPage As Integer) As String

		'Purpose : Replace all tokens with appropriate values
		'Updated : 20/02/2019 Use sOriginal as this allows us to tokenise documents names, section names and prefix/suffix information in one go!
		'Updated : 14/09/2022 Add in Last Page and Last Section Page Tokens

		'Replace ShortDocName with short version of Document Name
		'Replace ShortSectionName with short version of section Name
        'Get start and end positions of %ShortDocName tokens that have a maximum number
        If String.IsNullOrEmpty(sDocumentName) Then sDocumentName = String.Empty
        If String.IsNullOrEmpty(sSectionName) Then sSectionName = String.Empty
        Dim nStart As Integer = -1
        Dim nEnd As Integer = -1
        Dim nTokenLength As Integer = 50
        Dim sTokenLength As String = String.Empty
        Try
            ' Only the first %ShortDocName token's number is parsed; Replace then swaps every
            ' occurrence carrying that exact number.
            nStart = sOriginal.IndexOf("%ShortDocName")
        Catch
        End Try
		If nStart > -1 Then
			nEnd = sOriginal.IndexOf("%", nStart + 13)
			If nEnd > -1 Then
                ' 13 is the length of %ShortDocName, so the text between it and the next % is the
                ' maximum length: %ShortDocName10% gives 10.
                sTokenLength = sOriginal.Substring(nStart + 13, nEnd - nStart - 13)
                ' A non-numeric length leaves the token untouched in the output.
                If Integer.TryParse(sTokenLength, nTokenLength) Then
                    ' A longer name keeps its first N minus 3 characters plus an ellipsis, N
                    ' characters in all. With N 10, Quarterly Report becomes Quarter..., while a
                    ' name of 10 characters or fewer stays whole.
                    If sDocumentName.Length > nTokenLength Then
                        sDocumentName = sDocumentName.Substring(0, nTokenLength - 3) & "..."
                    End If
                    sOriginal = sOriginal.Replace("%ShortDocName" & sTokenLength & "%", sDocumentName)
                End If
            End If
		End If
		'And section name
        nStart = -1
        Try
            nStart = sOriginal.IndexOf("%ShortSectionName")
        Catch
        End Try
		If nStart > -1 Then
			nEnd = sOriginal.IndexOf("%", nStart + 17)
			If nEnd > -1 Then
                ' 17 is the length of %ShortSectionName; the section name is shortened by the same
                ' rule.
                sTokenLength = sOriginal.Substring(nStart + 17, nEnd - nStart - 17)
                If Integer.TryParse(sTokenLength, nTokenLength) Then
                    If sSectionName.Length > nTokenLength Then
                        sSectionName = sSectionName.Substring(0, nTokenLength - 3) & "..."
                    End If
                    sOriginal = sOriginal.Replace("%ShortSectionName" & sTokenLength & "%", sSectionName)
                End If
            End If
        End If

        'Build the String (Include Total Page number as we now have a global footer)
		sOriginal = sOriginal.Replace("%DocName%", sDocumentName)
		' Position in the whole brief: a document that starts on overall page 13 shows 14 on its
		' own page 2.
		sOriginal = sOriginal.Replace("%TotalPage%", (nTotalStartPage + nPageNumber - 1).ToString)
		sOriginal = sOriginal.Replace("%TotalPages%", nTotalPages.ToString)
		sOriginal = sOriginal.Replace("%SectionName%", sSectionName)
		sOriginal = sOriginal.Replace("%SectionNumber%", nSectionNumber.ToString)
		' Section 1 gives A, section 2 gives B and so on, taken from the character codes after 64.
		sOriginal = sOriginal.Replace("%SectionLetter%", Chr(64 + nSectionNumber))
		' Position within the section. With the section starting on page 10 and the document on
		' 13, its page 2 gives 13 - 10 + 2 = 5, which is overall page 14 counted from the
		' section's start.
		sOriginal = sOriginal.Replace("%SectionPage%", (nTotalStartPage - nSectionStartPage + nPageNumber).ToString)
		sOriginal = sOriginal.Replace("%TotalSectionPages%", nTotalSectionPages.ToString)
		sOriginal = sOriginal.Replace("%LastPage%", nLastPage.ToString)
		sOriginal = sOriginal.Replace("%LastSectionPage%", nLastSectionPage.ToString)
		Return sOriginal

	End Function

	''' <summary>
	''' Stamps left- and right-aligned footer text on every page of a PDF and saves it over the
	''' original; InsertPageInfo fills the tokens for each page. A missing file or a non-pdf
	''' extension does nothing, and an empty footer string means no footer on that side. Any failure
	''' before the final save is swallowed and leaves the file without footers.
	''' </summary>
	Public Shared Sub AddFooter(ByVal sPDF As String, ByVal sDocumentName As String, ByVal sPassword As String, ByVal sFont As String, ByVal sngFontSize As Single, ByVal bBold As Boolean, ByVal bHighContrast As Boolean, ByVal sLeftFooterOriginal As String, ByVal sRightFooterOriginal As String, ByVal nSectionNumber As Integer, ByVal sSectionName As String, ByVal nTotalStartPage As Integer, ByVal nSectionStartPage As Integer, ByVal nTotalPages As Integer, ByVal nTotalSectionPages As Integer, nLastPage As Integer, nLastSectionPage As Integer)

		'Purpose : Sets AddFooter with page numbering versioning etc
		'Updated : 03/01/2017 Improved handling on rotated pages and pages not of a standard size

        GetPDFLicence()
        If Not System.IO.File.Exists(sPDF) Then Exit Sub
        If System.IO.Path.GetExtension(sPDF).ToLower <> ".pdf" Then Exit Sub
        Dim oDoc As Aspose.Pdf.Document = Nothing
        Dim oPage As Aspose.Pdf.Page = Nothing
        Dim oFragment As Aspose.Pdf.Text.TextFragment = Nothing
        Dim oFont As Aspose.Pdf.Text.Font = Nothing
        Dim oBuilder As Aspose.Pdf.Text.TextBuilder = Nothing
        Dim nDocPages As Integer = 0
        Dim nPage As Integer = 0
        Try
            If String.IsNullOrEmpty(sPassword) Then
                oDoc = New Aspose.Pdf.Document(sPDF)
            Else
                ' A password opens a protected file; an empty one opens the file as it is.
                oDoc = New Aspose.Pdf.Document(sPDF, sPassword)
            End If
            nDocPages = oDoc.Pages.Count
            nPage = 0

            'Fix rotatation issues for landscape pages
            Dim bPageIssue As Boolean = False
            While nPage < nDocPages
                nPage += 1
                oPage = Nothing
                oPage = oDoc.Pages(nPage)
                ' Any rotated page sends the whole file through a DOCX round trip via
                ' Aspose.Words, rewriting the PDF before the footers are placed.
                If oPage.Rotate <> Aspose.Pdf.Rotation.None Then bPageIssue = True
            End While
            If bPageIssue Then
                ' The DOCX is written beside the PDF, with .docx appended to its full name.
                oDoc.Save(sPDF & ".docx", Aspose.Pdf.SaveFormat.DocX)
                Try
                    oDoc.Dispose()
                Catch ex As Exception
                End Try
                GetWordsLicence()
                Dim oWord As Aspose.Words.Document = Nothing
                Try
                    oWord = New Aspose.Words.Document(sPDF & ".docx")
                    oWord.Save(sPDF, Aspose.Words.SaveFormat.Pdf)
                    oDoc = New Aspose.Pdf.Document(sPDF)
                Catch
                End Try
                oWord = Nothing
            End If

            'Now carry on
            nDocPages = oDoc.Pages.Count
            nPage = 0
            While nPage < nDocPages
                nPage += 1
                oPage = Nothing
                oPage = oDoc.Pages(nPage)

                'Get Font and Font Size
                If String.IsNullOrEmpty(sFont) Then sFont = "Calibri"
                oFont = Nothing
                Try
                    oFont = Aspose.Pdf.Text.FontRepository.FindFont(sFont)
                Catch
                End Try
                If oFont Is Nothing Then
                    Try
                        oFont = Aspose.Pdf.Text.FontRepository.FindFont("Arial")
                    Catch
                    End Try
                End If
                If oFont Is Nothing Then
                    Try
                        oFont = Aspose.Pdf.Text.FontRepository.FindFont("Times New Roman")
                    Catch
                    End Try
                End If

                ' Scale factor for pages whose PageInfo is smaller than their actual rectangle;
                ' the ratio is inverted so the text grows to match. Example: PageInfo width 595 on
                ' a 1190-wide page gives 0.5, inverted to 2, so an 8-point footer is set at 16.
                ' When the height also differs, the height ratio is the one used.
                Dim dPageScaleFactor As Single = 1
                Try
                    If oPage.PageInfo.Width < oPage.GetPageRect(False).Width Then dPageScaleFactor = oPage.PageInfo.Width / oPage.GetPageRect(False).Width
                    If oPage.PageInfo.Height < oPage.GetPageRect(False).Height Then If oPage.PageInfo.Height / oPage.GetPageRect(False).Height <> 0 Then dPageScaleFactor = oPage.PageInfo.Height / oPage.GetPageRect(False).Height
                    If dPageScaleFactor > 0 Then dPageScaleFactor = 1 / dPageScaleFactor
                Catch ex As Exception
                End Try

                'Add Left Alignment Footer
                If Not String.IsNullOrEmpty(sLeftFooterOriginal) Then
                    Dim sFooter As String = InsertPageInfo(sLeftFooterOriginal, sDocumentName, nPage, nSectionNumber, sSectionName, nTotalStartPage, nSectionStartPage, nTotalPages, nTotalSectionPages, nLastPage, nLastSectionPage)
                    oFragment = New Aspose.Pdf.Text.TextFragment(sFooter)
                    If oFont IsNot Nothing Then
                        oFragment.TextState.Font = oFont
                        ' A size of 0 or less falls back to 8 before scaling.
                        If sngFontSize > 0 Then
                            '20210129
                            oFragment.TextState.FontSize = sngFontSize * dPageScaleFactor
                        Else
                            '20210129
                            oFragment.TextState.FontSize = 8 * dPageScaleFactor
                        End If
                        ' High contrast puts the text on yellow, otherwise on white; the text
                        ' itself is always black.
                        If bHighContrast Then  'Yellow background
                            oFragment.TextState.BackgroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Yellow)
                        Else
                            oFragment.TextState.BackgroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.White)
                        End If
                        oFragment.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Black)
                    End If
                    Dim oBox As New Aspose.Pdf.FloatingBox 'See example here: http://www.aspose.com/docs/display/pdfnet/Adding+Header+and+Footer
                    '20210129
                    oBox.Left = -oPage.PageInfo.Margin.Left
                    oBox.Width = oPage.GetPageRect(False).Width
                    ' Box height grows with text length: up to 50 characters get twice the font
                    ' size, up to 180 get three times, longer text four times. For example, a
                    ' 60-character footer at size 8 gets a box 24 high.
                    If sFooter.Length <= 50 Then
                        oBox.Height = 2.0 * oFragment.TextState.FontSize
                    ElseIf sFooter.Length <= 180 Then
                        oBox.Height = 3.0 * oFragment.TextState.FontSize
                    Else
                        oBox.Height = 4.0 * oFragment.TextState.FontSize
                    End If
                    oBox.BackgroundColor = Aspose.Pdf.Color.White
                    ' Padding is 20 on the sides and 2 above and below.
                    oBox.Padding = New Aspose.Pdf.MarginInfo(20, 2, 20, 2)
                    ' The box is added to the page before the text is put into it.
                    oPage.Paragraphs.Add(oBox)
                    oBox.Paragraphs.Add(oFragment)
                    ' Aligns the fragment just added, which is the box's last paragraph. Top is
                    ' then set to the page height less the top margin and the box height; 842, 72
                    ' and 16 give 754.
                    oBox.Paragraphs(oBox.Paragraphs.Count - 1).HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Left
                    '20210129
                    oBox.Top = oPage.GetPageRect(False).Height - oPage.PageInfo.Margin.Top - oBox.Height
                End If

                'Add Right Alignment Footer
                If Not String.IsNullOrEmpty(sRightFooterOriginal) Then
                    ' The right footer repeats the left footer's steps in its own full-width box
                    ' over the same band, aligned right, so one page can carry both.
                    Dim sFooter As String = InsertPageInfo(sRightFooterOriginal, sDocumentName, nPage, nSectionNumber, sSectionName, nTotalStartPage, nSectionStartPage, nTotalPages, nTotalSectionPages, nLastPage, nLastSectionPage)
                    oFragment = New Aspose.Pdf.Text.TextFragment(sFooter)
                    If oFont IsNot Nothing Then
                        oFragment.TextState.Font = oFont
                        If sngFontSize > 0 Then
                            '20210129
                            oFragment.TextState.FontSize = sngFontSize * dPageScaleFactor
                        Else
                            '20210129
                            oFragment.TextState.FontSize = 8 * dPageScaleFactor
                        End If
                        If bHighContrast Then  'Yellow background
                            oFragment.TextState.BackgroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Yellow)
                        Else
                            oFragment.TextState.BackgroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.White)
                        End If
                        oFragment.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Black)
                    End If
                    Dim oBox As New Aspose.Pdf.FloatingBox 'See example here: http://www.aspose.com/docs/display/pdfnet/Adding+Header+and+Footer
                    '20210129
                    oBox.Left = -oPage.PageInfo.Margin.Left
                    oBox.Width = oPage.GetPageRect(False).Width
                    If sFooter.Length <= 50 Then
                        oBox.Height = 2.0 * oFragment.TextState.FontSize
                    ElseIf sFooter.Length <= 180 Then
                        oBox.Height = 3.0 * oFragment.TextState.FontSize
                    Else
                        oBox.Height = 4.0 * oFragment.TextState.FontSize
                    End If
                    oBox.BackgroundColor = Aspose.Pdf.Color.White
                    oBox.Padding = New Aspose.Pdf.MarginInfo(20, 2, 20, 2)
                    oPage.Paragraphs.Add(oBox)
                    oBox.Paragraphs.Add(oFragment)
                    oBox.Paragraphs(oBox.Paragraphs.Count - 1).HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Right
                    '20210129
                    oBox.Top = oPage.GetPageRect(False).Height - oPage.PageInfo.Margin.Top - oBox.Height
                End If
            End While

            ' A single save, after every page has been stamped, overwrites the source file.
            oDoc.Save(sPDF)
        Catch ex As Exception
        Finally
            If oBuilder IsNot Nothing Then oBuilder = Nothing
            If oFont IsNot Nothing Then oFont = Nothing
            If oFragment IsNot Nothing Then oFragment = Nothing
            ' oPage still refers to the last page handled; it is disposed along with the document.
            If oPage IsNot Nothing Then
                Try
                    oPage.Dispose()
                Catch
                End Try
                oPage = Nothing
            End If
            If oDoc IsNot Nothing Then
                Try
                    oDoc.Dispose()
                Catch
                End Try
            End If
            oDoc = Nothing
        End Try

    End Sub

#End Region

#Region "Methods - Shared - Public - TOC"

    ''' <summary>
    ''' Creates a Table of Contents from a Brief Documents List
    ''' </summary>
    ''' <param name="oBriefDocuments">A List of Documents to Include in the TOC summary (Can include blank entries with document names to force section breaks - IMPORTANT see user guide)</param>
    ''' <param name="sName">The Document name to put at the top of the TOC</param>
    ''' <param name="sAuthor">The author to be put at the top of the TOC</param>
    ''' <param name="sDescription">The description to be put at the top of the TOC</param>
    ''' <returns>The Table of Contents as a PDF file</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateTOC(ByVal oBriefDocuments As List(Of BriefDocument), ByVal sFont As String, ByVal dFontSize As Double, ByVal bTitleBold As Boolean, ByVal bTableBold As Boolean, ByVal bLeftAlignPageNumbers As Boolean, ByVal bPageBySection As Boolean, ByVal bIncludeLastPage As Boolean, ByVal sName As String, ByVal sAuthor As String, ByVal sDescription As String, ByVal sTOCSectionHeader As String, ByVal sBespokePagination As String) As String

		'Purpose : Created a Table of Contents as a Word File, converted to PDF
		'Updated : 10/06/2020 Add ability to use sBespokepagination string
		'Updated : 26/03/2022 Add inconstency with First Page for Optional Table of Contents at the beginning of the brief
		'Updated : 14/09/2022 Add last page and last section page tokens

		'Always Run this Step
		GetWordsLicence()
		' The default heading shows the section's letter and name: section 2 named Evidence gives
		' SECTION B - Evidence.
		If String.IsNullOrEmpty(sTOCSectionHeader) Then sTOCSectionHeader = "SECTION %SectionLetter% - %SectionName%"

		'Check Temp Folder to ensure Not above size
		ClearAsposeTemp()

        ' The name is stamped to the second, so two TOCs created within the same second share a
        ' path and the later one overwrites the earlier.
        Dim sTempFile As String = System.IO.Path.Combine(AsposeTemp, "TOC" & Date.Now.ToString("yyyyMMddHHmmss") & ".pdf")
		Dim sHeader As String

		'Create TOC as Word Document
		Dim oLayout As Aspose.Words.Document = Nothing
		Dim oBuilder As Aspose.Words.DocumentBuilder = Nothing
		Dim oPP As Aspose.Words.PageSetup = Nothing
		Try
			oLayout = New Aspose.Words.Document()

			'Create builder for document
			oBuilder = New Aspose.Words.DocumentBuilder(oLayout)

			'Sets page layout information
			oPP = oBuilder.PageSetup
			' A4 with 36-point margins all round, since Aspose.Words measures page setup in
			' points.
			oPP.PaperSize = Aspose.Words.PaperSize.A4
			oPP.LeftMargin = 36
			oPP.RightMargin = 36
			oPP.TopMargin = 36
			oPP.BottomMargin = 36

			'Set font
			If String.IsNullOrEmpty(sFont) Then sFont = "Arial"
			oBuilder.Font.Name = sFont
			' A size of zero becomes 10; any other value is used as given.
			If dFontSize = 0 Then dFontSize = 10
			oBuilder.Font.Size = dFontSize
			If bTitleBold = True Then oBuilder.Font.Bold = True

			'Apply alignment to header text and write
			oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Center
			' Title block: the name, an Author line and the description on separate lines,
			' centred.
			sHeader = sName & vbLf & "Author: " & sAuthor & vbLf & sDescription
			oBuilder.Write(sHeader)

			oBuilder.InsertParagraph()

			'Insert the TOC
			Dim nDocs As Integer = oBriefDocuments.Count
			Dim nDoc As Integer = 0
			' nSection starts at -1, so the first entry with a section always opens a new table.
			Dim nSection As Integer = -1
			Dim nSectionDocuments As Integer = 0
			Dim nAdjustment As Integer = 0
			Dim nPrevious As Integer = 0

			While nDoc < nDocs
				Dim oBriefDocument As BriefDocument = Nothing
				oBriefDocument = oBriefDocuments(nDoc)

				' Entries with section 0 get no row, although their last page still updates
				' nPrevious below.
				If oBriefDocument.nSection <> 0 Then

					' A change of section closes the previous table and writes a heading, a column
					' header row and an empty row before the new section's first entry. A section
					' that reappears after another one starts a fresh table.
					If oBriefDocument.nSection <> nSection Then
						' nAdjustment takes the last page of the entry just before this section,
						' which is what section-relative page numbers subtract.
						nSectionDocuments = 0
						' End the table 
						nAdjustment = nPrevious
						' A table exists to end only once a positive section has been opened.
						If nSection > 0 Then oBuilder.EndTable()

						oBuilder.InsertParagraph()
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Center
						' Bold is left on here, so the column header row is bold too; entry rows
						' reset it from bTableBold.
						oBuilder.Font.Bold = True
						' Only the section number and name feed the heading; every page argument
						' is zero.
						oBuilder.Write(InsertPageInfo(sTOCSectionHeader, String.Empty, 0, oBriefDocument.nSection, oBriefDocument.sSection, 0, 0, 0, 0, 0, 0))
						oBuilder.InsertParagraph()

						' Start the table.
						oBuilder.StartTable()

						' Define column header
						Dim oColN As Aspose.Words.Tables.Cell = Nothing
						' The same four widths are used on every row, for number, description,
						' date and page.
						oColN = oBuilder.InsertCell()
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
						oColN.CellFormat.Width = 42.5
						oColN = Nothing
						oBuilder.Write("No.")

						Dim oColD As Aspose.Words.Tables.Cell = Nothing
						oColD = oBuilder.InsertCell()
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
						oColD.CellFormat.Width = 354.4
						oColD = Nothing
						oBuilder.Write("Description")

						Dim oColR As Aspose.Words.Tables.Cell = Nothing
						oColR = oBuilder.InsertCell()
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
						oColR.CellFormat.Width = 82.35
						oColR = Nothing
						oBuilder.Write("Date")

						Dim oColP As Aspose.Words.Tables.Cell = Nothing
						oColP = oBuilder.InsertCell()
						If bLeftAlignPageNumbers = True Then
							oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
						Else
							oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Right
						End If
						oColP.CellFormat.Width = 72.55
						oColP = Nothing
						oBuilder.Write("Page No")
						oBuilder.EndRow()

						'Fill Table for this first header page
						Dim oC1 As Aspose.Words.Tables.Cell = Nothing
						' An empty row follows the column headers, before the entries.
						oC1 = oBuilder.InsertCell()
						oC1.CellFormat.Width = 42.5
						oC1 = Nothing
						Dim oC2 As Aspose.Words.Tables.Cell = Nothing
						oC2 = oBuilder.InsertCell()
						oC2.CellFormat.Width = 354.4
						oC2 = Nothing

						Dim oC3 As Aspose.Words.Tables.Cell = Nothing
						oC3 = oBuilder.InsertCell()
						oC3.CellFormat.Width = 82.35
						oC3 = Nothing
						Dim oC4 As Aspose.Words.Tables.Cell = Nothing
						oC4 = oBuilder.InsertCell()
						oC4.CellFormat.Width = 72.55
						oC4 = Nothing
						oBuilder.EndRow()

						nSection = oBriefDocument.nSection

					End If

					'Insert the sub item
					nSectionDocuments += 1

					' Set wrap alignment to cells
					oBuilder.Font.Bold = bTableBold

					Dim oC5 As Aspose.Words.Tables.Cell = Nothing

					oC5 = oBuilder.InsertCell()
					oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
					oC5.CellFormat.Width = 42.5
					oC5 = Nothing
					' Numbering restarts at 1 in each section.
					oBuilder.Write(nSectionDocuments.ToString)
					Dim oC6 As Aspose.Words.Tables.Cell = Nothing
					oC6 = oBuilder.InsertCell()
					oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
					oC6.CellFormat.Width = 354.4
					oC6 = Nothing
					oBuilder.Write(oBriefDocument.sDocument)
					Dim oC7 As Aspose.Words.Tables.Cell = Nothing
					oC7 = oBuilder.InsertCell()
					oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
					oC7.CellFormat.Width = 82.35
					oC7 = Nothing
					' Dates print as day, short month and year, with month names from the current
					' culture.
					oBuilder.Write(oBriefDocument.dDocumentDate.ToString("dd MMM yyyy"))

					Dim oC8 As Aspose.Words.Tables.Cell = Nothing
					oC8 = oBuilder.InsertCell()
					If bLeftAlignPageNumbers = True Then
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
					Else
						oBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Right
					End If
					oC8.CellFormat.Width = 72.55
					oC8 = Nothing
					' Without bespoke pagination, the page cell shows overall or section-relative
					' numbers, with or without the last page. Example: with nAdjustment 20, an
					' entry on pages 23 to 30 shows 3 - 10 by section and 23 - 30 overall.
					If String.IsNullOrEmpty(sBespokePagination) Then
						If bPageBySection = True Then
							If bIncludeLastPage = False Then
								oBuilder.Write((oBriefDocument.nFirstPage - nAdjustment).ToString)
							Else
								oBuilder.Write((oBriefDocument.nFirstPage - nAdjustment).ToString & " - " & (oBriefDocument.nLastPage - nAdjustment).ToString)
							End If
						Else
							If bIncludeLastPage = False Then
								oBuilder.Write(oBriefDocument.nFirstPage.ToString)
							Else
								oBuilder.Write(oBriefDocument.nFirstPage.ToString & " - " & oBriefDocument.nLastPage.ToString)
							End If
						End If
					Else
						Dim sFooter As String = String.Empty
						' With bespoke pagination, %TotalPage% is the entry's first page and
						' %SectionPage% its first page within the section. With first page 23 and
						' nAdjustment 20 these are 1 + 23 - 1 = 23 and 1 - 21 + 23 = 3. %LastPage%
						' and %LastSectionPage% follow the same way, and the total-page tokens get
						' 0.
						sFooter = InsertPageInfo(sBespokePagination, String.Empty, oBriefDocument.nFirstPage, oBriefDocument.nSection, oBriefDocument.sSection, 1, nAdjustment + 1, 0, 0, oBriefDocument.nLastPage, oBriefDocument.nLastPage - nAdjustment)
						oBuilder.Write(sFooter)
					End If
					oBuilder.EndRow()

				End If

				' nPrevious is updated for every entry, section 0 included.
				nPrevious = oBriefDocument.nLastPage

				nDoc = nDoc + 1

			End While

			'P.S.: A break line must follow the table, Does not work otherwise
			' End the table properly
			If nSection > 0 Then oBuilder.EndTable()

			'Save the document as PDF
            oLayout.Save(sTempFile, Aspose.Words.SaveFormat.Pdf)
        Catch ex As Exception
            ' Any failure gives an empty string, which ProduceBrief64 treats as no TOC.
            Return String.Empty
        Finally
			If oPP IsNot Nothing Then oPP = Nothing
			If oBuilder IsNot Nothing Then oBuilder = Nothing
			If oLayout IsNot Nothing Then oLayout = Nothing
		End Try

        'Return the temp file
        Return sTempFile

	End Function

#End Region

#Region "Methods - Shared - Public - Brief"

    ''' <summary>
    ''' Given a Brief Documents List, creates a single brief document from all of them
    ''' </summary>
    ''' <param name="oBriefDocuments">A List of Documents to be included in the Brief</param>
    ''' <param name="sTOC">The path to the Table of Contents PDF file</param>
    ''' <returns>The path of the brief file created (without extension)</returns>
    ''' <remarks></remarks>
    Public Shared Function ProduceBrief(ByVal oBriefDocuments As List(Of BriefDocument), ByVal sTOC As String, ByVal sToFolder As String, ByVal bWord As Boolean, ByVal bPDF As Boolean) As String

        'Purpose : Returns a Single PDF Document containing all the contents of the Brief
        'Updated : 14/09/2022 Add blank section headers

        'Brief Document to PDF
        GetPDFLicence()
        Dim oPDF As Aspose.Pdf.Document = Nothing
        ' Every source document stays open in this list until the merged document has been saved,
        ' since the merged pages were added from them; the Finally disposes them.
        Dim oTDocs As New List(Of Aspose.Pdf.Document)
        ' The base name is stamped to the second and has no extension; .pdf and .docx are added
        ' when saving.
        Dim sTempFile As String = "Brief" & Date.Now.ToString("yyyyMMddHHmmss")

        Try
            oPDF = New Aspose.Pdf.Document

            Dim nDocs As Integer = oBriefDocuments.Count
            Dim nDoc As Integer = 0
            ' Starts at -1, so the first entry always counts as a change of section.
            Dim nSectionNumber As Integer = -1
            While nDoc < nDocs
                Dim oBriefDocument As BriefDocument = Nothing
                Dim oPDFTemp As Aspose.Pdf.Document = Nothing
                Try
                    oBriefDocument = oBriefDocuments(nDoc)
                    'Deal with blank section headers - If no documents then member will be blank but section name will be carried over!
                    If oBriefDocument.nSection <> nSectionNumber Then
                        ' The TOC is inserted whenever the section number moves from zero or below
                        ' to a positive value. With sections in rising order that happens once,
                        ' just before the first positive section's first document. An empty or
                        ' missing sTOC path adds nothing.
                        If nSectionNumber <= 0 And oBriefDocument.nSection > 0 Then
                            'Add the TOC at the beginning of the first section if a TOC is required
                            Try
                                If System.IO.File.Exists(sTOC) Then
                                    oPDFTemp = New Aspose.Pdf.Document(sTOC)
                                    oTDocs.Add(oPDFTemp)
                                    oPDF.Pages.Add(oPDFTemp.Pages)
                                End If
                            Catch
                            Finally
                                oPDFTemp = Nothing
                            End Try
                        End If
                        nSectionNumber = oBriefDocument.nSection
                    End If

                    'Add the documents
                    Try
                        ' A missing file is skipped without any mark in the brief, and an
                        ' unreadable one is skipped by the empty Catch.
                        If System.IO.File.Exists(oBriefDocument.sPath) Then
                            oPDFTemp = New Aspose.Pdf.Document(oBriefDocument.sPath)
                            oTDocs.Add(oPDFTemp)
                            oPDF.Pages.Add(oPDFTemp.Pages)
                        End If
                    Catch
                    Finally
                        oPDFTemp = Nothing
                    End Try

                Catch
                Finally
                End Try
                nDoc = nDoc + 1
            End While

            'Delete any older temporary files
            Dim sFile As String
            ' Clears files over a day old from the temp folder before the new brief is written
            ' there.
            ClearAsposeTemp()

            'Save in reqd format(s)
            sFile = System.IO.Path.Combine(AsposeTemp, sTempFile)
            If bPDF = True Then
                ' The PDF is saved to temp first, then moved to sToFolder as Brief.pdf, replacing
                ' any existing one; without a folder it stays in temp.
                oPDF.Save(sFile & ".pdf", Aspose.Pdf.SaveFormat.Pdf)
                If Not String.IsNullOrEmpty(sToFolder) Then
                    If System.IO.File.Exists(System.IO.Path.Combine(sToFolder, "Brief.pdf")) Then System.IO.File.Delete(System.IO.Path.Combine(sToFolder, "Brief.pdf"))
                    System.IO.File.Move(sFile & ".pdf", System.IO.Path.Combine(sToFolder, "Brief.pdf"))
                End If
            End If
            If bWord = True Then
                ' The DOCX is exported from the merged PDF and placed the same way, as Brief.docx.
                oPDF.Save(sFile & ".docx", Aspose.Pdf.SaveFormat.DocX)
                If Not String.IsNullOrEmpty(sToFolder) Then
                    If System.IO.File.Exists(System.IO.Path.Combine(sToFolder, "Brief.docx")) Then System.IO.File.Delete(System.IO.Path.Combine(sToFolder, "Brief.docx"))
                    System.IO.File.Move(sFile & ".docx", System.IO.Path.Combine(sToFolder, "Brief.docx"))
                End If
            End If

        Catch
        Finally
            For Each oTDoc As Aspose.Pdf.Document In oTDocs
                Try
                    oTDoc.Dispose()
                Catch
                End Try
            Next
            oTDocs = Nothing
            If oPDF IsNot Nothing Then
                Try
                    oPDF.Dispose()
                Catch
                End Try
            End If
            oPDF = Nothing
        End Try

        'Return the filename created
        If Not String.IsNullOrEmpty(sToFolder) Then
            ' The returned path has no extension: sToFolder\Brief, or the temp base name. It is
            ' returned even when saving failed or neither format was requested.
            Return System.IO.Path.Combine(sToFolder, "Brief")
        Else
            Return System.IO.Path.Combine(AsposeTemp, sTempFile)
        End If

    End Function

    ''' <summary>
    ''' Produces a brief out of process (KHBrief64): reads BriefRequest.xml from the temp folder, counts the pages
    ''' of each document, adds the footers to copies of them, creates the TOC and produces the brief with ProduceBrief,
    ''' reporting each stage in BriefProgress.xml in the temp folder
    ''' </summary>
    ''' <remarks>
    ''' Request: &lt;BriefRequest folder word pdf toc name author description tocfont tocfontsize toctitlebold toctablebold
    ''' tocleftalign tocpagebysection toclastpage tocsectionheader tocpagination footer footerfont footerfontsize footerbold
    ''' footerhighcontrast leftfooter rightfooter&gt; with one &lt;Document section sectionname name date path/&gt; per entry;
    ''' consecutive page images (.png) from one folder in one section are the pages of one entry
    ''' </remarks>
    Public Shared Sub ProduceBrief64()

        'Start afresh: no progress from an earlier brief, no old temporary files
        Dim sProgress As String = System.IO.Path.Combine(AsposeTemp, "BriefProgress.xml")
        ' Any earlier progress file is removed first, so a reader sees no stage until this run
        ' writes one; if it can't be deleted, the run stops.
        Try
            If System.IO.File.Exists(sProgress) Then System.IO.File.Delete(sProgress)
        Catch
            Exit Sub
        End Try
        ClearAsposeTemp()

        'Read the request
        Dim oRequest As System.Xml.XmlElement = Nothing
        Try
            Dim sRequest As String = System.IO.Path.Combine(AsposeTemp, "BriefRequest.xml")
            If Not System.IO.File.Exists(sRequest) Then Exit Sub
            Dim oDoc As New System.Xml.XmlDocument
            ' With no resolver, DTDs and external entities referenced by the request are not
            ' fetched.
            oDoc.XmlResolver = Nothing
            oDoc.Load(sRequest)
            ' The root must be a BriefRequest element; any other root ends the run silently,
            ' before a progress file exists.
            oRequest = CType(oDoc.SelectSingleNode("BriefRequest"), System.Xml.XmlElement)
        Catch
            Exit Sub
        End Try
        If oRequest Is Nothing Then Exit Sub

        Dim oBriefDocuments As New List(Of BriefDocument)
        Dim oPageImages As New Dictionary(Of BriefDocument, List(Of String))
        Try
            For Each oEntry As System.Xml.XmlElement In oRequest.SelectNodes("Document")
                'A classic document comes as its page images, one entry each from its mirror folder: they are the pages of one document
                Dim oPrevious As BriefDocument = oBriefDocuments.LastOrDefault
                If oPrevious IsNot Nothing AndAlso oPageImages.ContainsKey(oPrevious) AndAlso oPrevious.nSection = CInt(BriefRequestNumber(oEntry, "section", 0)) AndAlso System.IO.Path.GetDirectoryName(oPrevious.sPath) = System.IO.Path.GetDirectoryName(oEntry.GetAttribute("path")) Then
                    oPageImages(oPrevious).Add(oEntry.GetAttribute("path"))
                    Continue For
                End If
                Dim oBriefDocument As New BriefDocument
                ' CInt rounds a fractional section number to the nearest whole number, with halves
                ' going to even: 2.5 gives 2.
                oBriefDocument.nSection = CInt(BriefRequestNumber(oEntry, "section", 0))
                oBriefDocument.sSection = oEntry.GetAttribute("sectionname")
                oBriefDocument.sDocument = oEntry.GetAttribute("name")
                ' Dates are read as XML dates in local time. A malformed date throws and abandons
                ' the whole request before any progress is written.
                If Not String.IsNullOrEmpty(oEntry.GetAttribute("date")) Then oBriefDocument.dDocumentDate = System.Xml.XmlConvert.ToDateTime(oEntry.GetAttribute("date"), System.Xml.XmlDateTimeSerializationMode.Local)
                oBriefDocument.sPath = oEntry.GetAttribute("path")
                ' Only the entry that opens an image group goes into the list; its later images
                ' are kept in oPageImages.
                If System.IO.Path.GetExtension(oBriefDocument.sPath).ToLower = ".png" Then oPageImages.Add(oBriefDocument, New List(Of String) From {oBriefDocument.sPath})
                oBriefDocuments.Add(oBriefDocument)
            Next
        Catch
            Exit Sub
        End Try

        SetBriefProgress(sProgress, "Counting Pages", 0, 0)
        GetPDFLicence()
        Dim sTempFile As String = "BriefDocument" & Date.Now.ToString("yyyyMMddHHmmss")
        Dim oCopies As New List(Of String)

        'A classic document's page images, each made a PDF page, become the one PDF that holds it
        For Each oPageDocument As KeyValuePair(Of BriefDocument, List(Of String)) In oPageImages
            Dim oPages As New List(Of BriefDocument)
            For Each sImage As String In oPageDocument.Value
                ' Each image becomes a one-page PDF in the temp folder, named by its position
                ' among the copies. An image that fails is skipped, so the document ends up with
                ' fewer pages.
                Dim oResult As ConverterResult = ConvertToPDF(sImage, AsposeTemp, sTempFile & "_Page" & (oCopies.Count + 1).ToString, True)
                If oResult.Response <> ConverterResponse.ok Then Continue For
                oCopies.Add(oResult.ConvertedFile)
                oPages.Add(New BriefDocument With {.sPath = oResult.ConvertedFile})
            Next
            ' Example: after three page PDFs the copies count is 3, so the assembled file is named
            ' with _Pages4.
            Dim sDocument As String = System.IO.Path.Combine(AsposeTemp, sTempFile & "_Pages" & (oCopies.Count + 1).ToString & ".pdf")
            Try
                ' ProduceBrief, with no TOC, no folder and PDF only, merges the page PDFs into a
                ' temp file and returns its path without extension. That file is moved to the new
                ' name and the entry's path switched to it; on failure the entry keeps its first
                ' image path.
                System.IO.File.Move(ProduceBrief(oPages, String.Empty, String.Empty, False, True) & ".pdf", sDocument)
                oCopies.Add(sDocument)
                oPageDocument.Key.sPath = sDocument
            Catch
            End Try
        Next

        'Count the pages: each document follows on from the one before
        Dim nTotalPages As Integer = 0
        For Each oBriefDocument As BriefDocument In oBriefDocuments
            Dim nPages As Integer = 0
            Dim oPDF As Aspose.Pdf.Document = Nothing
            Try
                If System.IO.File.Exists(oBriefDocument.sPath) Then
                    oPDF = New Aspose.Pdf.Document(oBriefDocument.sPath)
                    nPages = oPDF.Pages.Count
                End If
            Catch
            Finally
                If oPDF IsNot Nothing Then
                    Try
                        oPDF.Dispose()
                    Catch
                    End Try
                End If
            End Try
            ' Pages run on across the brief: a 5-page document after 10 pages gets 11 to 15. A
            ' missing or unreadable file counts as 0 pages, so its first page is one past its
            ' last, for example 11 and 10.
            oBriefDocument.nFirstPage = nTotalPages + 1
            nTotalPages += nPages
            oBriefDocument.nLastPage = nTotalPages
        Next

        'Add the footers to copies, so the documents themselves stay as they are
        If BriefRequestFlag(oRequest, "footer", True) Then
            Dim nDoc As Integer = 0
            For Each oBriefDocument As BriefDocument In oBriefDocuments
                nDoc += 1
                SetBriefProgress(sProgress, "Adding Footer", nDoc, oBriefDocuments.Count)
                If Not System.IO.File.Exists(oBriefDocument.sPath) Then Continue For
                Dim nSectionStartPage As Integer = oBriefDocument.nFirstPage
                Dim nSectionEndPage As Integer = oBriefDocument.nLastPage
                ' A section spans from the lowest first page to the highest last page among its
                ' documents; documents on 11-15 and 16-20 give a section from 11 to 20.
                For Each oOther As BriefDocument In oBriefDocuments
                    If oOther.nSection = oBriefDocument.nSection Then
                        nSectionStartPage = Math.Min(nSectionStartPage, oOther.nFirstPage)
                        nSectionEndPage = Math.Max(nSectionEndPage, oOther.nLastPage)
                    End If
                Next
                Dim sCopy As String = System.IO.Path.Combine(AsposeTemp, sTempFile & "_" & nDoc.ToString & ".pdf")
                Try
                    ' A copy overwrites any leftover file of the same name, and the original
                    ' documents are never changed.
                    System.IO.File.Copy(oBriefDocument.sPath, sCopy, True)
                    oCopies.Add(sCopy)
                    ' Worked for the second of those documents: overall start 16, section start
                    ' 11, total section pages 20 - 11 + 1 = 10, last page 20 and last section page
                    ' 20 - 11 + 1 = 10. A font size of 0 leaves AddFooter's default of 8.
                    AddFooter(sCopy, oBriefDocument.sDocument, String.Empty, oRequest.GetAttribute("footerfont"), BriefRequestNumber(oRequest, "footerfontsize", 0), BriefRequestFlag(oRequest, "footerbold", False), BriefRequestFlag(oRequest, "footerhighcontrast", False), oRequest.GetAttribute("leftfooter"), oRequest.GetAttribute("rightfooter"), oBriefDocument.nSection, oBriefDocument.sSection, oBriefDocument.nFirstPage, nSectionStartPage, nTotalPages, nSectionEndPage - nSectionStartPage + 1, oBriefDocument.nLastPage, oBriefDocument.nLastPage - nSectionStartPage + 1)
                    ' The entry now points at the stamped copy, so the TOC and the brief both use
                    ' it.
                    oBriefDocument.sPath = sCopy
                Catch
                End Try
            Next
        End If

        'Table of Contents
        Dim sTOC As String = String.Empty
        ' A TOC is made by default; its title is bold by default and the other options are off.
        If BriefRequestFlag(oRequest, "toc", True) Then
            SetBriefProgress(sProgress, "Creating Table of Contents", 0, 0)
            sTOC = CreateTOC(oBriefDocuments, oRequest.GetAttribute("tocfont"), BriefRequestNumber(oRequest, "tocfontsize", 0), BriefRequestFlag(oRequest, "toctitlebold", True), BriefRequestFlag(oRequest, "toctablebold", False), BriefRequestFlag(oRequest, "tocleftalign", False), BriefRequestFlag(oRequest, "tocpagebysection", False), BriefRequestFlag(oRequest, "toclastpage", False), oRequest.GetAttribute("name"), oRequest.GetAttribute("author"), oRequest.GetAttribute("description"), oRequest.GetAttribute("tocsectionheader"), oRequest.GetAttribute("tocpagination"))
            ' The TOC file is deleted with the other copies at the end.
            If Not String.IsNullOrEmpty(sTOC) Then oCopies.Add(sTOC)
        End If

        'The Brief
        SetBriefProgress(sProgress, "Producing Brief", 0, 0)
        ' The brief goes to the requested folder, as PDF by default and as DOCX only when asked
        ' for.
        ProduceBrief(oBriefDocuments, sTOC, oRequest.GetAttribute("folder"), BriefRequestFlag(oRequest, "word", False), BriefRequestFlag(oRequest, "pdf", True))

        ' Removes every temporary file this run recorded: page PDFs, assembled image documents,
        ' stamped copies and the TOC.
        For Each sCopy As String In oCopies
            Try
                System.IO.File.Delete(sCopy)
            Catch
            End Try
        Next
        ' Complete is written even if ProduceBrief swallowed a failure.
        SetBriefProgress(sProgress, "Complete", 0, 0)

    End Sub

    ''' <summary>
    ''' A missing attribute gives the default. Values follow XML boolean rules (true, false, 1 or
    ''' 0), and anything else also falls back to the default.
    ''' </summary>
    Private Shared Function BriefRequestFlag(ByVal oElement As System.Xml.XmlElement, ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        If Not oElement.HasAttribute(sName) Then Return bDefault
        Try
            Return System.Xml.XmlConvert.ToBoolean(oElement.GetAttribute(sName))
        Catch
            Return bDefault
        End Try
    End Function

    Private Shared Function BriefRequestNumber(ByVal oElement As System.Xml.XmlElement, ByVal sName As String, ByVal dDefault As Double) As Double
        Dim dValue As Double
        ' Parses with the invariant culture, so 10.5 means ten and a half on every machine. A
        ' missing attribute reads as an empty string and gives the default.
        If Double.TryParse(oElement.GetAttribute(sName), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return dDefault
    End Function

    ''' <summary>
    ''' Writes &lt;Progress stage doc docs/&gt; (doc and docs only while documents are counted through)
    ''' </summary>
    Private Shared Sub SetBriefProgress(ByVal sProgress As String, ByVal sStage As String, ByVal nDoc As Integer, ByVal nDocs As Integer)
        ' Rewrites the whole file on each call, so it holds only the latest stage. The doc and
        ' docs attributes appear only when nDocs is above 0, for example stage Adding Footer with
        ' doc 3 and docs 7. Errors are ignored, so progress reporting never stops the brief.
        Try
            Dim oDoc As New System.Xml.XmlDocument
            Dim oElement As System.Xml.XmlElement = oDoc.CreateElement("Progress")
            oDoc.AppendChild(oElement)
            oElement.SetAttribute("stage", sStage)
            If nDocs > 0 Then
                oElement.SetAttribute("doc", nDoc.ToString)
                oElement.SetAttribute("docs", nDocs.ToString)
            End If
            oDoc.Save(sProgress)
        Catch
        End Try
    End Sub

#End Region

End Class
