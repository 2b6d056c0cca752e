''' <summary>
''' Converts one PDF to a Word document by exchanging XML files in a private temp folder. Main
''' deletes any old PTWResponse.xml and reads the pdffile attribute of the PTWRequest root in
''' PTWRequest.xml. It saves the PDF as a .docx with the same base name in that folder, then reopens
''' and resaves it through the Words library, and ends by writing PTWResponse.xml with the outcome.
''' The folder path and both library licences are cached in shared fields, and both licences load
''' the same XML, built once by GetAsposeLicence.
''' </summary>
Friend Class Application
	Inherits System.Windows.Application


#Region "Aspose"
	''' <summary>
	''' Holds the licence XML built by GetAsposeLicence; it is filled on the first call and returned
	''' as is afterwards.
	''' </summary>
	Private Shared msAsposeLicense As String = String.Empty
	''' <summary>
	''' Set on the first GetPDFLicence call; once it is non-Nothing, later calls skip licensing
	''' entirely.
	''' </summary>
	Private Shared moAsposePDFLicence As Aspose.Pdf.License = Nothing
	''' <summary>
	''' Set on the first GetWordsLicence call, with the same skip-once rule as the PDF licence.
	''' </summary>
	Private Shared moAsposeWordsLicence As Aspose.Words.License = Nothing
	''' <summary>
	''' Cache behind the AsposeTemp property.
	''' </summary>
	Private Shared msAsposeTemp As String = String.Empty
