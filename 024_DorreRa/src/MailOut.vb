' Drives Outlook through late-bound COM to prepare mail and appointment items for the application.
' StartOutlook is the shared entry point: each public routine calls it first to attach to or
' launch Outlook, and it returns Nothing whenever no explorer window could be obtained. The mail
' routines then build a new mail item, fill in recipients, importance, attachments and body, and
' either send it or show its inspector. DoApptOut finds or creates a calendar item and records it
' through DBCode. BringToFore is called last on whatever window was shown, to push it in front of
' the application using the Win32 calls declared at the top of the class.
Imports KHNetworkSecurity
Imports Microsoft.Win32
Imports Microsoft.Office.Core
Imports KHSkins
Imports System.Runtime.InteropServices

''' <summary>
''' All routines are Shared, so the class works as a module, and no state is kept between calls
''' apart from the Outlook process itself.
''' </summary>
Public Class MailOut
    ''' <summary>
    ''' IsIconic reports whether a window is minimized; BringToFore uses it to decide whether
    ''' ShowWindow with SW_RESTORE is needed before taking focus.
    ''' </summary>
    Private Declare Auto Function IsIconic Lib "user32" Alias "IsIconic" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function SetForegroundWindow Lib "user32" Alias "SetForegroundWindow" (ByVal hwnd As IntPtr) As Long

    Private Declare Auto Function ShowWindow Lib "user32" Alias "ShowWindow" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
    ''' <summary>
    ''' SW_RESTORE is the ShowWindow command that restores a minimized window to its previous size
    ''' and position.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9

    ''' <summary>
    ''' AttachThreadInput joins the input state of two threads; BringToFore attaches the target
    ''' window's thread to the current one only for the duration of SetForegroundWindow and then
    ''' detaches it.
    ''' </summary>
    Declare Auto Function AttachThreadInput Lib "user32" Alias "AttachThreadInput" (idAttach As UInteger, idAttachTo As UInteger, fAttach As Boolean) As Boolean
    ''' <summary>
    ''' Returns the id of the thread that created the window and writes its process id into
    ''' lpdwProcessId; a return of zero means the lookup failed.
    ''' </summary>
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32" Alias "GetWindowThreadProcessId" (hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As UInteger

    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As IntPtr) As IntPtr
    End Function

    Private Declare Auto Function PostMessage Lib "user32.dll" (ByVal hWnd As System.IntPtr, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
    Private Shared Function GetClassName(ByVal hWnd As System.IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Int32
    End Function

    <DllImport("user32.dll", EntryPoint:="GetParent", ExactSpelling:=True, CharSet:=CharSet.Auto)>
    Public Shared Function GetParent(ByVal hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' These values are not Outlook's importance codes, where Low is 0 and Normal is 1, so each
    ''' mail routine maps them with a Select Case instead of casting.
    ''' </summary>
    Public Enum MailPriority
        Normal = 0
        Low = 1
        High = 2
    End Enum

    ''' <summary>
    ''' Turns a send verb into the three attachment flags and forwards them to the overload below.
    ''' The defaults are original files plus PDF. 'Email' keeps only the original files, 'EmailPDF'
    ''' keeps only PDF, and 'EmailEncryptedPDF' keeps only encrypted PDF. Any other verb, including
    ''' 'EmailBoth', leaves the defaults, so both files and PDFs are attached. The comparisons are
    ''' case-sensitive, so 'email' also falls into that default.
    ''' </summary>
    Public Shared Function OLPrepareTemplateEmail(strSendTo As String, strCCTo As String, strBCCTo As String,
    strSubject As String, strBody As String, nPriority As MailPriority,
    nActionID As Integer, sCaseCode As String, sActionCode As String,
    oDocs As List(Of NSDocItem), sVerb As String, bRequestReadReceipt As Boolean) As Boolean

        'take outlook SendVerb and do appropriate actions
        'Email
        'EmailPDF
        'EmailEncryptedPDF
        'EmailBoth
        Dim bAttachFiles As Boolean = True
        Dim bAttachAsPDF As Boolean = True
        Dim bAttachAsEncryptedPDF As Boolean = False

        If sVerb = "Email" Then
            bAttachAsPDF = False
        End If
        If sVerb = "EmailPDF" Then
            bAttachFiles = False
        End If
        If sVerb = "EmailEncryptedPDF" Then
            bAttachFiles = False
            bAttachAsPDF = False
            bAttachAsEncryptedPDF = True
        End If

        Return OLPrepareTemplateEmail(strSendTo, strCCTo, strBCCTo, strSubject, strBody, nPriority, nActionID, sCaseCode, sActionCode, oDocs, bAttachFiles, bAttachAsPDF, bAttachAsEncryptedPDF, bRequestReadReceipt)
    End Function

    ''' <summary>
    ''' Creates a new mail item, tags it with case and action data, fills it, and leaves it open in
    ''' an inspector for the user instead of sending it. Returns False when Outlook could not be
    ''' started or when any unguarded COM call inside the main Try fails. The item's COM references
    ''' are released in Finally on both outcomes.
    ''' </summary>
    Public Shared Function OLPrepareTemplateEmail(strSendTo As String, strCCTo As String, strBCCTo As String,
    strSubject As String, strBody As String, nPriority As MailPriority,
    nActionID As Integer, sCaseCode As String, sActionCode As String,
    oDocs As List(Of NSDocItem), bAttachFiles As Boolean, bAttachFilesPDF As Boolean,
    bAttachFilesEncryptedPDF As Boolean, bRequestReadReceipt As Boolean) As Boolean

        Dim oOutlook As Object = Nothing
        BusyOrNot.SetBusy()
        ' Folder 6 is Outlook's Inbox, and passing True lets StartOutlook switch the explorer to
        ' it. A Nothing result makes the method return False just below.
        oOutlook = StartOutlook(6, True)

        Dim oAddin As Object = Nothing
        Dim oSendXML As Xml.XmlDocument = Nothing

        If oOutlook Is Nothing Then
            Return False
        Else
            Try
                ' Looks up the companion COM add-in by its ProgID. If the cast or lookup fails,
                ' oAddin stays Nothing and the mail falls back to user properties, because reading
                ' IsNewAddin below then throws and the error is ignored.
                Dim oOLAddins As COMAddIns = TryCast(oOutlook, Microsoft.Office.Interop.Outlook.Application).COMAddIns
                oAddin = oOLAddins.Item("EvlavelOutlookAddin.AddinModule").Object
                oSendXML = New Xml.XmlDocument
                ' When the newer add-in is in use, the root element NewMailData collects the case
                ' and action data as attributes. Its OuterXml is handed over through SetSendTop
                ' once the inspector is showing.
                oSendXML.AppendChild(oSendXML.CreateElement("NewMailData"))

            Catch ex As Exception

            End Try
            Dim bUseNewAddinObject As Boolean = False
            Dim olNewMail As Object = Nothing
            Dim olUserProperties As Object = Nothing
            Dim oUserProperty As Object = Nothing

            Try

                ' Item type 0 is a mail item.
                olNewMail = oOutlook.CreateItem(0)
                Try
                    ' This is late-bound, so an add-in without IsNewAddin, or a Nothing oAddin,
                    ' throws here and the flag stays False.
                    bUseNewAddinObject = oAddin.IsNewAddin
                Catch
                End Try

                If bUseNewAddinObject = False Then

                    ' On the older path the case data is stored on the item itself as user
                    ' properties.
                    olUserProperties = olNewMail.UserProperties

                    If olUserProperties IsNot Nothing Then

                        ' Type 1 creates a text property. Each property object is released right
                        ' after its value is set, so no extra COM reference outlives the step;
                        ' oUserProperty is then reused for the next property.
                        oUserProperty = olUserProperties.Add("CaseReference", 1)
                        oUserProperty.Value = sCaseCode
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperty)
                        Catch ex As Exception

                        End Try

                        oUserProperty = olUserProperties.Add("ActionCode", 1)
                        oUserProperty.Value = sActionCode
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperty)
                        Catch ex As Exception

                        End Try

                        oUserProperty = Nothing
                    End If
                Else

                    ' On the newer path the same names and values are written as attributes of
                    ' NewMailData. SetNamedItem replaces an attribute of the same name instead of
                    ' adding a duplicate.
                    Dim oSentXMLNode As Xml.XmlNode = oSendXML.SelectSingleNode("NewMailData")
                    Dim oSendXMLAttribute As Xml.XmlAttribute = oSendXML.CreateAttribute("CaseReference")
                    oSendXMLAttribute.Value = sCaseCode
                    oSentXMLNode.Attributes.SetNamedItem(oSendXMLAttribute)

                    oSendXMLAttribute = oSendXML.CreateAttribute("ActionCode")
                    oSendXMLAttribute.Value = sActionCode
                    oSentXMLNode.Attributes.SetNamedItem(oSendXMLAttribute)

                End If

                'standard email details
                olNewMail.Subject = strSubject
                olNewMail.To = strSendTo
                olNewMail.CC = strCCTo
                olNewMail.BCC = strBCCTo

                ' Outlook importance codes are 0 for low, 1 for normal and 2 for high; for
                ' example, MailPriority.Low (1) becomes 0. Any other value leaves the item's
                ' default importance.
                Select Case nPriority
                    Case MailPriority.Normal
                        olNewMail.Importance = 1
                    Case MailPriority.Low
                        olNewMail.Importance = 0
                    Case MailPriority.High
                        olNewMail.Importance = 2
                End Select

                ' This only ever switches the receipt on; False leaves whatever default the new
                ' item had.
                If bRequestReadReceipt Then
                    olNewMail.ReadReceiptRequested = True
                End If

                ' Attachments are prepared only when at least one flag is set and there is at
                ' least one document. A Nothing or empty oDocs skips the block entirely.
                If (bAttachFiles Or bAttachFilesPDF Or bAttachFilesEncryptedPDF) AndAlso oDocs IsNot Nothing AndAlso oDocs.Count > 0 Then
                    Dim oDocProcessor As New DocumentProcessor
                    oDocProcessor.OwnerWindow = oMainWindow
                    ' DocumentProcessor receives a fresh temp folder and the document list. The
                    ' verb string passed to DocumentPrepareList picks the output form, and the
                    ' call returns the paths to attach.
                    oDocProcessor.msTempFolder = CreateATempFolder(False)
                    oDocProcessor.Documents = oDocs
                    Dim sFilesToAttach As List(Of String)
                    ' The branches are checked in order. Files plus PDF gives 'EmailBoth', files
                    ' alone gives 'Email', then comes encrypted PDF, and anything else, including
                    ' PDF alone, gives 'EmailPDF'. For example, the verb 'EmailPDF' from the other
                    ' overload (files False, PDF True) lands in the last branch.
                    If bAttachFiles And bAttachFilesPDF Then
                        sFilesToAttach = oDocProcessor.DocumentPrepareList("EmailBoth")
                    Else
                        If bAttachFiles Then
                            sFilesToAttach = oDocProcessor.DocumentPrepareList("Email")
                        Else
                            If bAttachFilesEncryptedPDF Then
                                sFilesToAttach = oDocProcessor.DocumentPrepareList("EmailEncryptedPDF")
                            Else
                                sFilesToAttach = oDocProcessor.DocumentPrepareList("EmailPDF")
                            End If
                        End If
                    End If

                    ' Each returned path is attached in list order. A path Outlook cannot read
                    ' throws, which makes the method return False.
                    For Each sFileToAttach In sFilesToAttach
                        olNewMail.Attachments.Add(sFileToAttach)
                    Next
                End If

                ' A zero action id means there is no link. LinkToActionID and FromFramework are
                ' written only for a real action, using the same route (user properties or XML)
                ' chosen earlier.
                If nActionID <> 0 Then
                    If bUseNewAddinObject = False Then
                        If olUserProperties IsNot Nothing Then

                            oUserProperty = olUserProperties.Add("LinkToActionID", 1)
                            oUserProperty.Value = nActionID.ToString
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperty)
                            Catch ex As Exception

                            End Try

                            oUserProperty = olUserProperties.Add("FromFramework", 1)
                            oUserProperty.Value = "True"
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperty)
                            Catch ex As Exception

                            End Try

                            oUserProperty = Nothing
                        End If
                    Else

                        Dim oSentXMLNode As Xml.XmlNode = oSendXML.SelectSingleNode("NewMailData")
                        Dim oSendXMLAttribute As Xml.XmlAttribute = oSendXML.CreateAttribute("LinkToActionID")
                        oSendXMLAttribute.Value = nActionID.ToString
                        oSentXMLNode.Attributes.SetNamedItem(oSendXMLAttribute)

                        oSendXMLAttribute = oSendXML.CreateAttribute("FromFramework")
                        oSendXMLAttribute.Value = "True"
                        oSentXMLNode.Attributes.SetNamedItem(oSendXMLAttribute)

                    End If
                End If

                ' The properties collection is released once all properties are set. Setting it to
                ' Nothing keeps the Finally block from releasing it a second time.
                If olUserProperties IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(olUserProperties)
                    Catch ex As Exception

                    End Try
                    olUserProperties = Nothing
                End If

                Dim oInspector As Object = Nothing
                Try
                    ' The inspector is fetched before the body is read, so the text read below
                    ' includes whatever Outlook placed in the item when it created its window. If
                    ' the fetch fails, oInspector stays Nothing and every inspector step is
                    ' skipped.
                    oInspector = olNewMail.GetInspector
                Catch ex As Exception

                End Try

                ' A body with no '<html' anywhere, compared case-insensitively, is treated as
                ' plain text. Otherwise it is spliced into the item as HTML further down.
                If strBody.IndexOf("<html", 0, StringComparison.CurrentCultureIgnoreCase) = -1 Then
                    'text email
                    If olNewMail.BodyFormat = 1 Then

                        If oInspector IsNot Nothing Then
                            oInspector.Activate()
                        End If

                        ' For a plain-text item the new text goes first, and any existing body
                        ' follows after a blank line. For example, 'Hello' over an existing
                        ' 'Regards' gives 'Hello', an empty line, then 'Regards'.
                        If olNewMail.Body.ToString.Trim <> "" Then
                            olNewMail.Body = strBody & vbCrLf & vbCrLf & olNewMail.Body
                        Else
                            olNewMail.Body = strBody
                        End If
                    Else
                        ' Any format that is neither plain nor HTML, such as rich text, is
                        ' switched to HTML so that HTMLBody can be edited.
                        If olNewMail.BodyFormat <> 2 Then
                            olNewMail.BodyFormat = 2
                        End If

                        If oInspector IsNot Nothing Then
                            oInspector.Activate()
                        End If

                        Dim sHTMLBody As String = olNewMail.HTMLBody
                        Dim nIndex As Integer
                        ' Inserts the encoded text as a new paragraph before the first MsoNormal
                        ' paragraph, so it sits above the existing content. This search is
                        ' case-sensitive and matches only the attribute written without quotes.
                        nIndex = sHTMLBody.IndexOf("<p class=MsoNormal")
                        If nIndex > -1 Then
                            sHTMLBody = sHTMLBody.Substring(0, nIndex) & _
                                        "<p class=MsoNormal><o:p>" & HTMLEncode(strBody) & "</o:p></p>" & _
                                        sHTMLBody.Substring(nIndex)
                            olNewMail.HTMLBody = sHTMLBody
                        Else
                            ' As a fallback, a plain paragraph is placed straight after the '>'
                            ' that closes the opening body tag, for example right after '<body
                            ' lang=EN>'. If no body tag is found, the item's HTML is left
                            ' unchanged and strBody is not written.
                            nIndex = sHTMLBody.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
                            If nIndex > -1 Then
                                nIndex = sHTMLBody.IndexOf(">", nIndex)
                                If nIndex > -1 Then
                                    nIndex = nIndex + 1
                                    sHTMLBody = sHTMLBody.Substring(0, nIndex) & _
                                                "<p>" & HTMLEncode(strBody) & "</p>" & _
                                                sHTMLBody.Substring(nIndex)
                                    olNewMail.HTMLBody = sHTMLBody
                                End If
                            End If
                        End If
                    End If
                Else
                    'passing html into body
                    If olNewMail.BodyFormat <> 2 Then
                        olNewMail.BodyFormat = 2
                    End If

                    ' For HTML input, the caller's style block and inner body are merged into the
                    ' item's existing HTML instead of replacing it, so the item's own markup
                    ' around them is kept.
                    Dim nIndex As Integer
                    Dim sStyleText As String = ""
                    Dim nIndexStyleEnd As Integer
                    Dim sBodyText As String = ""

                    If oInspector IsNot Nothing Then
                        oInspector.Activate()
                    End If

                    ' This is read after the inspector is activated, so the splices below work on
                    ' the item's current HTML.
                    Dim sHTMLBody As String = olNewMail.HTMLBody

                    'get 'style' text
                    nIndex = strBody.IndexOf("<style", 0, StringComparison.CurrentCultureIgnoreCase)
                    ' Copies the first style element including its closing tag. For
                    ' '<style>p{}</style>' at 0, '</style>' is found at 10 and its '>' at 17,
                    ' giving 18 characters. The copy goes just before the item's '</head'; if
                    ' there is no head end, it is dropped.
                    If nIndex > -1 Then
                        nIndexStyleEnd = strBody.IndexOf("</style>", nIndex, StringComparison.CurrentCultureIgnoreCase)
                        If nIndexStyleEnd > -1 Then
                            nIndexStyleEnd = strBody.IndexOf(">", nIndexStyleEnd)
                            sStyleText = strBody.Substring(nIndex, nIndexStyleEnd - nIndex + 1)

                            nIndex = sHTMLBody.IndexOf("</head", 0, StringComparison.CurrentCultureIgnoreCase)
                            If nIndex > -1 Then
                                sHTMLBody = sHTMLBody.Substring(0, nIndex) & vbCrLf & sStyleText & sHTMLBody.Substring(nIndex)
                            End If

                        End If
                    End If

                    'get 'body' text
                    nIndex = strBody.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
                    ' Takes the text between the first opening body tag and the next '</body'; for
                    ' example, '<body class=x>Hi</body>' yields 'Hi'. That text is then inserted
                    ' after the item's own opening body tag.
                    If nIndex > -1 Then
                        nIndex = strBody.IndexOf(">", nIndex, StringComparison.CurrentCultureIgnoreCase)
                        If nIndex > -1 Then
                            nIndex = nIndex + 1
                            Dim nIndexBodyEnd As Integer
                            nIndexBodyEnd = strBody.IndexOf("</body", nIndex, StringComparison.CurrentCultureIgnoreCase)
                            If nIndexBodyEnd > -1 Then
                                sBodyText = strBody.Substring(nIndex, nIndexBodyEnd - nIndex)

                                'apply body contents to email
                                nIndex = sHTMLBody.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
                                If nIndex > -1 Then
                                    nIndex = sHTMLBody.IndexOf(">", nIndex)
                                    If nIndex > -1 Then
                                        nIndex = nIndex + 1
                                        sHTMLBody = sHTMLBody.Substring(0, nIndex) & sBodyText & sHTMLBody.Substring(nIndex)
                                        olNewMail.HTMLBody = sHTMLBody
                                        ' Clearing strBody marks a successful merge, so the
                                        ' wholesale assignment below is skipped.
                                        strBody = ""
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' If any step of the body merge failed to find its tag, the caller's whole
                    ' HTML replaces the item's HTML body. In that case a style block spliced into
                    ' sHTMLBody earlier is never written, because sHTMLBody is only assigned on
                    ' the successful merge.
                    If strBody <> "" Then
                        olNewMail.HTMLBody = strBody
                    End If

                End If

                ' FWDoEvents runs between the activation calls. Activation is repeated after the
                ' body change, and then BringToFore pushes the window to the front.
                FWDoEvents()

                If oInspector IsNot Nothing Then
                    oInspector.Activate()
                End If
                FWDoEvents()

                If oInspector IsNot Nothing Then
                    BringToFore(oInspector)
                End If


                ' The collected XML and the inspector go to the newer add-in only now, after the
                ' item is filled and shown. Errors from the add-in are ignored, and the method
                ' still returns True.
                If bUseNewAddinObject Then
                    'set up the data in new addin
                    Try
                        oAddin.SetSendTop(oInspector, oSendXML.OuterXml)
                    Catch ex As Exception

                    End Try
                End If

                FWDoEvents()

                Return True
            Catch
                Return False
            Finally
                ' The Finally block releases only the references still held. An early exception
                ' can leave a user property or the collection here, and the mail item reference is
                ' released on success and on failure alike.
                If oUserProperty IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperty)
                    Catch ex As Exception

                    End Try
                    oUserProperty = Nothing
                End If
                If olUserProperties IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(olUserProperties)
                    Catch ex As Exception

                    End Try
                    olUserProperties = Nothing
                End If

                If olNewMail IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(olNewMail)
                    Catch ex As Exception

                    End Try
                    olNewMail = Nothing
                End If

            End Try
        End If
        Try
            ' Only the local reference is cleared; the Outlook application object is not passed to
            ' ReleaseComObject in this method.
            oOutlook = Nothing
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Creates a simple HTML mail and either sends it at once or shows it for editing. Returns
    ''' False if Outlook is unavailable, because CreateItem on Nothing throws, or if any COM call
    ''' fails.
    ''' </summary>
    Public Shared Function OLNotifyByEmail(strSendTo As String, strSubject As String,
    strBody As String, bSendImmediately As Boolean,
    nPriority As MailPriority) As Boolean

        Dim oOutlook As Object = Nothing
        BusyOrNot.SetBusy()
        ' Sending needs no folder switch, so bActivateFolder is False in that case. Showing the
        ' item passes True, so the Inbox explorer is activated.
        If bSendImmediately Then
            oOutlook = StartOutlook(6, False)
        Else
            oOutlook = StartOutlook(6, True)
        End If

        Try
            Dim olMail As Object = Nothing
            olMail = oOutlook.CreateItem(0)
            olMail.To = strSendTo
            olMail.Subject = strSubject
            ' After the switch to HTML the body is set to the placeholder 'xxx', so Outlook wraps
            ' it in its own HTML. The placeholder between tags is then replaced with strBody,
            ' inserted as raw markup without encoding. If the generated markup does not contain
            ' '>xxx<', the Replace changes nothing.
            olMail.BodyFormat = 2
            olMail.Body = "xxx"
            olMail.HTMLBody = olMail.HTMLBody.Replace(">xxx<", ">" & strBody & "<")

            Select Case nPriority
                Case MailPriority.Normal
                    olMail.Importance = 1
                Case MailPriority.Low
                    olMail.Importance = 0
                Case MailPriority.High
                    olMail.Importance = 2
            End Select

            If bSendImmediately Then
                ' Send submits the item directly, and no inspector is opened.
                olMail.Send()
            Else
                Dim myInspector As Object = Nothing
                Try
                    ' Each window step is guarded separately, so a failed activation still lets
                    ' BringToFore and the release run.
                    myInspector = olMail.GetInspector
                Catch

                End Try
                If myInspector IsNot Nothing Then
                    Try
                        myInspector.Activate()
                    Catch ex As Exception

                    End Try
                    Try
                        BringToFore(myInspector)
                    Catch ex As Exception

                    End Try

                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(myInspector)
                    Catch ex As Exception

                    End Try
                    myInspector = Nothing
                End If

            End If

            Return True
        Catch
            Return False
        Finally
            Try
                oOutlook = Nothing
            Catch

            End Try
        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as OLNotifyByEmail, with file attachments added before the item is
    ''' sent or shown. A Nothing lAttachments throws inside the Try and the method returns False; an
    ''' empty list attaches nothing.
    ''' </summary>
    Public Shared Function OLSendEmailWithAttachments(strSendTo As String, strSubject As String,
    strBody As String, bSendImmediately As Boolean,
    nPriority As MailPriority, lAttachments As List(Of String)) As Boolean

        Dim oOutlook As Object = Nothing
        BusyOrNot.SetBusy()
        If bSendImmediately Then
            oOutlook = StartOutlook(6, False)
        Else
            oOutlook = StartOutlook(6, True)
        End If

        Try
            Dim olMail As Object = Nothing
            olMail = oOutlook.CreateItem(0)
            olMail.To = strSendTo
            olMail.Subject = strSubject
            olMail.BodyFormat = 2
            olMail.Body = "xxx"
            ' Uses the same placeholder technique as OLNotifyByEmail: strBody takes the place of
            ' 'xxx' inside Outlook's generated HTML.
            olMail.HTMLBody = olMail.HTMLBody.Replace(">xxx<", ">" & strBody & "<")

            Select Case nPriority
                Case MailPriority.Normal
                    olMail.Importance = 1
                Case MailPriority.Low
                    olMail.Importance = 0
                Case MailPriority.High
                    olMail.Importance = 2
            End Select

            If lAttachments.Count > 0 Then
                For Each sAttachmentFileName In lAttachments
                    ' Each path is passed to Attachments.Add as given. A missing file throws, and
                    ' the method returns False without sending or showing the item.
                    olMail.Attachments.Add(sAttachmentFileName)
                Next
            End If

            If bSendImmediately Then
                olMail.Send()
            Else
                Dim myInspector As Object = Nothing
                Try
                    myInspector = olMail.GetInspector
                Catch

                End Try
                If myInspector IsNot Nothing Then
                    Try
                        myInspector.Activate()
                    Catch ex As Exception

                    End Try
                    Try
                        BringToFore(myInspector)
                    Catch ex As Exception

                    End Try

                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(myInspector)
                    Catch ex As Exception

                    End Try
                    myInspector = Nothing
                End If

            End If

            Return True
        Catch
            Return False
        Finally
            Try
                oOutlook = Nothing
            Catch

            End Try
        End Try

    End Function

    ''' <summary>
    ''' Opens Outlook on the Inbox and tries to bring its active inspector, if there is one, to the
    ''' front. If Outlook could not be started or no inspector is open, the failure is swallowed and
    ''' nothing else happens.
    ''' </summary>
    Public Shared Sub DoMailOut()
        Dim oOutlook As Object = Nothing
        oOutlook = StartOutlook(6, True)
        FWDoEvents()

        Try
            BringToFore(oOutlook.ActiveInspector())
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Finds the calendar item recorded for an action, or creates one, then updates its times,
    ''' subject and body, saves it and stores its identity in the database. Returns 3 when Outlook
    ''' is unavailable. Returns 1 after a save, or when bLaunch is False. With bLaunch True and no
    ''' item, it returns 2 when the user picks the first dialog button and 0 otherwise.
    ''' </summary>
    Public Shared Function DoApptOut(sConvo As String, dCreationTime As DateTime, sOrganiser As String, sMatter As String, nActionID As Integer,
                                     sSubject As String, sBody As String, dDate As DateTime, nStartTime As Integer, nEndTime As Integer, bLaunch As Boolean) As Integer

        Dim oOutlook As Object = Nothing
        ' Folder 9 is the Calendar, and bLaunch also decides whether StartOutlook activates that
        ' folder.
        oOutlook = StartOutlook(9, bLaunch)
        If oOutlook Is Nothing Then
            Return 3
        End If

        Dim ns As Object = oOutlook.GetNamespace("MAPI")
        Dim oAppts As Object = ns.GetDefaultFolder(9).Items
        ' Items are sorted newest first by creation time, so the scan below can stop at the first
        ' item older than the one sought.
        oAppts.Sort("[CreationTime]", True)

        'Start by restricting records to only those that match by creationtime in this org.
        'This will limit the scope of the confirmation that something is an appointment item (takes longer to go into the collection and do the check)
        Dim oAppt As Object = Nothing
        ' The loop variable oAppt is declared outside the loop, so its value survives Exit For. A
        ' match leaves the found item in it. The older-item stop and every non-matching pass reset
        ' it to Nothing, so a full scan without a match also ends with Nothing.
        If Not String.IsNullOrEmpty(sConvo) Then
            For Each oAppt In oAppts
                ' Items whose late-bound type name does not contain AppointmentItem are skipped
                ' without checks.
                If oAppt IsNot Nothing AndAlso TypeName(oAppt).IndexOf("AppointmentItem") > -1 Then
                    If oAppt.CreationTime < dCreationTime Then
                        oAppt = Nothing
                        Exit For
                    End If
                    ' Creation times are compared as text down to the second, ignoring fractions,
                    ' and the organiser is compared case-insensitively. For example, 09:15:30.2
                    ' and 09:15:30.9 on the same day match.
                    If dCreationTime.ToString("yyyyMMddHHmmss") = CDate(oAppt.CreationTime).ToString("yyyyMMddHHmmss") Then
                        If oAppt.Organizer.ToString.ToLower = sOrganiser.ToLower Then
                            Exit For
                        End If
                    End If
                End If
                oAppt = Nothing
            Next
        End If

        If oAppt Is Nothing Then
            'no convo or appointment not found, create new
            If String.IsNullOrEmpty(sConvo) Then
                oAppt = oOutlook.CreateItem(1)
            Else
                If sConvo.IndexOf(ns.CurrentUser.Name, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    oAppt = oOutlook.CreateItem(1)
                End If
            End If
        End If

        If oAppt IsNot Nothing Then
            If Not oAppt.IsRecurring Then
                ' The time integers become seconds after midnight through (n - 1) \ 100 with
                ' integer division. For example, 3600001 gives 36000 seconds, which is 10:00 local
                ' time, and that is then converted to UTC. Recurring items instead take local
                ' times on their recurrence pattern.
                oAppt.StartUTC = (DateAdd(DateInterval.Second, (nStartTime - 1) \ 100, dDate.Date)).ToUniversalTime
                oAppt.EndUTC = (DateAdd(DateInterval.Second, (nEndTime - 1) \ 100, dDate.Date)).ToUniversalTime
            Else
                With oAppt.GetRecurrencePattern
                    .StartTime = DateAdd(DateInterval.Second, (nStartTime - 1) \ 100, dDate.Date)
                    .EndTime = DateAdd(DateInterval.Second, (nEndTime - 1) \ 100, dDate.Date)
                End With
            End If
            oAppt.Subject = sSubject
            oAppt.Body = sBody
            ' The case code is taken from the main window's current matter.
            oAppt.UserProperties.Add("CaseReference", 1).Value = oMainWindow.moCurrentMatter.MatterCode

            oAppt.Save()
            ' Saving first gives the item its creation time and organiser. Those two values and
            ' the action id are then stored through UpdateConversationIndex, with the time
            ' formatted to the second; these are the same values the search above matches on.
            DBCode.ExecuteNonQueryStayConnected("UpdateConversationIndex",
                                                {nActionID.ToString, CDate(oAppt.CreationTime).ToString("yyyyMMdd HH:mm:ss"), oAppt.Organizer.ToString})
        End If

        If bLaunch Then
            ' When no item could be found or created, the user is offered an edit option (button
            ' 1, which returns 2) or No (which returns 0).
            If oAppt Is Nothing Then
                Dim oSkinButtons As New List(Of String)
                oSkinButtons.Add(GetResourceString("AppointmentNotInOutlookEdit"))
                oSkinButtons.Add(KHSkin.GetResourceString("NoButton"))
                Dim nId As Integer = ShowMessage(oMainWindow, GetResourceString("AppointmentNotInOutlook", sOrganiser), GetResourceString("AppointmentNotInOutlookHeader"), MessageDialog.IconType.Information, oSkinButtons, Nothing, 1)

                If nId = 1 Then
                    Return 2

                End If
                Return 0
            End If
            ' Displays the item and raises its inspector window in front of the application.
            oAppt.Display()
            BringToFore(oAppt.GetInspector)
        End If

        Return 1

    End Function

    ''' <summary>
    ''' Returns a usable Outlook application object with an explorer window, or Nothing. It first
    ''' attaches to a running instance, otherwise creates one, with a detour for the profile picker.
    ''' Whenever no explorer can be obtained, the object is released and Nothing is returned, and
    ''' Outlook processes in this session may be killed as described below.
    ''' </summary>
    Public Shared Function StartOutlook(oDefaultFolder As Integer, bActivateFolder As Boolean) As Object
        Dim oOutlook As Object = Nothing
        Dim oExplorer As Object = Nothing
        Dim bActivatedExplorer As Boolean = False
        ' Only processes in the same Windows session count, so Outlook instances of other users on
        ' the same machine are neither detected nor killed.
        Dim CurrentSessionId As Integer = Process.GetCurrentProcess().SessionId
        Dim processes As Process() = Nothing
        Dim DoKill As Boolean = False

        Try
            processes = System.Diagnostics.Process.GetProcessesByName("outlook")
        Catch

        End Try
        ' DoKill becomes True when Outlook was already running in this session. Each kill below
        ' runs only when DoKill is False, except in the catch after the final CreateObject, so an
        ' instance that was already running is normally left alone.
        If processes IsNot Nothing AndAlso processes.Count > 0 Then
            For Each pTemp As Process In processes
                If pTemp.SessionId = CurrentSessionId Then
                    DoKill = True
                End If
            Next
        End If

        Try
            '(Start by trying to attach to the current instance on Outlook) 
            Dim StartDate As DateTime
            StartDate = Date.Now
            Try
                If DoKill Then
                    ' GetActiveObject is tried only when an Outlook process exists. A failure is
                    ' logged only when the attempt took more than 2 seconds, so a quick failure
                    ' leaves no log entry.
                    oOutlook = Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                End If
            Catch ex As Exception
                If DateDiff(DateInterval.Second, StartDate, Date.Now) > 2 Then
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Marshal.GetActiveObject failed", ex)
                    Catch

                    End Try
                End If
            End Try

            'The call above will error if no other instance exists. In that case get the object
            If oOutlook Is Nothing Then
                Try
                    LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try GetObject", Nothing)
                Catch

                End Try

                StartDate = Date.Now
                Try
                    If DoKill Then
                        ' With DoKill False this call is skipped and nothing throws. The
                        ' CreateObject in the catch below is then not reached, and the start
                        ' happens in the block after it instead.
                        oOutlook = GetObject("", "Outlook.Application")
                    End If
                Catch eUseExisting As Exception
                    If DateDiff(DateInterval.Second, StartDate, Date.Now) > 2 Then
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "GetObject failed", eUseExisting)
                        Catch

                        End Try
                    End If

                    'otherwise start a new one
                    Try
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try CreateObject", Nothing)
                        Catch

                        End Try
                        ' Reached only when GetObject threw while an Outlook process was running.
                        oOutlook = CreateObject("Outlook.Application")
                    Catch eCreate As Exception
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "CreateObject failed", eCreate)
                        Catch

                        End Try
                    End Try
                End Try
            End If

            'if this fails then oOutlook stays nothing, and something is very wrong
            If oOutlook Is Nothing Then
                'safety, do after start has been completed

                Try
                    Dim keyCheck As RegistryKey = Nothing
                    Try
                        ' When PickLogonProfile is '1', Outlook asks for a profile at start. In
                        ' that case no automation start is attempted, and the user is offered to
                        ' start Outlook through its executable.
                        keyCheck = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Exchange\Client\Options", RegistryKeyPermissionCheck.ReadSubTree)
                    Catch

                    End Try
                    Dim bPickProfile As Boolean = keyCheck IsNot Nothing AndAlso keyCheck.GetValue("PickLogonProfile", "0") = "1"
                    If keyCheck IsNot Nothing Then
                        keyCheck.Close()
                    End If
                    If bPickProfile Then
                        'need to pick profile
                        Dim oSkinButtons As New List(Of String)
                        oSkinButtons.Add(GetResourceString("OutlookWithProfilesStart"))
                        oSkinButtons.Add(KHSkin.GetResourceString("CancelButton"))
                        Dim nId As Integer = 0
                        ' ShowMessage runs through the WPF dispatcher, so the dialog appears on
                        ' the UI thread even when StartOutlook runs on another thread. Button 1 is
                        ' the start option.
                        System.Windows.Application.Current.Dispatcher.Invoke(Sub() nId = ShowMessage(oMainWindow, GetResourceString("OutlookWithProfiles"), GetResourceString("OutlookWithProfilesHeader"), MessageDialog.IconType.Question, oSkinButtons, Nothing, 1))

                        If nId = 1 Then
                            'start special method
                            Dim KHKey As RegistryKey = Nothing
                            KHKey = GetAppRegistryKey()

                            Dim oProfile As String = String.Empty
                            Try
                                oProfile = KHKey.GetValue("OutlookPath", String.Empty)
                            Catch

                            End Try

                            ' A stored path that no longer exists is discarded, and the user is
                            ' asked for a new one. The new path is saved to the registry only when
                            ' the file exists.
                            If Not String.IsNullOrEmpty(oProfile) AndAlso IO.File.Exists(oProfile) = False Then
                                'invalid path, re-create
                                oProfile = String.Empty
                            End If

                            If String.IsNullOrEmpty(oProfile) Then
                                Try
                                    System.Windows.Application.Current.Dispatcher.Invoke(Sub() GetOutlookPath(oProfile))
                                Catch

                                End Try

                                If Not String.IsNullOrEmpty(oProfile) Then
                                    If IO.File.Exists(oProfile) Then
                                        KHKey.SetValue("OutlookPath", oProfile)
                                    Else
                                        oProfile = String.Empty
                                    End If
                                End If
                            End If

                            If Not String.IsNullOrEmpty(oProfile) Then
                                Try
                                    'start as new
                                    System.Diagnostics.Process.Start(oProfile)
                                    ' Setting DoKill before the Return keeps the Finally block
                                    ' from killing the Outlook just launched. Both this path and a
                                    ' cancel return Nothing, so the caller gets no object this
                                    ' time.
                                    DoKill = True
                                Catch

                                End Try
                            End If

                            Return Nothing
                        Else
                            'stop because user cancelled
                            Return Nothing
                        End If
                    End If

                    ' The normal start when nothing could be attached to.
                    oOutlook = CreateObject("Outlook.Application")
                Catch eCreate As Exception
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "CreateObject failed", eCreate)
                    Catch

                    End Try
                    'moved kill here, since the last resort
                    Try
                        ' As a last resort after CreateObject failed, every Outlook process in
                        ' this session is killed, whatever DoKill holds.
                        processes = System.Diagnostics.Process.GetProcessesByName("outlook")
                    Catch

                    End Try
                    If processes IsNot Nothing AndAlso processes.Count > 0 Then
                        Dim CurrentSession As Integer = System.Diagnostics.Process.GetCurrentProcess().SessionId
                        For Each p As Process In processes
                            If p.SessionId = CurrentSession Then
                                Try
                                    p.Kill()
                                Catch

                                End Try
                            End If
                        Next
                    End If

                End Try

            End If

            ' There is still no object, so this is logged. When Outlook was not running at the
            ' start, any in-session Outlook processes that appeared during the attempt are killed.
            If oOutlook Is Nothing Then
                Try
                    LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Outlook was not started successfully, exiting", Nothing)
                Catch

                End Try
                'moved kill here, since the last resort
                If DoKill = False Then
                    Try
                        processes = System.Diagnostics.Process.GetProcessesByName("outlook")
                    Catch

                    End Try
                    If processes IsNot Nothing AndAlso processes.Count > 0 Then
                        Dim CurrentSession As Integer = System.Diagnostics.Process.GetCurrentProcess().SessionId
                        For Each p As Process In processes
                            If p.SessionId = CurrentSession Then
                                Try
                                    p.Kill()
                                Catch

                                End Try
                            End If
                        Next
                    End If
                End If

                Return Nothing
            End If

            ' An Outlook started through automation may have no explorer window. In that case one
            ' is opened on the default folder the caller passed.
            oExplorer = oOutlook.ActiveExplorer
            Try
                If oExplorer Is Nothing Then

                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not find an Active Explorer. Try go get Default Folder through MAPI", Nothing)
                    Catch

                    End Try
                    Dim oFolder As Object = oOutlook.GetNamespace("MAPI").GetDefaultFolder(oDefaultFolder)
                    oFolder.Display()
                    oExplorer = oFolder.GetExplorer
                    Try
                        oExplorer.Activate()
                    Catch

                    End Try
                    ' Polls up to 10 times at 100 ms, about one second in total, for Outlook to
                    ' report the new explorer as active, calling FWDoEvents between sleeps.
                    Dim nCounter As Integer = 10
                    Do While oOutlook.ActiveExplorer Is Nothing AndAlso nCounter > 0
                        FWDoEvents()
                        Threading.Thread.Sleep(100)
                        nCounter -= 1
                    Loop

                    Try
                        If oOutlook.ActiveExplorer Is Nothing Then
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not find a default explorer after 10 attempts", Nothing)
                        End If
                    Catch

                    End Try

                End If
            Catch
                'moved kill here, since the last resort
                If DoKill = False Then
                    ' Any failure while opening the explorer kills in-session Outlook processes
                    ' when Outlook was not running at the start. oExplorer may then still be
                    ' Nothing, which the Finally block handles.
                    Try
                        processes = System.Diagnostics.Process.GetProcessesByName("outlook")
                    Catch

                    End Try
                    If processes IsNot Nothing AndAlso processes.Count > 0 Then
                        Dim CurrentSession As Integer = System.Diagnostics.Process.GetCurrentProcess().SessionId
                        For Each p As Process In processes
                            If p.SessionId = CurrentSession Then
                                Try
                                    p.Kill()
                                Catch

                                End Try
                            End If
                        Next
                    End If
                End If
            End Try

            If oExplorer IsNot Nothing Then
                Try
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to Activate the selected Explorer", Nothing)
                    Catch

                    End Try
                    ' With bActivateFolder, the explorer is activated when none is active, or when
                    ' the active explorer's current folder differs from the requested default
                    ' folder by EntryID. Without it, the explorer is activated only when none is
                    ' active. Only an explicit activation leads to BringToFore below.
                    If bActivateFolder Then
                        If oOutlook.ActiveExplorer Is Nothing Then
                            oExplorer.Activate()
                            bActivatedExplorer = True
                        Else
                            Dim oPreviousActiveFolder As Object = oOutlook.GetNamespace("MAPI").GetDefaultFolder(oDefaultFolder)
                            If oPreviousActiveFolder.EntryID <> oOutlook.ActiveExplorer.CurrentFolder.EntryID Then
                                oExplorer.Activate()
                                bActivatedExplorer = True
                            End If
                        End If
                    Else
                        If oOutlook.ActiveExplorer Is Nothing Then
                            oExplorer.Activate()
                            bActivatedExplorer = True
                        End If

                    End If

                Catch eActivate As Exception
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not Activate explorer", eActivate)
                    Catch

                    End Try
                End Try
            End If

            If oExplorer IsNot Nothing Then
                If bActivatedExplorer Then
                    Try
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to bring activated Explorer to the fore", Nothing)
                        Catch

                        End Try
                        BringToFore(oExplorer)
                    Catch eFore As Exception
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not bring Activated explorer to the fore", eFore)
                        Catch

                        End Try
                    End Try
                End If
            End If

            Try
                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Brought activated Explorer to the fore", Nothing)
            Catch

            End Try


            FWDoEvents()
            Try
                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Re-rendered Framework", Nothing)
            Catch

            End Try

            If oOutlook Is Nothing Then
                'moved kill here, since the last resort
                If DoKill = False Then
                    Try
                        processes = System.Diagnostics.Process.GetProcessesByName("outlook")
                    Catch

                    End Try
                    If processes IsNot Nothing AndAlso processes.Count > 0 Then
                        Dim CurrentSession As Integer = System.Diagnostics.Process.GetCurrentProcess().SessionId
                        For Each p As Process In processes
                            If p.SessionId = CurrentSession Then
                                Try
                                    p.Kill()
                                Catch

                                End Try
                            End If
                        Next
                    End If
                End If
            End If
        Catch

        Finally
            ' Having no explorer counts as failure. The application object is released and set to
            ' Nothing, so the method returns Nothing, and with DoKill False any in-session Outlook
            ' processes are killed.
            If oExplorer Is Nothing Then
                If oOutlook IsNot Nothing Then

                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oOutlook)
                    Catch

                    End Try
                    oOutlook = Nothing
                End If

                'moved kill here, since the last resort
                If DoKill = False Then
                    Try
                        processes = System.Diagnostics.Process.GetProcessesByName("outlook")
                    Catch

                    End Try
                    If processes IsNot Nothing AndAlso processes.Count > 0 Then
                        Dim CurrentSession As Integer = System.Diagnostics.Process.GetCurrentProcess().SessionId
                        For Each p As Process In processes
                            If p.SessionId = CurrentSession Then
                                Try
                                    p.Kill()
                                Catch

                                End Try
                            End If
                        Next
                    End If
                End If
            End If

            ' The explorer reference is released in every case, and only the application object
            ' goes back to the caller.
            If oExplorer IsNot Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(oExplorer)
                Catch

                End Try
                oExplorer = Nothing
            End If
        End Try

        'return
        Return oOutlook
    End Function

    ''' <summary>
    ''' Lets the user browse for Outlook.exe. CheckFileExists is False, so a typed name that does
    ''' not exist is returned as well, and the caller checks existence. On cancel, sOutlookPath
    ''' keeps its incoming value.
    ''' </summary>
    Public Shared Sub GetOutlookPath(ByRef sOutlookPath As String)
        Dim sReturnPath As String = String.Empty

        Dim fd1 As System.Windows.Forms.FileDialog = New System.Windows.Forms.OpenFileDialog
        fd1.CheckPathExists = True
        fd1.CheckFileExists = False
        fd1.FileName = "Outlook.exe"
        fd1.Filter = "Outlook.exe|Outlook.exe"

        If fd1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            sOutlookPath = fd1.FileName
        End If
        fd1.Dispose()
        fd1 = Nothing

    End Sub

    ''' <summary>
    ''' Brings the window behind an Outlook explorer or inspector, or behind any object with an Hwnd
    ''' or Handle member, to the foreground. Every failure is swallowed, so a window that cannot be
    ''' found simply stays where it is.
    ''' </summary>
    Public Shared Sub BringToFore(oWindow As Object)
        Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to cast item as IOleWindow", Nothing)
        Catch

        End Try

        ' Outlook explorers and inspectors can be cast to IOleWindow, whose GetWindow returns the
        ' native handle. Other objects are probed late-bound, first for Hwnd, then for Handle.
        Dim CurrentItem As OLEWindow.IOleWindow = TryCast(oWindow, OLEWindow.IOleWindow)
        Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to get hwnd", Nothing)
        Catch

        End Try
        Dim hwnd As IntPtr
        If CurrentItem IsNot Nothing Then
            Try
                CurrentItem.GetWindow(hwnd)
            Catch ex As Exception

            End Try
        Else
            Try
                hwnd = New IntPtr(CLng(oWindow.Hwnd))
            Catch
                hwnd = IntPtr.Zero
            End Try

            If hwnd = IntPtr.Zero Then
                Try
                    hwnd = oWindow.Handle
                Catch

                End Try
            End If
        End If

        Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "got hwnd " & hwnd.ToString, Nothing)
        Catch

        End Try
        Try
            ' Zero means no handle was found, and nothing is done.
            If hwnd.ToInt32 <> IntPtr.Zero.ToInt32 Then
                Try
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Check whether isiconic", Nothing)
                    Catch

                    End Try

                    ' A minimized window is restored with SW_RESTORE before it is brought forward.
                    If IsIconic(hwnd) Then
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "try to restore window", Nothing)
                        Catch

                        End Try
                        ShowWindow(hwnd, SW_RESTORE)

                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "try to set foreground", Nothing)
                        Catch

                        End Try

                    End If
                    Dim pid As Integer = 0
                    Dim tid As Integer = 0
                    Try
                        ' Windows limits which threads may change the foreground window. Attaching
                        ' the target window's thread input to this thread around
                        ' SetForegroundWindow lets the call take effect, and detaching afterwards
                        ' separates the input queues again. A zero thread id skips both the attach
                        ' and the detach.
                        tid = GetWindowThreadProcessId(hwnd, pid)
                    Catch

                    End Try
                    If tid <> 0 Then
                        AttachThreadInput(Convert.ToUInt32(tid), GetCurrentThreadId(), True)
                    End If
                    SetForegroundWindow(hwnd)
                    If tid <> 0 Then
                        AttachThreadInput(Convert.ToUInt32(tid), GetCurrentThreadId(), False)
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "BringToFore end", Nothing)
        Catch

        End Try

    End Sub
End Class
