' Shared helpers on the Globals class that keep per-folder copies of a local sam.ini in step, read
' and cache the Adobe Reader protected-mode registry setting, find the DataRow under a drag or
' drop, refresh a document's stored text, and insert diary attachment records. UpdateDocumentText
' reads the stored row for a track reference, fetches a decrypted copy through DocumentProcessor
' into msEvlavelTempFolderPath when Azure blob storage is on, extracts the text and writes it back
' only if it changed. InsertDiaryAttachment packs every value into one XML string for a single
' database statement. The setting and lookup properties load on first read and keep the value in
' shared fields for the process; only FeeTypes can be forced to reload.
Imports System.Net.NetworkInformation
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Security.AccessControl
Imports EvlavelData
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports KHAzureFunctions
Imports System.ServiceModel
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports KHNetworkSecurity

Partial Public Class Globals

    Public Shared Event ShowTemporaryMessage As ShowTemporaryMessageEventHandler
    Public Shared Event LogonAzureHandler As LogonAzureHandlerEventHandler

    ''' <summary>
    ''' Maps a target folder to whether its sam.ini is known to match the local one; a True entry
    ''' makes BringLocalSamUpToDate skip that folder for good, while a False entry is checked again
    ''' on the next call.
    ''' </summary>
    Private Shared moLocalSamUpToDate As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Holds either a folder or a full path to sam.ini; BringLocalSamUpToDate appends "sam.ini"
    ''' when the text lacks "\sam.ini" and can rewrite this field in place.
    ''' </summary>
    Public Shared LocalFrameworkSAM As String
    Private Shared WithEvents dtNewMatterSelected As System.Windows.Forms.Timer
    Private Shared msEvlavelTempFolderPath As String

    ''' <summary>
    ''' Raises the shared LogonAzureHandler event, so code outside the handlers' own classes can set
    ''' off whatever has subscribed.
    ''' </summary>
    Public Shared Sub RaiseLogonAzureHandler()
        RaiseEvent LogonAzureHandler()
    End Sub

    ''' <summary>
    ''' Copies the local sam.ini into sLocation when the target is missing or its text differs, and
    ''' records the outcome per folder. Nothing happens while LocalFrameworkSAM is empty. Only fixed
    ''' drives are handled; for any other drive type the map is left untouched, so the folder is
    ''' looked at again next time.
    ''' </summary>
    Public Shared Sub BringLocalSamUpToDate(ByVal sLocation As String)
        If Not String.IsNullOrEmpty(LocalFrameworkSAM) Then
            Dim bUpToDate As Boolean = False

            If moLocalSamUpToDate.ContainsKey(sLocation) Then
                bUpToDate = moLocalSamUpToDate(sLocation)
            End If

            If Not bUpToDate Then
                Try
                    Dim sTargetFile As String = Path.Combine(sLocation, "sam.ini")
                    Dim oDrive As New DriveInfo(Path.GetPathRoot(sTargetFile))
                    If oDrive.DriveType = DriveType.Fixed Then
                        If File.Exists(sTargetFile) Then
                            ' The test ignores case, so "C:\Fw" becomes "C:\Fw\sam.ini" while
                            ' "C:\Fw\SAM.INI" is kept as it is; the field itself is updated, so
                            ' later calls skip this step.
                            If LocalFrameworkSAM.IndexOf("\sam.ini", 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                                LocalFrameworkSAM = Path.Combine(LocalFrameworkSAM, "sam.ini")
                            End If
                            Dim sLocalText As String = File.ReadAllText(LocalFrameworkSAM)
                            Dim sTargetText As String = File.ReadAllText(sTargetFile)
                            ' Whole-file text equality, so any difference, even whitespace or line
                            ' endings, leads to a copy.
                            If sLocalText = sTargetText Then
                                bUpToDate = True
                            End If
                        End If

                        If Not bUpToDate Then
                            ' The suffix rule is applied again here because the normalising above
                            ' only runs when the target file exists; with no target,
                            ' LocalFrameworkSAM may still be a bare folder.
                            NetworkSecurity.FileCopy(If(LocalFrameworkSAM.IndexOf("\sam.ini", 0, StringComparison.CurrentCultureIgnoreCase) < 0, Path.Combine(LocalFrameworkSAM, "sam.ini"), LocalFrameworkSAM), sTargetFile, True)
                            ' The folder is marked current straight after the copy without reading
                            ' the target back.
                            bUpToDate = True
                        End If

                        If Not moLocalSamUpToDate.ContainsKey(sLocation) Then
                            moLocalSamUpToDate.Add(sLocation, bUpToDate)
                        Else
                            moLocalSamUpToDate(sLocation) = bUpToDate
                        End If
                    End If
                Catch
                    ' Any read, copy or drive failure records False so the folder is tried again
                    ' on the next call.
                    If Not moLocalSamUpToDate.ContainsKey(sLocation) Then
                        moLocalSamUpToDate.Add(sLocation, False)
                    Else
                        moLocalSamUpToDate(sLocation) = False
                    End If
                End Try
            End If
        End If
    End Sub

#Region "Adobe Protected Mode"

    ''' <summary>
    ''' Cache for AdobeProtectedMode: "0" or "1" once worked out, anything else means not yet read.
    ''' </summary>
    Private Shared msAdobeProtectedMode As String
    ''' <summary>
    ''' Reads HKCU\Software\Adobe\Acrobat Reader, uses its DC subkey or else the highest numeric
    ''' version subkey, then reads Privileged\bProtectedMode. Returns True only when that value
    ''' converts to 1. A missing key at any level gives False, and each finishing path stores "0" or
    ''' "1" so the registry is read once.
    ''' </summary>
    Private Shared ReadOnly Property AdobeProtectedMode() As Boolean
        Get
            Dim oAdobeKey As RegistryKey
            Dim oDCKey As RegistryKey
            Dim SubKeyNames() As String
            Dim Vers As String
            Dim v As Decimal

            If msAdobeProtectedMode = "0" Then
                Return False
            ElseIf msAdobeProtectedMode = "1" Then
                Return True
            Else

                oAdobeKey = Nothing
                oDCKey = Nothing

                'try Reader sub key first
                Try
                    ' Each step reuses oAdobeKey, so once a level is missing (Nothing) the later
                    ' steps are skipped by their Nothing checks.
                    oAdobeKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadSubTree)
                Catch
                End Try

                If Not oAdobeKey Is Nothing Then
                    Try
                        oAdobeKey = oAdobeKey.OpenSubKey("Adobe", RegistryKeyPermissionCheck.ReadSubTree)
                    Catch
                    End Try
                End If

                If Not oAdobeKey Is Nothing Then
                    Try
                        oAdobeKey = oAdobeKey.OpenSubKey("Acrobat Reader", RegistryKeyPermissionCheck.ReadSubTree)
                    Catch
                    End Try

                End If


                If Not oAdobeKey Is Nothing Then
                    Try
                        oDCKey = oAdobeKey.OpenSubKey("DC", RegistryKeyPermissionCheck.ReadSubTree)
                    Catch
                    End Try

                    ' Fallback search: every subkey name is parsed with CDec and names that fail,
                    ' such as "XI", are ignored. With "10.0" and "11.0" the larger wins and is
                    ' opened. The test is strictly greater with v starting at 0, so a name that
                    ' parses to 0 or less is never picked.
                    If oDCKey Is Nothing Then
                        'Fallback for Reader version 10 or higher format nnn.nnn
                        Vers = String.Empty
                        v = 0
                        SubKeyNames = oAdobeKey.GetSubKeyNames
                        For Each s As String In SubKeyNames
                            Try
                                If CDec(s) > v Then
                                    Vers = s
                                    v = CDec(s)
                                End If
                            Catch 'ignore non-numeric version - is probably strange registry entry
                            End Try
                        Next
                        If Not String.IsNullOrEmpty(Vers) Then
                            Try
                                oDCKey = oAdobeKey.OpenSubKey(Vers, RegistryKeyPermissionCheck.ReadSubTree)
                            Catch
                            End Try
                        End If
                    End If

                End If

                If oDCKey Is Nothing Then
                    'older version so lets return false
                    msAdobeProtectedMode = "0"
                    Return False
                End If

                Try
                    ' oAdobeKey is reused here to hold the Privileged subkey, or Nothing if it is
                    ' absent.
                    oAdobeKey = oDCKey.OpenSubKey("Privileged", RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex As Exception
                End Try

                If oAdobeKey Is Nothing Then
                    msAdobeProtectedMode = "0"
                    Return False
                Else

                    'get ProtectedMode value
                    Try
                        ' A missing value defaults to "0", and a value that can't convert also
                        ' gives "0". A stored 2 becomes "2" and is then reset to "0" below, so
                        ' only exactly 1 counts as on.
                        msAdobeProtectedMode = CInt(oAdobeKey.GetValue("bProtectedMode", "0")).ToString
                    Catch
                        msAdobeProtectedMode = "0"
                    End Try

                    If msAdobeProtectedMode = "1" Then
                        Return True
                    Else
                        msAdobeProtectedMode = "0"
                        Return False
                    End If
                End If
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Climbs from the event's OriginalSource up the WPF visual tree until it reaches an element
    ''' whose DataContext is set; that nearest context alone decides the answer. A DevExpress
    ''' RowData is unwrapped to its Row, and a DataRowView to its DataRow. The result is True only
    ''' for a DataRow, and it stops with False on the first non-row context. e is late-bound, so any
    ''' object with OriginalSource works; a missing member, a failed cast or a failed GetParent call
    ''' returns False.
    ''' </summary>
    Public Shared Function IsTryingToDragOrDropOnDataRow(ByVal e As Object) As Boolean
        Dim o1 As Object = Nothing
        Dim odr As Object = Nothing
        Try
            o1 = e.OriginalSource
        Catch
            Return False
        End Try

        Do Until o1 Is Nothing
            odr = Nothing
            Try
                odr = o1.DataContext
            Catch
            End Try
            If odr IsNot Nothing Then
                Try
                    If TypeOf (odr) Is DevExpress.Xpf.Grid.RowData Then
                        Try
                            odr = CType(odr, DevExpress.Xpf.Grid.RowData).Row
                        Catch ex As Exception
                        End Try
                    End If
                    If TypeOf (odr) Is System.Data.DataRowView Then
                        Try
                            odr = CType(odr, System.Data.DataRowView).Row
                        Catch ex As Exception
                        End Try
                    End If
                    ' If unwrapping left Nothing, for example a RowData with no Row, the loop goes
                    ' on to the parent instead of deciding here.
                    If odr IsNot Nothing Then
                        If TypeOf (odr) IsNot System.Data.DataRow Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If

            Try
                ' GetParent returns Nothing at the root of the tree, which ends the loop with
                ' False.
                o1 = VisualTreeHelper.GetParent(CType(o1, DependencyObject))
            Catch
                Return False
            End Try
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Same walk and unwrapping rules as IsTryingToDragOrDropOnDataRow, but it returns the found
    ''' DataRow, or Nothing wherever that method returns False, so the two always agree.
    ''' </summary>
    Public Shared Function GetDraggedOrDroppedOnDataRow(ByVal e As Object) As DataRow
        Dim o1 As Object = Nothing
        Dim odr As Object = Nothing
        Try
            o1 = e.OriginalSource
        Catch
            Return Nothing
        End Try

        Do Until o1 Is Nothing
            odr = Nothing
            Try
                odr = o1.DataContext
            Catch
            End Try
            If odr IsNot Nothing Then
                Try
                    If TypeOf (odr) Is DevExpress.Xpf.Grid.RowData Then
                        Try
                            odr = CType(odr, DevExpress.Xpf.Grid.RowData).Row
                        Catch ex As Exception
                        End Try
                    End If
                    If TypeOf (odr) Is System.Data.DataRowView Then
                        Try
                            odr = CType(odr, System.Data.DataRowView).Row
                        Catch ex As Exception
                        End Try
                    End If
                    If odr IsNot Nothing Then
                        If TypeOf (odr) IsNot System.Data.DataRow Then
                            Return Nothing
                        Else
                            Return CType(odr, DataRow)
                        End If
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Try
                o1 = VisualTreeHelper.GetParent(CType(o1, DependencyObject))
            Catch
                Return Nothing
            End Try
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' Re-extracts the text of the file linked to a track reference and saves it through the
    ''' "SetDocumentText" statement, but only when it differs from the stored text. If the lookup
    ''' fails or finds no file, the method does nothing.
    ''' </summary>
    Public Shared Sub UpdateDocumentText(ByVal nTrackReference As Integer)
        Dim oP As OleDbParameter
        oP = New OleDbParameter("TrackReference", OleDbType.Integer)
        oP.Value = nTrackReference
        Dim aParams() As OleDbParameter = {oP}
        Dim sIMDocID As String = String.Empty
        Dim sCaseCode As String = String.Empty
        Dim sFilename As String = String.Empty
        Dim sDocumentText As String = String.Empty
        Dim ds As System.Data.DataSet = Nothing
        Dim sOldText As String '20170711

        Try
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDocumentText"), aParams, True)
            ' An empty result still reaches Rows(0) and throws, and a DBNull in a column can't
            ' convert to String; both land in the Catch, which clears every value so the file step
            ' below is skipped.
            If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing Then
                sFilename = ds.Tables(0).Rows(0).Item("FILENAME")
                ' IMDocID and CASECODE are optional columns; FILENAME and DocumentText must be
                ' present.
                If ds.Tables(0).Columns.Contains("IMDocID") Then
                    sIMDocID = ds.Tables(0).Rows(0).Item("IMDocID")
                Else
                    sIMDocID = String.Empty
                End If
                If ds.Tables(0).Columns.Contains("CASECODE") Then
                    sCaseCode = ds.Tables(0).Rows(0).Item("CASECODE")
                Else
                    sCaseCode = String.Empty
                End If
                sDocumentText = ds.Tables(0).Rows(0).Item("DocumentText")
            End If
        Catch
            sFilename = String.Empty
            sIMDocID = String.Empty
            sCaseCode = String.Empty
            sDocumentText = String.Empty
        Finally
            ' The dataset is disposed on both the success and failure paths before any file work
            ' starts.
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch
                End Try
                ds = Nothing
            End If
        End Try
        'if we've got something back then continue
        If Not String.IsNullOrEmpty(sFilename) AndAlso NetworkSecurity.FileExists(nTrackReference, 0, sFilename) Then

            'do not strip out line breaks and extra spaces as this is too onorous.

            'If we are using azure blob storage, the file will initially be encrypted and in the temp directory
            'we first have to decrypt and retrieve the file
            If UseAzureBlobStorage Then
                ' Builds the item for the encrypted blob with version 0 and a type taken from the
                ' extension in upper case without the dot, so "Letter.docx" gives "DOCX".
                ' sFilename is then replaced by the local copy's path, so the text extraction
                ' reads that copy.
                Dim DocItem As New NSDocItem
                DocItem.FilePath = sFilename
                DocItem.IMDocID = sIMDocID
                DocItem.MatterCode = sCaseCode
                DocItem.TrackReference = nTrackReference
                DocItem.Version = 0
                DocItem.Type = Path.GetExtension(sFilename).ToUpper.Replace(".", "") '20160408

                Dim sErrMsg As String = String.Empty
                sFilename = DocumentProcessor.SharedGetDocument(DocItem, True, msEvlavelTempFolderPath, sErrMsg)
            End If

            'store 20170711
            sOldText = sDocumentText

            '20180911 - don't actually strip out distinct paras that are joined by a carriage return in the doc. 
            'EG multiline address in a letter, each para should remain on its own line. in GetDocumentText.

            KHDocTextHandler.DocText.GetDocumentText(sFilename, False, sDocumentText)

            'compare 20170711 - only update the ones that have changed (either by addition or removal of blank lines or spaces)
            If sDocumentText <> sOldText Then

                ' Fresh parameters are built for the update: the track reference again, plus the
                ' new text as VarWChar with size -1, the same form used for the XML parameter in
                ' InsertDiaryAttachment.
                oP = New OleDbParameter("TrackReference", OleDbType.Integer)
                oP.Value = nTrackReference
                Dim op2 As OleDbParameter
                op2 = New OleDbParameter("DocumentText", OleDbType.VarWChar, -1)
                op2.Value = sDocumentText
                aParams = {oP, op2}

                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetDocumentText"), aParams, True)
            End If '20170711

        End If
    End Sub

    ''' <summary>
    ''' Builds one CreateDiaryAttachment XML element from the arguments, passes it as pXML to the
    ''' "CreateDiaryAttachment" statement, and returns the Path column of the first row returned. An
    ''' empty string comes back when the statement throws, returns no rows, or the Path value can't
    ''' be read.
    ''' </summary>
    Public Shared Function InsertDiaryAttachment(ByVal nActionID As Integer, _
                                                 ByVal nNextTrackReferenceNo As Integer, _
                                                 ByVal sCaseCode As String, _
                                                 ByVal sName As String, _
                                                 ByVal sDocument As String, _
                                                 ByVal sFile As String, _
                                                 ByVal sType As String, _
                                                 ByVal sDocClass As String, _
                                                 ByVal dDateEntered As Date, _
                                                 ByVal sEnteredBy As String, _
                                                 ByVal dLastAccessed As Date, _
                                                 ByVal sLastAccessedBy As String, _
                                                 ByVal sSystem As String, _
                                                 ByVal sDictationFile As String, _
                                                 ByVal sSource As String, _
                                                 ByVal nFees As Integer, _
                                                 ByVal nOutlay As Integer, _
                                                 ByVal sDocumentText As String) _
                                       As String

        'add the file to the diary attachment table
        Dim oP As OleDbParameter
        Dim aParams() As OleDbParameter
        Dim sSQLType As String = String.Empty
        Dim oDT As System.Data.DataTable

        'Set theFile Type variable
        If sType.ToUpper <> "FOL" Then
            'Try to determine a type for this item
            Try
                ' The type comes from the file's extension with the dot removed and case kept, so
                ' "memo.PDF" gives "PDF". A file with no extension gives an empty type, and any
                ' casing of "fol" always gives "FOL".
                sSQLType = IO.Path.GetExtension(sFile)
            Catch ex As Exception
            End Try

            'Remove any leading dot.
            If Not String.IsNullOrEmpty(sSQLType) AndAlso sSQLType.Substring(0, 1) = "." Then
                sSQLType = sSQLType.Substring(1) 'remove . from file type 20090312 
            End If
        Else
            sSQLType = "FOL"
        End If

        'Build the XML
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlRoot As Xml.XmlElement
        Dim oXmlAttrib As Xml.XmlAttribute
        Dim oXmlElement As Xml.XmlElement

        'root
        oXmlRoot = oXmlDoc.CreateElement("CreateDiaryAttachment")
        oXmlDoc.AppendChild(oXmlRoot)

        'attribs
        oXmlAttrib = oXmlDoc.CreateAttribute("diaryid")
        oXmlAttrib.Value = nActionID.ToString
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        ' The trackreference attribute is left out when the number is 0.
        If nNextTrackReferenceNo <> 0 Then
            oXmlAttrib = oXmlDoc.CreateAttribute("trackreference")
            oXmlAttrib.Value = nNextTrackReferenceNo.ToString
            oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)
        End If

        oXmlAttrib = oXmlDoc.CreateAttribute("name")
        oXmlAttrib.Value = sName
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("docname")
        oXmlAttrib.Value = sDocument
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("document")
        oXmlAttrib.Value = sFile
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("type")
        oXmlAttrib.Value = sSQLType
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("docclass")
        oXmlAttrib.Value = sDocClass
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("dateentered")
        ' Dates pass through GetUTCTime first and are then written as "yyyyMMdd HH:mm:ss" so the
        ' database side gets one fixed layout.
        oXmlAttrib.Value = Format(GetUTCTime(dDateEntered), "yyyyMMdd HH:mm:ss")
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("enterby")
        oXmlAttrib.Value = sEnteredBy
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("lastaccessed")
        oXmlAttrib.Value = Format(GetUTCTime(dLastAccessed), "yyyyMMdd HH:mm:ss")
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("lastaccessedby")
        oXmlAttrib.Value = sLastAccessedBy
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("system")
        ' Only "Y" in either case is kept as "Y"; null, empty and every other value become "N".
        If String.IsNullOrEmpty(sSystem) Then
            oXmlAttrib.Value = "N"
        Else
            If sSystem.ToUpper = "Y" Then
                oXmlAttrib.Value = "Y"
            Else
                oXmlAttrib.Value = "N"
            End If
        End If
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("dictationfile")
        ' Null, empty or "N" in either case are sent as an empty attribute; any other text, such
        ' as a file name, is passed through.
        If String.IsNullOrEmpty(sDictationFile) Then
            oXmlAttrib.Value = String.Empty
        Else
            If sDictationFile.ToUpper = "N" Then
                oXmlAttrib.Value = String.Empty
            Else
                oXmlAttrib.Value = sDictationFile
            End If
        End If
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        oXmlAttrib = oXmlDoc.CreateAttribute("source")
        oXmlAttrib.Value = sSource
        oXmlRoot.Attributes.SetNamedItem(oXmlAttrib)

        'added document text 20200211
        Try
            Dim sDocText As String = String.Empty
            ' moved to calling function to allow for azure retrieval and not just in lodge email
            sDocText = sDocumentText
            ' The documenttext child is added only for non-empty text; InnerText escapes markup
            ' characters so the text can't break the XML.
            If Not String.IsNullOrEmpty(sDocText) Then
                oXmlElement = oXmlDoc.CreateElement("documenttext")
                oXmlElement.InnerText = sDocText
                oXmlRoot.AppendChild(oXmlElement)
            End If
        Catch
        End Try

        'parameter
        oP = New OleDbParameter("pXML", OleDbType.VarWChar, -1)
        oP.Value = oXmlDoc.OuterXml
        aParams = {oP}

        'insert
        oDT = Nothing
        Try
            ' Statement errors are swallowed, leaving oDT as Nothing, which makes the method
            ' return an empty string.
            oDT = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CreateDiaryAttachment"), aParams, True)

        Catch 'ignore 
        End Try

        If oDT IsNot Nothing Then
            Try
                If oDT.Rows IsNot Nothing AndAlso oDT.Rows.Count > 0 Then
                    ' Returning from inside the Try still runs the Finally, so the table is
                    ' disposed. A DBNull Path fails the string conversion and is caught as an
                    ' empty string.
                    Return oDT.Rows(0).Item("Path")
                End If
            Catch
                Return String.Empty
            Finally
                If oDT IsNot Nothing Then
                    Try
                        oDT.Dispose()
                    Catch
                    End Try
                End If
            End Try
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Thin wrapper over the same extractor UpdateDocumentText uses, but it passes True as the
    ''' second argument where UpdateDocumentText passes False.
    ''' </summary>
    Public Shared Sub GetDocumentText(ByVal sFile As String, ByRef sDocumentText As String)
        KHDocTextHandler.DocText.GetDocumentText(sFile, True, sDocumentText)
    End Sub


#Region "Moved from RibbonEx"

    ''' <summary>
    ''' Raw setting text for SAM4LogLodgementsInDiary, Nothing until first read.
    ''' </summary>
    Private Shared msSAM4LogLodgementsInDiary As String

    ''' <summary>
    ''' Reads the setting once and stores "False" when it is missing or empty; the conversion
    ''' through SafeConvertBoolean still runs on each read.
    ''' </summary>
    Public Shared ReadOnly Property SAM4LogLodgementsInDiary() As Boolean

        Get
            If msSAM4LogLodgementsInDiary Is Nothing Then
                Dim sSetting As String = KHCommonControls.SharedProc.GetConfigurationSetting("SAM4LogLodgementsInDiary")
                If sSetting Is Nothing Then
                    msSAM4LogLodgementsInDiary = "False"
                ElseIf String.IsNullOrEmpty(sSetting) Then
                    msSAM4LogLodgementsInDiary = "False"
                Else
                    msSAM4LogLodgementsInDiary = sSetting
                End If
            End If

            Return SafeConvertBoolean(msSAM4LogLodgementsInDiary)
        End Get
    End Property

#End Region

#Region "Fee Types"

    ''' <summary>
    ''' Nullable cache, so "not read yet" differs from a stored False.
    ''' </summary>
    Private Shared mbExpInvoiceDateRequiredAtMatterSetup As Boolean?

    Public Shared ReadOnly Property ExpInvoiceDateRequiredAtMatterSetup() As Boolean
        Get
            If Not mbExpInvoiceDateRequiredAtMatterSetup.HasValue Then
                ' The setting is trimmed and lowered first, so " TRUE " counts the same as "true".
                Dim sSetting As String = KHCommonControls.SharedProc.GetConfigurationSetting("ExpInvoiceDateRequiredAtMatterSetup").Trim.ToLower
                ' In VB a string compared with Nothing by = treats Nothing as empty, so an empty
                ' setting lands here and caches False; the ElseIf below therefore only sees
                ' non-empty text.
                If sSetting = Nothing Then
                    mbExpInvoiceDateRequiredAtMatterSetup = False
                ElseIf Not String.IsNullOrEmpty(sSetting) Then
                    ' Only "1" or "true" turn the flag on; any other text caches False.
                    If sSetting = "1" Or sSetting = "true" Then
                        mbExpInvoiceDateRequiredAtMatterSetup = True
                    Else
                        mbExpInvoiceDateRequiredAtMatterSetup = False
                    End If
                End If
            End If
            Return If(mbExpInvoiceDateRequiredAtMatterSetup, False)
        End Get
    End Property

#End Region

#Region "Branch Sensitivity"

#Region "Update of branch code required"
    Private Shared moBranches As List(Of BranchItem)

    ''' <summary>
    ''' Loads all branches on first read and keeps that list for the life of the process, with no
    ''' reload.
    ''' </summary>
    Public Shared ReadOnly Property Branches() As List(Of BranchItem)
        Get
            If moBranches Is Nothing Then
                moBranches = BranchItem.GetAllBranches()
            End If

            Return moBranches
        End Get
    End Property

    ''' <summary>
    ''' Returns active branches plus the branch whose code equals sAlwaysIncludeCode, so an inactive
    ''' branch that is already assigned still shows. The query is deferred and runs against Branches
    ''' each time it is enumerated.
    ''' </summary>
    Public Shared Function ActiveBranches(Optional ByVal sAlwaysIncludeCode As String = "") As IEnumerable(Of BranchItem)
        Return From oItm In Branches.OfType(Of BranchItem)()
                Where oItm.Active OrElse oItm.Code = sAlwaysIncludeCode
    End Function

#End Region

#End Region

#Region "Fee Types"

#Region "Fee Code"

    Private Shared moFeeTypes As List(Of FeeTypeItem)

    ''' <summary>
    ''' Loads the fee types on first call, or again whenever bForce is True, replacing the cached
    ''' list.
    ''' </summary>
    Public Shared Function FeeTypes(Optional ByVal bForce As Boolean = False) As List(Of FeeTypeItem)
        If (moFeeTypes Is Nothing) Or bForce Then
            moFeeTypes = FeeTypeItem.GetAllTypes()
        End If

        Return moFeeTypes
    End Function

#End Region

#Region "Settings"

    Private Shared mbUseFeeTypes As Boolean?

    ''' <summary>
    ''' Cached on first read; a missing or empty setting gives False, and other text goes through
    ''' SafeConvertBoolean.
    ''' </summary>
    Public Shared ReadOnly Property UseFeeTypes() As Boolean
        Get
            If Not mbUseFeeTypes.HasValue Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("UseFeeTypes")

                If sValue = Nothing Then
                    mbUseFeeTypes = False
                ElseIf String.IsNullOrEmpty(sValue) Then
                    mbUseFeeTypes = False
                Else
                    mbUseFeeTypes = SafeConvertBoolean(sValue)
                End If

            End If
            Return If(mbUseFeeTypes, False)

        End Get
    End Property

    ''' <summary>
    ''' The caption follows UseFeeTypes: "Fee Amount" when fee types are on, "Estimated Fee"
    ''' otherwise.
    ''' </summary>
    Public Shared ReadOnly Property EstimatedFeeLabel() As String
        Get
            If UseFeeTypes Then
                Return "Fee Amount"
            Else
                Return "Estimated Fee"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same switch as EstimatedFeeLabel, with MatterLabel inserted, so "Matter" would give "Add
    ''' Matter Fee Amounts" when fee types are on.
    ''' </summary>
    Public Shared ReadOnly Property AddMatterEstimatedFeesLabel As String
        Get
            If UseFeeTypes Then
                Return "Add " & MatterLabel & " Fee Amounts"
            Else
                Return "Add " & MatterLabel & " Estimated Fees"
            End If

        End Get
    End Property

#End Region

#End Region

End Class