#End Region

	<STAThread()>
	Public Shared Sub Main()
		Dim lsResponse As String = String.Empty
		Dim lsRequestedFile As String = String.Empty
		Dim lsDataFile As String = String.Empty
		Dim lsError As String = String.Empty

		Try
			' Any earlier response is deleted first so a stale result is not left behind; if the
			' folder cannot be resolved or the file cannot be removed, Main returns without
			' writing a response.
			lsResponse = System.IO.Path.Combine(AsposeTemp, "PTWResponse.xml")
		Catch
			Return
		End Try
		Try
			If System.IO.File.Exists(lsResponse) Then
				System.IO.File.Delete(lsResponse)
			End If
		Catch ex As Exception
			Return
		End Try

		Dim loResponse As System.Xml.XmlDocument
		Dim loResponseElement As System.Xml.XmlElement
		Dim loResponseAttribute As System.Xml.XmlAttribute
		Try
			' lsResponse now holds the request path; without this file, a readable PTWRequest root
			' or its pdffile attribute, Main exits and no response is written.
			lsResponse = System.IO.Path.Combine(AsposeTemp, "PTWRequest.xml")
		Catch
			Return
		End Try
		Try
			If Not System.IO.File.Exists(lsResponse) Then Return
		Catch
			Return
		End Try

		loResponse = Nothing
		Try
			loResponse = New System.Xml.XmlDocument
		Catch
			Return
		End Try
		Try
			loResponse.Load(lsResponse)
		Catch ex As Exception
			Return
		End Try
		loResponseElement = Nothing
		Try
			loResponseElement = CType(loResponse.SelectSingleNode("PTWRequest"), Xml.XmlElement)
		Catch
			Return
		End Try
		If loResponseElement Is Nothing Then Return
		loResponseAttribute = Nothing
		Try
			loResponseAttribute = CType(loResponseElement.Attributes.GetNamedItem("pdffile"), Xml.XmlAttribute)
		Catch ex As Exception
			Return
		End Try
		If loResponseAttribute Is Nothing Then Return
		Try
			'------------------------------ Get the file details ------------------------------

			lsRequestedFile = loResponseAttribute.Value
			' The output reuses the PDF's base name in the temp folder, e.g. C:\in\report.pdf
			' becomes LanneVanTemp\report.docx under the temp path; an existing file of that name
			' is removed so that its presence later means this run produced it.
			lsDataFile = System.IO.Path.Combine(AsposeTemp, System.IO.Path.GetFileNameWithoutExtension(lsRequestedFile) & ".docx")
			If System.IO.File.Exists(lsDataFile) Then
				System.IO.File.Delete(lsDataFile)
			End If

		Catch ex As Exception
			' Errors here are recorded rather than ending Main, so a response is still written.
			lsError = ex.Message
		End Try

		Dim lsWordVersion As String = String.Empty

		Dim loPDF As Aspose.Pdf.Document = Nothing

		Try
			'------------------------------ Load the PDF file -------------------------------------
			GetPDFLicence()
			' A failure while loading or saving leaves lsError set; the Finally disposes the PDF
			' whether or not the save succeeded.
			loPDF = New Aspose.Pdf.Document(lsRequestedFile)
			loPDF.Save(lsDataFile, Aspose.Pdf.SaveFormat.DocX)

		Catch ex As Exception
			lsError = ex.Message
		Finally
			If loPDF IsNot Nothing Then
				Try
					loPDF.Dispose()
				Catch
				End Try
				loPDF = Nothing
			End If
		End Try


		' Post-processing runs only when the conversion left a file, and it overwrites that file
		' in place; its failures are ignored, which keeps the unprocessed .docx and still allows
		' an "ok" response.
		If System.IO.File.Exists(lsDataFile) = True Then
			Dim loWord As Aspose.Words.Document = Nothing

			Try
				GetWordsLicence()
				loWord = New Aspose.Words.Document(lsDataFile)
				loWord.CompatibilityOptions.OptimizeFor(Aspose.Words.Settings.MsWordVersion.Word2016)
				Dim loSave As New Aspose.Words.Saving.OoxmlSaveOptions()
				loSave.Compliance = Aspose.Words.Saving.OoxmlCompliance.Iso29500_2008_Transitional
				loWord.Save(lsDataFile, loSave)
			Catch
			Finally
				If loWord IsNot Nothing Then
					loWord = Nothing
				End If
			End Try
		End If


		'------------------------------ Return the result -------------------------------------
		Try
			lsResponse = System.IO.Path.Combine(AsposeTemp, "PTWResponse.xml")
		Catch
			Return
		End Try

		' The response is built fresh: a Response root with file (the requested path), response
		' ("ok" or "conversionfailed") and data (the .docx path on success, the error message
		' otherwise).
		loResponse = New System.Xml.XmlDocument

		loResponseElement = loResponse.CreateElement("Response")
		loResponse.AppendChild(loResponseElement)

		loResponseAttribute = loResponse.CreateAttribute("file")
		loResponseAttribute.Value = lsRequestedFile
		loResponseElement.Attributes.SetNamedItem(loResponseAttribute)

		loResponseAttribute = loResponse.CreateAttribute("response")
		Try
			' Success needs both no recorded error and an existing output file, so a run that
			' wrote the file but recorded an error is reported as failed.
			If String.IsNullOrEmpty(lsError) AndAlso System.IO.File.Exists(lsDataFile) = True Then
				loResponseAttribute.Value = "ok"
				loResponseElement.Attributes.SetNamedItem(loResponseAttribute)
				loResponseAttribute = loResponse.CreateAttribute("data")
				loResponseAttribute.Value = lsDataFile
			Else
				loResponseAttribute.Value = "conversionfailed"
				loResponseElement.Attributes.SetNamedItem(loResponseAttribute)
				loResponseAttribute = loResponse.CreateAttribute("data")
				loResponseAttribute.Value = lsError
			End If
		Catch ex As Exception
			loResponseAttribute.Value = "conversionfailed"
		Finally
			' Attaches whichever attribute object is current: normally data; if the Try threw, the
			' attribute whose value the Catch just changed.
			loResponseElement.Attributes.SetNamedItem(loResponseAttribute)
		End Try


		loResponse.Save(lsResponse)

	End Sub

