Imports System.IO

Namespace MsgReader

    ''' <summary>
    ''' Reads an Outlook message (.msg, and a template .oft, which has the same format) or an e-mail
    ''' (.eml) and gives its body as an HTML page. The work is done by the MsgReader package: the
    ''' message is extracted into the folder TempGuid under the system temp folder, with its inline
    ''' images and attachments, which the page refers to.
    ''' </summary>
    Public Class MsgReader

        ''' <summary>With True (the callers' setting) the page begins with the sender, recipients, date and subject.</summary>
        Public Property IncludeHeader As Boolean = True

        ''' <summary>The extraction folder, relative to the system temp folder, e.g. KHPTSF\ab12.</summary>
        Public Property TempGuid As String = Guid.NewGuid.ToString("N")

        ''' <summary>The body of the loaded message as HTML; empty until LoadFile.</summary>
        Public Property HTMLBody As String = String.Empty

        Private mbNoLDAP As Boolean

        ''' <summary>
        ''' Addresses are shown as the message holds them: the package looks nothing up in a directory,
        ''' so this only records the caller's choice.
        ''' </summary>
        Public Sub NoLDAP(ByVal bNoLDAP As Boolean)
            Me.mbNoLDAP = bNoLDAP
        End Sub

        ''' <summary>
        ''' Loads the message and fills HTMLBody. Errors (a missing file, a file that is no message)
        ''' reach the caller.
        ''' </summary>
        Public Sub LoadFile(ByVal sFile As String)
            Dim sFolder As String = Path.Combine(Path.GetTempPath, Me.TempGuid.Replace("\", Path.DirectorySeparatorChar), Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(sFolder)
            Dim oReader As New Global.MsgReader.Reader()
            If Not Me.IncludeHeader Then
                Using oStream As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Me.HTMLBody = oReader.ExtractMsgEmailBody(oStream, Global.MsgReader.ReaderHyperLinks.None, "text/html; charset=utf-8", False, False)
                End Using
                Exit Sub
            End If
            ' The package takes only the extensions .msg and .eml; a template is read as the message it is.
            Dim sExtension As String = Path.GetExtension(sFile).ToLower
            If sExtension <> ".msg" AndAlso sExtension <> ".eml" Then
                Dim sCopy As String = Path.Combine(sFolder, Path.GetFileNameWithoutExtension(sFile) & ".msg")
                File.Copy(sFile, sCopy, True)
                sFile = sCopy
            End If
            Dim aFiles() As String = oReader.ExtractToFolder(sFile, sFolder, Global.MsgReader.ReaderHyperLinks.None)
            ' The package reports a file it cannot read through its error message, not an exception.
            If aFiles Is Nothing OrElse aFiles.Length = 0 OrElse Not String.IsNullOrEmpty(oReader.GetErrorMessage()) Then
                Throw New InvalidDataException(oReader.GetErrorMessage())
            End If
            ' The first file is the body; a text body is shown as preformatted text.
            Dim sBody As String = File.ReadAllText(aFiles(0))
            If Path.GetExtension(aFiles(0)).ToLower = ".txt" Then
                sBody = "<html><body><pre>" & System.Net.WebUtility.HtmlEncode(sBody) & "</pre></body></html>"
            End If
            Me.HTMLBody = sBody
        End Sub

    End Class

End Namespace
