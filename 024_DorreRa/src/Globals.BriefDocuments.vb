Imports KHNetworkSecurity.NetworkSecurity
Imports KHSkins.KHSkin
Imports System.Text
Imports EvlavelData

Partial Public Class Globals

#Region "Verify Brief Documents"
    Public Shared Function VerifyBriefDocuments(ByVal oBrief As BriefInfo, Optional ByVal bPromptContinue As Boolean = True) As Boolean

        If oBrief Is Nothing Then Return False

        'Verify the brief has documents assigned to it & those documents exist in the correct locations etc.

        Dim bOK As Boolean = True
        Dim sError As String = ""
        Dim iCount As Integer = 0
        Dim iTotal As Integer = oBrief.oSections.Count

        For Each oSect As BriefSectionItem In oBrief.oSections

            ' Counted before the null and SectionID checks, so skipped sections still advance the
            ' section progress figure.
            iCount += 1

            If Not oSect Is Nothing Then

                If oSect.SectionID = 0 Then Continue For

                Dim bSectHeaderDone As Boolean = False

                Dim iDocCount As Integer = 0
                Dim iDocTotal As Integer = oSect.SectionDocuments.Count
                For Each oSectDoc As BriefDocInfo In oSect.SectionDocuments

                    iDocCount += 1

                    If oSectDoc Is Nothing Then Continue For

                    ' Raised before the existence check, so listeners see every non-null document,
                    ' including ones later reported missing.
                    RaiseEvent VerifyBriefProgress(oSect.Section, oSectDoc.DocumentName, iCount, iTotal, iDocCount, iDocTotal)

                    If Not FileExists(oSectDoc.TrackReference, 0, oSectDoc.FileLocation) Then
                        Dim bCancelled As Boolean = False
                        Dim bFixed As Boolean = False
                        RaiseEvent VerifyBriefNotFound(oSectDoc, bCancelled, bFixed)
                        If bCancelled Then
                            'Asked to cancel the verification, so exit...
                            Return False
                        End If

                        ' A document the handler reports as fixed is left out of the error list; a
                        ' section heading is written once, only before its first unfixed document.
                        If Not bFixed Then
                            If Not bSectHeaderDone Then
                                bSectHeaderDone = True

                                sError += vbCrLf & oSect.Section & ":" & vbCrLf
                            End If

                            sError += "* " & oSectDoc.DocumentName & vbCrLf
                        End If

                    Else

                        Dim sExtension As String = String.Empty
                        Try
                            ' Upper-cased so the match below ignores case; if GetExtension fails,
                            ' sExtension stays empty and falls to Case Else as unsupported.
                            sExtension = IO.Path.GetExtension(oSectDoc.FileLocation).ToUpper
                        Catch
                        End Try
                        If sExtension.Length > 0 Then
                            If sExtension.Substring(0, 1) = "." Then
                                sExtension = sExtension.Substring(1)
                            End If
                        End If

                        ' Only cancellation changes the outcome here; an unsupported file never
                        ' adds to sError, so on its own it does not make the function return
                        ' False.
                        Select Case sExtension
                            Case "PDF", "DOC", "DOCX", "RTF", "ODT", "TXT", "XLS", "XLSX", "XLSB", "XLT", "XLTX", "XLTM", "XLSM", "ODX", "CSV", "TSV"
                                'Supported file...
                            Case "PNG", "JPG", "BMP", "JPEG", "JPE", "JIF", "G3N", "TIF", "TIFF", "GIF"
                                'Supported file...
                            Case "MSG", "EML"
                                'Supported file...
                            Case "HTML", "HTM", "MHTML", "XHTML", "XPS", "OXPS"
                                'Supported file...
                            Case Else
                                'Not a supported file type
                                Dim bCancelled As Boolean = False
                                Dim bReplaced As Boolean = False
                                RaiseEvent VerifyBriefNotSuitable(oSectDoc, bCancelled, bReplaced)
                                If bCancelled Then
                                    'Asked to cancel the verification, so exit...
                                    Return False
                                End If
                        End Select

                    End If

                Next

            End If

        Next

        If sError <> "" Then

            Dim oButtons As New List(Of String)
            If bPromptContinue Then
                oButtons.Add(GetResourceString("YesButton"))
                oButtons.Add(GetResourceString("NoButton"))

                Dim iResult As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("CouldNotVerifyDocsContent", sError) & vbCrLf & vbCrLf & ResCode.GetResourceString("CouldNotVerifyDocsContinue"), ResCode.GetResourceString("CouldNotVerifyDocsHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
                ' Button numbers follow the order added, so 2 is the No button; any other result
                ' keeps bOK True and the caller carries on despite the missing documents.
                If iResult = 2 Then
                    bOK = False 'Cancel was asked for...
                End If

            Else
                ' Without the prompt, any missing document makes the check fail.
                oButtons.Add(GetResourceString("OkButton"))
                ShowMessage(oMainWindow, ResCode.GetResourceString("CouldNotVerifyDocsContent", sError), ResCode.GetResourceString("CouldNotVerifyDocsHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
                bOK = False
            End If
        End If

        ' True when nothing was missing or every missing document was fixed.
        Return bOK

    End Function
#End Region

    Public Shared Function GetSAM4TransactionType(ByVal sXnType As String, Optional ByVal sTypeCode As String = "") As String

        Select Case sXnType
            Case "/" : Return "Opening Balance" '/ Opening balance
            Case "B" : Return "Purchase Bill" '/ Purchase bill
            ' The type code must match exactly, e.g. ("I", "Cr Note Issued") gives "Credit Note"
            ' and ("I", "") gives "Invoice Issued".
            Case "I" : If sTypeCode = "Cr Note Issued" Then Return "Credit Note" Else Return "Invoice Issued" '/ Invoice issued
            Case "J" : Return "Journal" '/ Journal
            Case "P" : '/ Payment
                ' An unmatched code falls back to the generic name, e.g. ("P", "") gives
                ' "Payment"; office and outlay payments return the code unchanged.
                Select Case sTypeCode
                    Case "Client Payment" : Return "Client A/c Payment" '/ Client A/c payment
                    Case "Creditor Paymen" : Return "Creditors Payment" '/ Creditor payment
                    Case "Office Payment" : Return sTypeCode '/ Office payment
                    Case "Outlay Payment" : Return sTypeCode '/ Outlay payment
                    Case Else : Return "Payment"
                End Select
            Case "R" : '/ Receipt
                Select Case sTypeCode
                    Case "Client Receipt" : Return "Client A/c Receipt" '/ Client A/c receipt
                    Case "Debtor Receipt" : Return "Debtors (Costs) Receipt" '/ Debtor receipt
                    Case "Office Receipt" : Return sTypeCode '/ Office receipt
                    Case "Outlay Receipt" : Return "Outlays Receipt" '/ Outlay receipt
                    Case Else : Return "Receipt"
                End Select
            ' Any unrecognised type letter, including an empty string, gives "Unknown
            ' Transaction".
            Case Else : Return "Unknown Transaction"
        End Select

    End Function

#Region "MS Office Document Hold-on"
    ''' <summary>
    ''' Is the Office 2007+ document (identified by the filename) encrypted with a password?
    ''' </summary>
    ''' <param name="sFileName">The document filename</param>
    ''' <param name="oOwner">The parent window for a WPF password dialog to be displayed if necessary (i.e. a password is to be entered</param>
    ''' <returns>If the file is encrypted and a password is entered successfully by the user, then the applicable password for the encrypted file (required to open the file). If the file is not encrypted or no valid password is entered then returns an empty string.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOfficeDocumentPassword(ByVal sFileName As String, ByVal oOwner As Windows.Window) As String

        Dim sPassword As String = String.Empty

        ' The dialog is only shown for files detected as encrypted.
        If Not IsOfficeDocumentEncrypted(sFileName) Then
            Return String.Empty
        End If

        Dim oPasswordWindow As New FilePasswordDialog
        oPasswordWindow.Owner = oOwner
        oPasswordWindow.ShowDialog()

        ' A cancelled dialog returns an empty string, the same value as for a file that is not
        ' encrypted.
        If Not oPasswordWindow.Cancelled Then
            sPassword = oPasswordWindow.Password
        End If

        oPasswordWindow = Nothing

        Return sPassword

    End Function

    ''' <summary>
    ''' Is the Office 2007+ file (identified by the filename) encrypted with a password?
    ''' </summary>
    ''' <param name="sFileName">The document filename</param>
    ''' <returns>True if the file is detected as being encrypted, False if not</returns>
    ''' <remarks></remarks>
    Public Shared Function IsOfficeDocumentEncrypted(ByVal sFileName As String) As Boolean

        'Encrypted Office 2007+ files have a specific identifier embedded within the file as detailed below

        Dim bBuff As Byte() = Nothing

        Dim oFS As IO.FileStream = Nothing
        Dim oBR As IO.BinaryReader = Nothing
        Try
            ' FileShare.ReadWrite lets the header be read while another program still has the file
            ' open for writing.
            oFS = New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            oBR = New IO.BinaryReader(oFS)
            bBuff = oBR.ReadBytes(2000)
        Catch
            bBuff = {}
        Finally
            If oBR IsNot Nothing Then
                Try : oBR.Close() : Catch : End Try
                Try : oBR.Dispose() : Catch : End Try
                oBR = Nothing
            End If
            If oFS IsNot Nothing Then
                Try : oFS.Close() : Catch : End Try
                Try : oFS.Dispose() : Catch : End Try
                oFS = Nothing
            End If
        End Try

        ' Files shorter than 2000 bytes, and files that could not be read (the buffer is left
        ' empty), are always reported as not encrypted.
        If bBuff.Length < 2000 Then Return False

        Select Case Encoding.UTF7.GetString(New Byte() {bBuff(0), bBuff(1)})
            Case "ÐÏ"
                'Compound file header (.doc, .xls or .ppt, or an encrypted 2007+ file)
            Case Else : Return False
        End Select

        Dim sExt As String = String.Empty

        Try
            sExt = IO.Path.GetExtension(sFileName).ToLower
        Catch
        End Try

        ' The extension is lower-cased, so ".DOCX" and ".docx" are treated alike; if it cannot be
        ' read, sExt stays empty and the result is False.
        Select Case sExt

            ' Only files that passed the compound-file header check get here, so a .docx, .xlsx or
            ' .pptx is only tested when it is not a plain zip package.
            Case ".docx", ".xlsx", ".pptx" 'Office 2007+ format

                ' Unicode is UTF-16 little-endian, so this looks for the stream name as two-byte
                ' characters within the first 2000 bytes.
                If System.Text.Encoding.Unicode.GetString(bBuff.Take(2000).ToArray()).IndexOf("EncryptedPackage") > -1 Then
                    'Have found what appears to be an encrypted 2007 format document file
                    Return True
                Else
                    'Can't find any indication of the document being encrypted
                    Return False
                End If

            Case ".doc" 'Office 97-2003 document format

                If bBuff(523) = 19 Then
                    'Appears to have been encrypted
                    Return True
                Else
                    'Unable to detect any signs of encryption by way of byte 523 being set to 19
                    Return False
                End If


            Case ".xls" 'Office 97-2003 spreadsheet format

                'Microsoft documentation appears to show the encryption flag is at position byte 520 (-2)
                'So we shall assume encryption lies at that location...
                If bBuff(520) = 254 Then
                    'Very unlikely to be, but just in case...
                    Return True
                ElseIf bBuff(532) = 47 Then
                    'Appears to have been encrypted
                    Return True
                Else
                    'Unable to detect any signs of encryption
                    Return False
                End If

            Case Else 'e.g. powerpoint (.ppt & .pptx) & any other possible file types that may cause the file open process to be held up...
                Return False

        End Select

    End Function
#End Region

End Class