#Region "Aspose"

	''' <summary>
	''' Resolves once to a LanneVanTemp subfolder of the system temp path, creating it when missing,
	''' and caches the result; if the subfolder still does not exist, the bare temp path is kept.
	''' </summary>
	Private Shared ReadOnly Property AsposeTemp
		Get
			If String.IsNullOrEmpty(msAsposeTemp) Then
				Try
					msAsposeTemp = System.IO.Path.GetTempPath
				Catch
				End Try
				If System.IO.Directory.Exists(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) = False Then
					System.IO.Directory.CreateDirectory(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp"))
				End If
				If System.IO.Directory.Exists(System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) Then
					msAsposeTemp = System.IO.Path.Combine(msAsposeTemp, "LanneVanTemp")
				End If
			End If
			Return msAsposeTemp
		End Get
	End Property


	''' <summary>
	''' Builds the licence XML from strings passed through Encryption.Decrypt and caches its
	''' OuterXml, so the work happens once per process. The layout is a root element holding a data
	''' element; the data element holds the value elements and a signature element, and one last
	''' element sits directly under the root.
	''' </summary>
	Friend Shared Function GetAsposeLicence() As String
		If String.IsNullOrEmpty(msAsposeLicense) = False Then
			Return msAsposeLicense
		End If

		Dim loLicenceDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
		Dim loLicence As System.Xml.XmlElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loLicenceDoc.AppendChild(loLicence)
		Dim loData As System.Xml.XmlElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loLicence.AppendChild(loData)

		Dim loElement As System.Xml.XmlElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loElement.InnerText = Encryption.Decrypt("")
		loData.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement((Encryption.Decrypt("")).Substring(0, 3))
		loElement.InnerText = (Encryption.Decrypt("")).Substring(0, 33)
		loData.AppendChild(loElement)

		Dim loSignature As System.Xml.XmlElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		loData.AppendChild(loSignature)
		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt(""))
		' This text goes through Decrypt twice: the output of the first call is decrypted again.
		loElement.InnerText = Encryption.Decrypt(Encryption.Decrypt(""))
		loSignature.AppendChild(loElement)

		loElement = loLicenceDoc.CreateElement(Encryption.Decrypt((Encryption.Decrypt("")).Substring(0, 24)))
		loElement.InnerText = Encryption.Decrypt((Encryption.Decrypt("")).Substring(0, 24))
		loData.AppendChild(loElement)

		Dim lsTempElementName As String = Encryption.Decrypt("")
		' One decrypted string carries both parts here, split at a fixed character count into the
		' element name and its inner text; the next blocks follow the same pattern.
		loElement = loLicenceDoc.CreateElement(lsTempElementName.Substring(0, 12))
		loElement.InnerText = lsTempElementName.Substring(12)
		loData.AppendChild(loElement)

		lsTempElementName = Encryption.Decrypt("")
		loElement = loLicenceDoc.CreateElement(lsTempElementName.Substring(0, 18))
		loElement.InnerText = lsTempElementName.Substring(18)
		loData.AppendChild(loElement)

		lsTempElementName = Encryption.Decrypt("")
		loElement = loLicenceDoc.CreateElement(lsTempElementName.Substring(0, 14))
		loElement.InnerText = lsTempElementName.Substring(14)
		loData.AppendChild(loElement)

		lsTempElementName = Encryption.Decrypt("")
		loElement = loLicenceDoc.CreateElement(lsTempElementName.Substring(0, 19))
		loElement.InnerText = lsTempElementName.Substring(19)
		loData.AppendChild(loElement)

		lsTempElementName = Encryption.Decrypt("")
		loElement = loLicenceDoc.CreateElement(lsTempElementName.Substring(0, 9))
		' Unlike the blocks above, the text part is decrypted again before use.
		loElement.InnerText = Encryption.Decrypt(lsTempElementName.Substring(9))
		loLicence.AppendChild(loElement)

		msAsposeLicense = loLicenceDoc.OuterXml
		Return msAsposeLicense
	End Function

	Friend Shared Sub GetPDFLicence()
		If moAsposePDFLicence Is Nothing Then
			' The licence XML is given to the library as UTF-8 bytes in a memory stream.
			Dim lbByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
			Dim loMemoryStream As System.IO.MemoryStream = Nothing
			Try
				loMemoryStream = New System.IO.MemoryStream(lbByteArray)
				' The field is assigned before SetLicense runs, so if SetLicense throws, the error
				' is swallowed and later calls do not retry.
				moAsposePDFLicence = New Aspose.Pdf.License()
				moAsposePDFLicence.SetLicense(loMemoryStream)
				Try
					loMemoryStream.Close()
				Catch
				End Try
				Try
					loMemoryStream.Dispose()
				Catch
				End Try
			Catch
			End Try
		End If
	End Sub
	Friend Shared Sub GetWordsLicence()
		If moAsposeWordsLicence Is Nothing Then
			Dim lbByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(GetAsposeLicence)
			Dim loMemoryStream As System.IO.MemoryStream = Nothing
			Try
				loMemoryStream = New System.IO.MemoryStream(lbByteArray)
				' Same pattern as GetPDFLicence, for the Words library and its own cached licence
				' object.
				moAsposeWordsLicence = New Aspose.Words.License()
				moAsposeWordsLicence.SetLicense(loMemoryStream)
				Try
					loMemoryStream.Close()
				Catch
				End Try
				Try
					loMemoryStream.Dispose()
				Catch
				End Try
			Catch
			End Try
		End If
	End Sub

#End Region

	Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
		Get
			' A new AssemblyInfo for the executing assembly is built on every read.
			Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
		End Get
	End Property

End Class
