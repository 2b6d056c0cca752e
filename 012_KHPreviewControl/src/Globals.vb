''' <summary>
''' The preview's shared helpers: its temp folders, safe file names, search terms, HTML text, file
''' deletion and the DevExpress PDF viewer, which is found and created by name so that the preview
''' also runs where DevExpress has no PDF viewer.
''' </summary>
Public Class Globals

    Private Shared msEvlavelTempFolderPath As String

    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            ' Builds LocalApplicationData\Evlavel\<run name>\Temp, falling back to the temp path.
            ' A failure returns "" and is not cached, so the next read tries again.
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then Return msEvlavelTempFolderPath
            Dim sDir As String = ""
            Try
                sDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try
            If sDir = "" Then
                Try
                    sDir = System.IO.Path.GetTempPath()
                Catch ex As Exception

                End Try
            End If
            Dim bExists As Boolean = False
            If sDir = "" Then Return "" ' we've had it (very unlikely)
            Try
                ' The trailing backslash is removed so that the "\" added at each step below does
                ' not double up.
                If Right(sDir, 1) = "\" Then
                    sDir = sDir.Substring(0, sDir.Length - 1)
                End If
            Catch ex As Exception

            End Try
            Try : bExists = System.IO.Directory.Exists(sDir) : Catch ex As Exception : End Try
            If bExists = False Then Return "" ' we've had it (very unlikely)

            ' So, we have a temp directory.  Carry on

            sDir &= "\Evlavel"
            Try
                If System.IO.Directory.Exists(sDir) = False Then
                    System.IO.Directory.CreateDirectory(sDir)
                End If
            Catch ex As Exception
                Return "" ' prob out of memory
            End Try

            sDir &= "\" & GetMyRunName()
            Try
                If System.IO.Directory.Exists(sDir) = False Then
                    System.IO.Directory.CreateDirectory(sDir)
                End If
            Catch ex As Exception
                Return ""
            End Try

            sDir &= "\" & "Temp"
            Try
                If System.IO.Directory.Exists(sDir) = False Then
                    System.IO.Directory.CreateDirectory(sDir)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelTempFolderPath = sDir

            Return sDir

        End Get
    End Property

    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String

        Dim sBase As String = EvlavelTempFolderPath
        Dim sFolder As String
        Dim sTest As String
        sTest = sBase
        ' The same folder tree under the roaming profile is found by swapping "\Local\" for
        ' "\Roaming\". Every subfolder there is deleted on every call, whatever bClear is.
        If sTest.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            Dim sReplace As String = sTest.Substring(sTest.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            sTest = sTest.Replace(sReplace, "\Roaming\")
            Try
                For Each sFolder In System.IO.Directory.GetDirectories(sTest)
                    Try
                        System.IO.Directory.Delete(sFolder, True) ' recursively
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            End Try
        End If

        If bClear Then
            Try
                For Each sFolder In System.IO.Directory.GetDirectories(sBase)
                    Try
                        System.IO.Directory.Delete(sFolder, True) ' recursively
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            End Try
        End If

        ' The new folder name is a GUID without hyphens, which is 32 hex characters. Callers must
        ' treat "" as "no folder was created".
        sFolder = sBase & "\" & System.Guid.NewGuid.ToString.Replace("-", "")
        Try
            System.IO.Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            Return ""
        End Try

        Return sFolder
    End Function

    Public Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        Dim nLen As Integer = sOrg.Length
        Dim i As Integer

        Dim sBit As String

        MakeFilePathEvenSafer = ""
        ' Whitelist: anything not listed becomes "_", and the length is kept. Worked example:
        ' "Smith & Co/2" gives "Smith _ Co_2".
        For i = 1 To nLen

            sBit = sOrg.Substring(i - 1, 1)
            Select Case True
                Case (sBit >= "a" And sBit <= "z")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit >= "A" And sBit <= "Z")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit >= "0" And sBit <= "9")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit = "#")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit = "$")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit = "@")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit = " ")
                    MakeFilePathEvenSafer &= sBit
                Case (sBit = ".")
                    MakeFilePathEvenSafer &= sBit
                Case Else
                    MakeFilePathEvenSafer &= "_"
            End Select

        Next i

    End Function

    Public Shared Function SplitSearchStrings(ByVal sSearchText As String) As List(Of String)
        ' take out the quoted strings that have a space inside and mark them temporarily
        Dim colRes As New List(Of String)

        ' Null or blank input returns Nothing, not an empty list, so callers must check for
        ' Nothing.
        If String.IsNullOrEmpty(sSearchText) Then Return Nothing

        If sSearchText.Trim = "" Then Return Nothing

        Dim nStart As Integer
        Dim nEnd As Integer
        Dim sNewBit As String
        Dim sTailBit As String

        nStart = sSearchText.IndexOf("""")
        Do While nStart > -1
            nEnd = sSearchText.IndexOf("""", nStart + 1)
            ' if we don't find the closing quotes, there's no hope
            If nEnd = -1 Then Exit Do
            ' Spaces inside a quoted phrase are swapped for ***SP*** so the later split on spaces
            ' keeps the phrase together. Worked example: smith "road traffic" 2019 gives smith,
            ' road traffic and 2019.
            sNewBit = sSearchText.Substring(0, nStart + 1) & sSearchText.Substring(nStart + 1, nEnd - nStart - 1).Replace(" ", "***SP***")
            sTailBit = sSearchText.Substring(nEnd)
            nEnd = sNewBit.Length
            sSearchText = sNewBit & sTailBit
            nStart = sSearchText.IndexOf("""", nEnd + 1)
        Loop

        sSearchText = sSearchText.Replace("""", " ")

        Dim sPieces() As String = sSearchText.Split(" ")
        Dim i As Integer
        For i = 0 To sPieces.Length - 1
            sSearchText = sPieces(i)
            If Not String.IsNullOrEmpty(sSearchText) Then
                If sSearchText.Trim <> "" Then
                    ' Any literal ***SP*** in the user's own text is also turned into a space
                    ' here.
                    colRes.Add(sSearchText.Replace("***SP***", " "))
                End If
            End If
        Next i

        Return colRes


    End Function

    Public Shared Function HTMLEncode(ByVal sOriginal As String) As String
        Dim sEncoded As String = ""
        Dim sBit As String = ""
        If String.IsNullOrEmpty(sOriginal) Then Return ""
        Dim i As Integer
        For i = 0 To sOriginal.Length - 1
            sBit = sOriginal.Substring(i, 1)
            Select Case True
                Case (sBit >= "a" And sBit <= "z")
                    sEncoded &= sBit
                Case (sBit >= "A" And sBit <= "Z")
                    sEncoded &= sBit
                Case (sBit >= "0" And sBit <= "9")
                    sEncoded &= sBit
                Case (sBit = " ")
                    sEncoded &= sBit
                Case (sBit = ".")
                    sEncoded &= sBit
                Case (sBit = ",")
                    sEncoded &= sBit
                Case (sBit = "(")
                    sEncoded &= sBit
                Case (sBit = ")")
                    sEncoded &= sBit
                Case (sBit = "+")
                    sEncoded &= sBit
                Case (sBit = "-")
                    sEncoded &= sBit
                Case (sBit = "=")
                    sEncoded &= sBit
                Case (sBit = "#")
                    sEncoded &= sBit
                Case (sBit = "$")
                    sEncoded &= sBit
                ' "£" is passed through as-is, so the page that receives this text needs an
                ' encoding that can carry it.
                Case (sBit = "£")
                    sEncoded &= sBit
                Case (sBit = "!")
                    sEncoded &= sBit
                Case (sBit = "?")
                    sEncoded &= sBit
                Case Else
                    ' Each UTF-16 code unit outside the kept set becomes a decimal entity. Worked
                    ' example: "&" becomes "&#38;". A character outside the basic plane comes out
                    ' as two entities.
                    sEncoded &= "&#" & AscW(sBit).ToString & ";"

            End Select
        Next i
        ' special processing
        sEncoded = sEncoded.Replace("&#13;&#10;", "<br>")
        sEncoded = sEncoded.Replace("&#13;", "<br>")
        sEncoded = sEncoded.Replace("&#10;", "<br>")
        ' The Unicode replacement character (65533) is shown as a space.
        sEncoded = sEncoded.Replace("&#65533;", " ")

        Return sEncoded

    End Function

    ''' <summary>
    ''' An error from Exists counts as the file being missing. Attributes are reset first so that
    ''' read-only files can be deleted, and errors from Delete reach the caller.
    ''' </summary>
    Public Shared Sub DeleteFileHard(ByVal sFile As String)
        Dim bExists As Boolean = False
        Try
            bExists = IO.File.Exists(sFile)
        Catch
        End Try
        If bExists Then
            Try
                IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
            Catch
            End Try
            IO.File.Delete(sFile)
        End If
    End Sub

    Public Shared Function GetMyRunName() As String
        ' The process name up to its first dot, so "DorreRa.vshost" gives "DorreRa".
        Dim sName As String = System.Diagnostics.Process.GetCurrentProcess().ProcessName
        If sName.IndexOf(".") > -1 Then sName = sName.Substring(0, sName.IndexOf("."))
        Return sName
    End Function

    Private Const DevExpressViewerTypeName As String = "DevExpress.Xpf.PdfViewer.PdfViewerControl"
    Private Shared mbDevExpressViewerChecked As Boolean = False
    Private Shared moDevExpressViewerType As Type = Nothing

    ''' <summary>
    ''' The DevExpress PDF viewer control's type, looked up once: among the loaded assemblies, then in
    ''' its own assembly beside the program. Nothing where it is not installed.
    ''' </summary>
    Public Shared ReadOnly Property DevExpressViewerType As Type
        Get
            If mbDevExpressViewerChecked = False Then
                mbDevExpressViewerChecked = True
                For Each oAssembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    Try
                        moDevExpressViewerType = oAssembly.GetType(DevExpressViewerTypeName, False)
                    Catch
                    End Try
                    If moDevExpressViewerType IsNot Nothing Then Exit For
                Next
                If moDevExpressViewerType Is Nothing Then
                    Try
                        moDevExpressViewerType = Type.GetType(DevExpressViewerTypeName & ", DevExpress.Xpf.PdfViewer.v14.1", False)
                    Catch
                    End Try
                End If
            End If
            Return moDevExpressViewerType
        End Get
    End Property

    Public Shared ReadOnly Property HasDevExpressViewer As Boolean
        Get
            Return DevExpressViewerType IsNot Nothing
        End Get
    End Property

    ''' <summary>A new DevExpress PDF viewer control; only where HasDevExpressViewer.</summary>
    Public Shared Function CreateDevExpressViewer() As Object
        Return Activator.CreateInstance(DevExpressViewerType)
    End Function

End Class
