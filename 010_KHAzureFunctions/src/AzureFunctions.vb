' Wraps Azure blob storage work for one account, deleting, checking, downloading, uploading and
' re-tagging block blobs and checking or creating containers, in Shared methods that report
' through AzureResult rather than throwing. Every public routine rebuilds its connection string
' from AccountName, AccountKey and BlobEndpoint, so these must be set first. The blob routines
' walk one chain: parse the account, create a client, take a container reference, check the
' container on the service, take a blob reference and, for lookups, retry once with the
' extension's case flipped. Upload stores the source's write time as "LastModified" metadata,
' which GetDocumentFileTime reads back.
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Microsoft.WindowsAzure.Storage.Blob
Imports System.IO
Imports System.Windows.Input

''' <summary>
''' All members are Shared and the class keeps no instance state, so the three properties act as
''' process-wide settings. Each call reads them once, when it builds its connection string, so
''' changing them affects later calls and not one already past that step.
''' </summary>
Public Class AzureFunctions

#Region "Properties"
    ''' <summary>
    ''' Inserted verbatim, with no escaping, into the connection string built on each call, so a
    ''' value containing ";" changes how Parse splits the string. Whatever Parse rejects is reported
    ''' by the routines as AccountCreationFailure with the exception in Ex.
    ''' </summary>
    Public Shared Property AccountName As String
    ''' <summary>
    ''' The key travels only inside that connection string; the class keeps no other copy, and the
    ''' storage library uses it to sign each request.
    ''' </summary>
    Public Shared Property AccountKey As String

    ''' <summary>
    ''' When set (a local storage emulator, e.g. http://127.0.0.1:10000/devstoreaccount1), the
    ''' connection string names this blob endpoint; when empty it names the public Azure cloud.
    ''' </summary>
    Public Shared Property BlobEndpoint As String
#End Region

#Region "Helper Routines"

    ''' <summary>
    ''' Picks one of two connection-string shapes by BlobEndpoint alone. Nothing or an empty string
    ''' gives the public-cloud form: HTTPS, with the blob address derived from AccountName and the
    ''' core.windows.net suffix. Any other value is placed after BlobEndpoint= as given, so the blob
    ''' address is that URL with its own scheme, and DefaultEndpointsProtocol=http only matters for
    ''' services without an explicit endpoint. No value is checked here; problems show up in the
    ''' callers' Parse step or at the first request.
    ''' </summary>
    Private Shared Function BuildConnectionString() As String
        If String.IsNullOrEmpty(BlobEndpoint) Then
            Return String.Format("DefaultEndpointsProtocol=https;AccountName={0};AccountKey={1};EndpointSuffix=core.windows.net", AccountName, AccountKey)
        End If
        Return String.Format("DefaultEndpointsProtocol=http;AccountName={0};AccountKey={1};BlobEndpoint={2}", AccountName, AccountKey, BlobEndpoint)
    End Function

    ''' <summary>
    ''' Any exception, such as a network or authorization failure, is passed on to the caller, so
    ''' "container missing" stays distinct from "check failed".
    ''' </summary>
    Private Shared Function CloudBlobContainerExists(oC As CloudBlobContainer) As Boolean
        Return oC.Exists()
    End Function

    ''' <summary>
    ''' For blobs, a failed check reads as "not found" and sends callers into the
    ''' alternate-case lookup.
    ''' </summary>
    Private Shared Function blockBlobExists(oB As CloudBlockBlob) As Boolean
        Try
            Return oB.Exists()
        Catch
        End Try
        Return False
    End Function

#End Region

#Region "Azure Document Routines"

    ''' <summary>
    ''' Deletes one block blob together with its snapshots. The blob is located as in
    ''' DocumentExistsInAzure, exact name first and then the one alternate-case name, and Delete
    ''' runs against whichever reference was found, so a request for "scan.pdf" can delete
    ''' "scan.PDF". When neither name exists, or building or checking the alternate throws, the
    ''' method returns without deleting and without setting ErrorCode or Ex, so the caller receives
    ''' the result as it was constructed.
    ''' </summary>
    Public Shared Function DeleteAzureDocument(ByVal AzureFileName As String,
                                               ByVal AzureContainerName As String) As AzureResult
        Dim oResult As AzureResult

        ' One result object per call: every early Return hands back this instance with ErrorCode
        ' set at the failing step and Ex set only where an exception was caught.
        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            ' nTries is set to 3 but never decremented: each pass either leaves with Exit While
            ' after Parse succeeds or returns from the method when it throws, so Parse runs
            ' exactly once. The same shape is used for the client and container steps below and in
            ' the other routines of this class.
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            ' A guard for oQ still being unset after the loop; it is reported as
            ' AccountCreationFailure with no Ex, since no exception was caught on this path.
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                ' This is the first request that reaches the service; the account, client and
                ' reference above are built locally. A wrong key or an unreachable service is
                ' therefore reported here as BlobContainerExistenceFailure, with the exception in Ex.
                If Not CloudBlobContainerExists(oC) Then
                    ' A container the service reports as absent gives
                    ' BlobContainerExistenceFailure with Ex left empty, while a check that throws
                    ' gives the same code with Ex set; Ex is the only way for a caller to tell the
                    ' two apart. The same split holds in every routine that stops on a missing
                    ' container.
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            'access file
            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                ' When the exact name is not found, one alternate is tried that flips the case of
                ' the extension only, keeping the base name as typed: "scan.pdf" becomes
                ' "scan.PDF" and "scan.PDF" becomes "scan.pdf". Path.GetExtension keeps the dot,
                ' so Substring removes just the extension's characters: for "scan.pdf", length 8
                ' minus 4 keeps "scan". A name without an extension yields an empty sExtension,
                ' which equals its own lower case, so the alternate is the original name and the
                ' second check simply repeats the first.
                If Not (bExists) Then
                    Try
                        ' The extension is taken from AzureFileName, so a name with folder parts
                        ' such as "docs/scan.pdf" still yields ".pdf", while "docs.v2/scan" yields
                        ' none, because GetExtension looks only after the last slash.
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        ' An extension with no letters, such as ".001", equals both its lower- and
                        ' upper-case forms and lands in this first branch, giving an alternate
                        ' identical to the original name.
                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                ' In this method a failure to build the alternate reference, or an
                                ' alternate that does not exist, returns with no ErrorCode or Ex
                                ' set; the other lookups in the class report BlockBlobFailure or
                                ' BlockBlobExistenceFailure at the same points.
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                ' Exit Try leaves the Try that holds the alternate lookup, not the
                                ' method: control falls past the End If to the Delete below, with
                                ' oBlockBlob now referring to the alternate name.
                                Exit Try
                            End If
                            Return oResult

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            Return oResult

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            Return oResult

                        End If
                    Catch ex As Exception

                        Return oResult
                    End Try

                End If

            Catch ex As Exception
                Return oResult
            End Try

            Try
                ' IncludeSnapshots removes the base blob and all of its snapshots in one call; the
                ' service refuses to delete a blob that has snapshots unless the request says what
                ' to do with them. A failure here is reported as BlockBlobFailure without Ex, so
                ' the service's message is not passed on.
                oBlockBlob.Delete(DeleteSnapshotsOption.IncludeSnapshots)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End Try

        Catch ex As Exception
            ' Any exception that escapes the per-step handlers is reported as Unhandled with its
            ' exception, so this routine hands every outcome back through the result instead of
            ' throwing.
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Answers whether a blob exists without reading its content: success leaves the result as
    ''' constructed, and BlockBlobExistenceFailure means neither the exact name nor its
    ''' alternate-case name was found. Because blockBlobExists turns any error into "not found", a
    ''' failure between the container check and the blob check is also reported as
    ''' BlockBlobExistenceFailure, not as a connection problem, and Ex stays empty in that case.
    ''' </summary>
    Public Shared Function DocumentExistsInAzure(ByVal AzureFileName As String,
                                                 ByVal AzureContainerName As String) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                ' The lookup routines never create a missing container; only
                ' UploadDocumentToAzure, UpdateDocumentMetadataToAzure and
                ' GetOrCreateAzureContainer do.
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            'access file
            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                ' Same one-alternate lookup as in DeleteAzureDocument, but here every dead end
                ' sets a code: BlockBlobFailure when the alternate reference cannot be built,
                ' BlockBlobExistenceFailure when neither name exists or the extension mixes cases.
                If Not (bExists) Then
                    Try
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                ' Exit Try skips the failure code below; control runs on to the
                                ' final Return with the result untouched, which is how a found
                                ' alternate is reported as success.
                                Exit Try
                            End If

                            ' Neither the exact nor the alternate name exists; Ex stays empty
                            ' because blockBlobExists does not pass errors on.
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        End If
                    Catch ex As Exception
                        ' Errors while working out the alternate name end here with
                        ' BlockBlobExistenceFailure but without Ex, whereas the outer Catch below
                        ' keeps the exception.
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return oResult
                    End Try

                End If

            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Downloads the blob to DownloadFilePath joined with DownloadFileName, but only when the
    ''' blob's last-modified time is unknown, the local file is missing, or the local file's last
    ''' write time is earlier than the blob's. After a download the local write and creation times
    ''' are set from the blob, which lets the next call skip an unchanged blob. A skipped download
    ''' returns the result without a code, as a completed one does, so the result alone does not say
    ''' whether bytes were transferred.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(ByVal AzureFileName As String,
                                                            ByVal AzureContainerName As String,
                                                            ByVal DownloadFilePath As String,
                                                            ByVal DownloadFileName As String) As AzureResult
        Dim oResult As AzureResult

        oResult = New AzureResult

        Dim cur As Cursor = Nothing

        ' The previous override is kept in cur and the wait cursor is shown for the whole call;
        ' the Finally at the end restores cur on every exit, including each early Return inside
        ' the main Try. Both cursor accesses sit in empty Catches so a failure to change the
        ' cursor never stops the download itself.
        Try
            ' Update the Cursor
            cur = Mouse.OverrideCursor
            Mouse.OverrideCursor = Cursors.Wait
        Catch
        End Try

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                ' A missing container stops here, before any local file is looked at, so an
                ' existing local copy is left as it is.
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            'access file
            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                ' Same alternate-case lookup as DocumentExistsInAzure. If the alternate is found,
                ' the download reads that blob while the local name still comes from
                ' DownloadFileName, so the local file does not take the blob's case.
                If Not (bExists) Then
                    Try
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        End If
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return oResult
                    End Try

                End If

            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            ' DateTime.MinValue marks a time as unknown; it is the value tested before comparing
            ' with the local file and before stamping the downloaded copy.
            Dim dtLastModified As DateTime = DateTime.MinValue
            Dim dtCreationTime As DateTime = DateTime.MinValue
            Dim bOkayToDownload As Boolean = False
            ' The properties are read from the reference that passed the existence check. A
            ' property with no value makes .Value throw, and the empty Catch leaves
            ' DateTime.MinValue. LocalDateTime converts the service's time to this machine's zone
            ' so it can be compared with GetLastWriteTime, which is also local.
            Try
                dtLastModified = oBlockBlob.Properties.LastModified.Value.LocalDateTime
            Catch
            End Try

            Try
                dtCreationTime = oBlockBlob.Properties.Created.Value.LocalDateTime
            Catch
            End Try

            ' Worked example: a blob last modified at 10:05 local time and a local copy last
            ' written at 10:00 give 10:00 < 10:05, so it downloads; the write time is then set to
            ' 10:05 below, and the next call compares 10:05 < 10:05, which is false, and skips. An
            ' unknown LastModified always downloads, since there is nothing to compare.
            If (dtLastModified = DateTime.MinValue) Then
                bOkayToDownload = True
            Else
                Dim bFileExists As Boolean = False
                Dim sDestination As String = System.IO.Path.Combine(DownloadFilePath, DownloadFileName)
                ' File.Exists returns False for a path it cannot check, such as an empty or
                ' inaccessible one, and that also leads to a download here.
                bFileExists = IO.File.Exists(sDestination)

                If (bFileExists = False) Then
                    bOkayToDownload = True
                Else
                    Dim dtLocal As DateTime = System.IO.File.GetLastWriteTime(sDestination)

                    If (dtLocal < dtLastModified) Then
                        bOkayToDownload = True
                    End If
                End If

            End If

            If (bOkayToDownload) Then
                Dim nFileLen As Long = 0
                Try
                    nFileLen = oBlockBlob.Properties.Length
                Catch
                End Try

                ' Blobs under 10,000,000 bytes are buffered in memory and written through
                ' SaveMemoryStream; larger ones go straight to disk with DownloadToFile and
                ' FileMode.Create, which replaces an existing copy. If Length cannot be read,
                ' nFileLen stays 0 and the memory path is taken whatever the real size.
                If (nFileLen < 10000000) Then
                    Dim oMS As IO.MemoryStream = Nothing
                    Try
                        oMS = New IO.MemoryStream
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try

                    Try
                        oBlockBlob.DownloadToStream(oMS)
                    Catch ex As Exception
                        Try
                            oMS.Close()
                        Catch
                        End Try
                        Try
                            oMS.Dispose()
                        Catch
                        End Try
                        oMS = Nothing
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try

                    ' A zero-length download counts as a failure:
                    ' BlockBlobRetrievalStreamIsEmptyFailure is returned and no local file is
                    ' written or replaced, so an existing local copy survives.
                    If (oMS.Length > 0) Then
                        Try
                            ' The buffer goes to disk only after the whole blob has arrived, so a
                            ' transfer that fails on this path leaves any existing local file
                            ' untouched; a failure creating the folder or the file is reported as
                            ' BlockBlobRetrievalFileFailure.
                            SaveMemoryStream(oMS, System.IO.Path.Combine(DownloadFilePath, DownloadFileName))
                        Catch ex As Exception
                            Try
                                oMS.Close()
                            Catch
                            End Try
                            Try
                                oMS.Dispose()
                            Catch
                            End Try
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                            oResult.Ex = ex
                            Return oResult
                        End Try
                    Else
                        Try
                            oMS.Close()
                        Catch
                        End Try
                        Try
                            oMS.Dispose()
                        Catch
                        End Try
                        oMS = Nothing
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                        Return oResult
                    End If

                    ' Each cleanup step has its own empty Catch, so releasing the buffer can never
                    ' turn a completed download into a failure.
                    Try
                        oMS.Close()
                    Catch
                    End Try
                    Try
                        oMS.Dispose()
                    Catch
                    End Try

                Else
                    Try
                        ' The folder must already exist on this path, since DownloadToFile does
                        ' not create it as SaveMemoryStream does on the memory path; a missing
                        ' folder ends as BlockBlobRetrievalFileFailure.
                        oBlockBlob.DownloadToFile(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), System.IO.FileMode.Create)
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try
                End If

                ' Times are set only after a download, and failures are ignored: the file keeps
                ' the write time the file system gave it, normally later than the blob's, so the
                ' next call will see it as up to date and skip.
                Try
                    If (dtLastModified <> DateTime.MinValue) Then
                        System.IO.File.SetLastWriteTime(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), dtLastModified)
                    End If
                Catch ex As Exception

                End Try

                ' The creation time is copied when the service reported one; it plays no part in
                ' the newer-than test above.
                Try
                    If (dtCreationTime <> DateTime.MinValue) Then
                        System.IO.File.SetCreationTime(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), dtCreationTime)
                    End If
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
            Return oResult
        Finally
            Try
                ' Restores the override that was in place before the call, Nothing included, so a
                ' caller that had set its own cursor gets it back.
                Mouse.OverrideCursor = cur
            Catch
            End Try
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Same flow as the four-argument overload, with DownloadTimeoutSeconds shaping the transfer. A
    ''' positive value sends every blob, whatever its size, through the in-memory path as a single
    ''' attempt limited to that many seconds. Zero reads the length and keeps the size-based choice
    ''' with default options. A negative value skips the length read, so it also takes the in-memory
    ''' path, but with default options and no time limit from this code.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(ByVal AzureFileName As String,
                                                            ByVal AzureContainerName As String,
                                                            ByVal DownloadTimeoutSeconds As Integer,
                                                            ByVal DownloadFilePath As String,
                                                            ByVal DownloadFileName As String) As AzureResult
        Dim oResult As AzureResult

        oResult = New AzureResult

        ' Cursor handling matches the four-argument overload: saved here, shown as Wait, restored
        ' in the Finally on every exit.
        Dim cur As Cursor = Nothing

        Try
            ' Update the Cursor
            cur = Mouse.OverrideCursor
            Mouse.OverrideCursor = Cursors.Wait
        Catch
        End Try

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            'access file
            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                If Not (bExists) Then
                    Try
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        End If
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return oResult
                    End Try

                End If

            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            Dim dtLastModified As DateTime = DateTime.MinValue
            Dim dtCreationTime As DateTime = DateTime.MinValue
            Dim bOkayToDownload As Boolean = False
            Try
                dtLastModified = oBlockBlob.Properties.LastModified.Value.LocalDateTime
            Catch
            End Try

            Try
                dtCreationTime = oBlockBlob.Properties.Created.Value.LocalDateTime
            Catch
            End Try

            ' Same newer-than decision as the four-argument overload, with local times on both
            ' sides.
            If (dtLastModified = DateTime.MinValue) Then
                bOkayToDownload = True
            Else
                Dim bFileExists As Boolean = False
                Dim sDestination As String = System.IO.Path.Combine(DownloadFilePath, DownloadFileName)
                bFileExists = IO.File.Exists(sDestination)

                If (bFileExists = False) Then
                    bOkayToDownload = True
                Else
                    Dim dtLocal As DateTime = System.IO.File.GetLastWriteTime(sDestination)

                    If (dtLocal < dtLastModified) Then
                        bOkayToDownload = True
                    End If
                End If

            End If

            If (bOkayToDownload) Then
                Dim nFileLen As Long = 0
                ' The length is read only when DownloadTimeoutSeconds is zero; otherwise nFileLen
                ' stays 0, so DownloadToFile below is reachable only with a zero timeout and a
                ' blob of at least 10,000,000 bytes.
                If (DownloadTimeoutSeconds = 0) Then
                    Try
                        nFileLen = oBlockBlob.Properties.Length
                    Catch
                    End Try
                End If

                If (nFileLen < 10000000) Then
                    Dim oMS As IO.MemoryStream = Nothing
                    Try
                        oMS = New IO.MemoryStream
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try

                    Try
                        ' ServerTimeout limits each request on the service side and
                        ' MaximumExecutionTime limits the whole operation on the client, both set
                        ' to the same span, and NoRetry makes a timeout or transient error fail at
                        ' once. With 30, the transfer is abandoned after at most about 30 seconds
                        ' and reported as BlockBlobRetrievalStreamFailure with the exception.
                        If (DownloadTimeoutSeconds > 0) Then
                            Dim oBRO As BlobRequestOptions = New BlobRequestOptions()
                            oBRO.ServerTimeout = TimeSpan.FromSeconds(DownloadTimeoutSeconds)
                            oBRO.MaximumExecutionTime = TimeSpan.FromSeconds(DownloadTimeoutSeconds)
                            oBRO.RetryPolicy = New Microsoft.WindowsAzure.Storage.RetryPolicies.NoRetry

                            ' The Nothing argument is the access condition, so the blob is read
                            ' whatever its current ETag.
                            oBlockBlob.DownloadToStream(oMS,
                                                        Nothing,
                                                        oBRO)
                        Else
                            oBlockBlob.DownloadToStream(oMS)
                        End If


                    Catch ex As Exception
                        Try
                            oMS.Close()
                        Catch
                        End Try
                        Try
                            oMS.Dispose()
                        Catch
                        End Try
                        oMS = Nothing
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try

                    If (oMS.Length > 0) Then
                        Try
                            SaveMemoryStream(oMS, System.IO.Path.Combine(DownloadFilePath, DownloadFileName))
                        Catch ex As Exception
                            Try
                                oMS.Close()
                            Catch
                            End Try
                            Try
                                oMS.Dispose()
                            Catch
                            End Try
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                            oResult.Ex = ex
                            Return oResult
                        End Try
                    Else
                        Try
                            oMS.Close()
                        Catch
                        End Try
                        Try
                            oMS.Dispose()
                        Catch
                        End Try
                        oMS = Nothing
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                        Return oResult
                    End If

                    Try
                        oMS.Close()
                    Catch
                    End Try
                    Try
                        oMS.Dispose()
                    Catch
                    End Try

                Else
                    Try
                        oBlockBlob.DownloadToFile(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), System.IO.FileMode.Create)
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try
                End If

                Try
                    If (dtLastModified <> DateTime.MinValue) Then
                        System.IO.File.SetLastWriteTime(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), dtLastModified)
                    End If
                Catch ex As Exception

                End Try

                Try
                    If (dtCreationTime <> DateTime.MinValue) Then
                        System.IO.File.SetCreationTime(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), dtCreationTime)
                    End If
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
            Return oResult
        Finally
            Try
                Mouse.OverrideCursor = cur
            Catch
            End Try
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Downloads the blob unconditionally, replacing any local copy, and sets only the local last
    ''' write time, leaving the creation time to the file system. It does not change the cursor. Its
    ''' size test is "greater than 10,000,000", so a blob of exactly 10,000,000 bytes is buffered in
    ''' memory here but goes to DownloadToFile in the IfNewer overloads.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzure(ByVal AzureFileName As String,
                                                     ByVal AzureContainerName As String,
                                                     ByVal DownloadFilePath As String,
                                                     ByVal DownloadFileName As String) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            'access file
            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            ' Same alternate-case lookup as DocumentExistsInAzure; the local file keeps
            ' DownloadFileName whatever case the found blob has.
            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                If Not (bExists) Then
                    Try
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                Return oResult
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return oResult

                        End If
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return oResult
                    End Try

                End If

            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            Dim oMS As IO.MemoryStream = Nothing
            Dim dtLastModified As DateTime = DateTime.MinValue
            Try
                ' An unreadable LastModified leaves MinValue, and the stamp at the end is then
                ' skipped, so the new file keeps the time the file system gave it.
                dtLastModified = oBlockBlob.Properties.LastModified.Value.LocalDateTime
            Catch
            End Try

            ' Properties.Length and DownloadToFile have no handler of their own here, so a failure
            ' in either reaches the outer Catch and is reported as Unhandled rather than as a
            ' retrieval code.
            If (oBlockBlob.Properties.Length > 10000000) Then
                oBlockBlob.DownloadToFile(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), System.IO.FileMode.Create)
            Else
                Try
                    oMS = New IO.MemoryStream
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                    oResult.Ex = ex
                    Return oResult
                End Try

                Try
                    oBlockBlob.DownloadToStream(oMS)
                Catch ex As Exception
                    Try
                        oMS.Close()
                    Catch
                    End Try
                    Try
                        oMS.Dispose()
                    Catch
                    End Try
                    oMS = Nothing
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                    oResult.Ex = ex
                    Return oResult
                End Try

                ' As in the IfNewer overloads, an empty buffer means no local file is written.
                If (oMS.Length > 0) Then
                    Try
                        SaveMemoryStream(oMS, System.IO.Path.Combine(DownloadFilePath, DownloadFileName))
                    Catch ex As Exception
                        Try
                            oMS.Close()
                        Catch
                        End Try
                        Try
                            oMS.Dispose()
                        Catch
                        End Try
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try
                Else
                    Try
                        oMS.Close()
                    Catch
                    End Try
                    Try
                        oMS.Dispose()
                    Catch
                    End Try
                    oMS = Nothing
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                    Return oResult
                End If

                Try
                    oMS.Close()
                Catch
                End Try
                Try
                    oMS.Dispose()
                Catch
                End Try
            End If

            Try
                If (dtLastModified <> DateTime.MinValue) Then
                    ' The stamp lets a later DownloadDocumentFromAzureIfNewer call for the same
                    ' path skip this blob while it is unchanged.
                    System.IO.File.SetLastWriteTime(System.IO.Path.Combine(DownloadFilePath, DownloadFileName), dtLastModified)
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Uploads with no caller metadata, so only the LastModified entry taken from the source file
    ''' is written.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(ByVal SourcePath As String,
                                                 ByVal Destination As String,
                                                 ByVal AzureContainerName As String) As AzureResult

        Return UploadDocumentToAzure(SourcePath, Destination, AzureContainerName, Nothing)

    End Function

    ''' <summary>
    ''' Uploads a local file to Destination in the container, creating the container if it is
    ''' missing, then writes metadata. The source is opened first, so a missing or locked file fails
    ''' before any storage work, and every exit after that closes it, either in its failure branch
    ''' or in the Finally. Once the content is up, metadata failures are swallowed and the result
    ''' reflects the upload alone.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(ByVal SourcePath As String,
                                                 ByVal Destination As String,
                                                 ByVal AzureContainerName As String,
                                                 ByVal oMetadata As AzureMetaData) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Dim oS As IO.Stream = Nothing

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()

            Try
                ' FileShare.ReadWrite lets the file be opened while another process has it open
                ' for writing; the upload then sends whatever the file holds as it is read.
                oS = System.IO.File.Open(SourcePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Catch ex As Exception
                ' A missing, locked or unreadable source is reported as SourceFileFailure before
                ' any connection is attempted, and nothing is sent.
                oResult.ErrorCode = AzureResult.AzureResultCode.SourceFileFailure
                oResult.Ex = ex
                Return oResult
            End Try

            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            ' From here on the source stream is open, so each failure branch closes and disposes
            ' it before returning.
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Try
                        If (oS IsNot Nothing) Then oS.Close()
                    Catch
                    End Try
                    Try
                        If (oS IsNot Nothing) Then oS.Dispose()
                    Catch
                    End Try
                    ' Setting oS to Nothing makes the IsNot Nothing checks in the Finally skip a
                    ' second Close and Dispose.
                    oS = Nothing
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Try
                        If (oS IsNot Nothing) Then oS.Close()
                    Catch
                    End Try
                    Try
                        If (oS IsNot Nothing) Then oS.Dispose()
                    Catch
                    End Try
                    oS = Nothing
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Try
                        If (oS IsNot Nothing) Then oS.Close()
                    Catch
                    End Try
                    Try
                        If (oS IsNot Nothing) Then oS.Dispose()
                    Catch
                    End Try
                    oS = Nothing
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End If

            Try
                ' CreateIfNotExists, rather than Create, does not fail if another client creates
                ' the container between the existence check and this call.
                If Not CloudBlobContainerExists(oC) Then
                    Try
                        ' Containers created here use BlobContainerPublicAccessType.Off, so their
                        ' blobs cannot be read by URL without the account key.
                        ' GetOrCreateAzureContainer creates containers with no public access.
                        oC.CreateIfNotExists(BlobContainerPublicAccessType.Off)
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                        oResult.Ex = ex
                        Try
                            If (oS IsNot Nothing) Then oS.Close()
                        Catch
                        End Try
                        Try
                            If (oS IsNot Nothing) Then oS.Dispose()
                        Catch
                        End Try
                        oS = Nothing
                        Return oResult
                    End Try
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End Try

            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                ' Destination is used as given, with no alternate-case lookup; blob names are
                ' case-sensitive, so "a.PDF" and "a.pdf" become separate blobs.
                oBlockBlob = oC.GetBlockBlobReference(Destination)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End Try

            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End If

            Try
                ' UploadFromStream reads from the stream's current position, the start here since
                ' the file was just opened, and replaces any existing blob of that name along with
                ' its metadata, which is why metadata is written in a separate step after it.
                oBlockBlob.UploadFromStream(oS)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Try
                    If (oS IsNot Nothing) Then oS.Close()
                Catch
                End Try
                Try
                    If (oS IsNot Nothing) Then oS.Dispose()
                Catch
                End Try
                oS = Nothing
                Return oResult
            End Try

            Dim sFileTime As String = String.Empty
            Try
                ' The source's write time, in this machine's local zone, is stored as text in the
                ' exact "yyyyMMddHHmmss" form that GetDocumentFileTime parses back; the text
                ' carries no zone. If the time cannot be read, sFileTime stays empty and no
                ' LastModified entry is written.
                sFileTime = Format(System.IO.File.GetLastWriteTime(SourcePath), "yyyyMMddHHmmss")
            Catch
            End Try

            Try
                Dim bMetaDataChange As Boolean = False

                If Not (String.IsNullOrEmpty(sFileTime)) Then
                    If (oBlockBlob.Metadata.ContainsKey("LastModified")) Then
                        oBlockBlob.Metadata("LastModified") = sFileTime
                    Else
                        oBlockBlob.Metadata.Add("LastModified", sFileTime)
                    End If

                    bMetaDataChange = True
                End If

                If Not (oMetadata Is Nothing) Then
                    ' Each value is trimmed; a key whose value is empty after trimming is removed
                    ' instead of stored, and every key, stored or removed, marks the metadata as
                    ' changed. A key whose GetMetaData call throws is treated as empty.
                    For Each sKey As String In oMetadata.Keys
                        Dim sV As String = String.Empty
                        Try
                            sV = oMetadata.GetMetaData(sKey, String.Empty)
                        Catch ex As Exception

                        End Try
                        sV = sV.Trim
                        If Not (String.IsNullOrEmpty(sV)) Then
                            ' The reference's metadata was not fetched from the service, so
                            ' ContainsKey sees only entries added in this call; the check keeps
                            ' Add from throwing when oMetadata also has "LastModified", which then
                            ' replaces the file time because caller keys are applied last.
                            If (oBlockBlob.Metadata.ContainsKey(sKey)) Then
                                oBlockBlob.Metadata(sKey) = sV
                            Else
                                oBlockBlob.Metadata.Add(sKey, sV)
                            End If
                        Else
                            If (oBlockBlob.Metadata.ContainsKey(sKey)) Then
                                oBlockBlob.Metadata.Remove(sKey)
                            End If
                        End If

                        bMetaDataChange = True
                    Next
                End If

                ' The flag is set as soon as a file time exists or oMetadata has any key, so with
                ' neither no request is sent.
                If (bMetaDataChange) Then
                    ' SetMetadata sends the whole dictionary in one request, and the service
                    ' replaces the blob's stored metadata with it.
                    oBlockBlob.SetMetadata()
                End If

            Catch
            End Try

        Catch ex As Exception
            ' Anything escaping the per-step handlers is reported as Unhandled, and the Finally
            ' below still closes the source.
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        Finally
            ' The Finally closes the source on success and on the Unhandled path; earlier failure
            ' branches already closed it and left oS as Nothing.
            Try
                If (oS IsNot Nothing) Then oS.Close()
            Catch
            End Try
            Try
                If (oS IsNot Nothing) Then oS.Dispose()
            Catch
            End Try
            oS = Nothing
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Rewrites a stored blob's metadata without uploading content. When the container is missing,
    ''' it is created with no public access, as in UploadDocumentToAzure.
    ''' </summary>
    Public Shared Function UpdateDocumentMetadataToAzure(ByVal Destination As String,
                                                         ByVal AzureContainerName As String,
                                                         ByVal oMetadata As AzureMetaData) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            ' When the container had to be created it holds no blob yet, so the SetMetadata call
            ' below fails and the result is BlockBlobFailure, with the new empty container left in
            ' place.
            Try
                If Not CloudBlobContainerExists(oC) Then
                    Try
                        oC.CreateIfNotExists(BlobContainerPublicAccessType.Off)
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                        oResult.Ex = ex
                        Return oResult
                    End Try
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                ' Destination is used as given here, with no alternate-case name, while
                ' GetDocumentFileTime below does try one when it reads the time.
                oBlockBlob = oC.GetBlockBlobReference(Destination)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                Return oResult
            End Try

            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return oResult
            End If

            Dim sFileTime As String = String.Empty
            ' The LastModified entry is carried over by reading the blob's current write time
            ' through GetDocumentFileTime, which prefers an existing metadata value and otherwise
            ' returns the server time in UTC, so the text written back is in whichever zone its
            ' source used; the status it returns is not examined. When that lookup fails it
            ' returns DateTime.MinValue, which Format turns into a non-empty fourteen-digit
            ' string, so that text is stored, and a later GetDocumentFileTime treats the parsed
            ' MinValue as absent.
            Try
                Dim oReturnResult As AzureResult = Nothing
                sFileTime = Format(AzureFunctions.GetDocumentFileTime(Destination, AzureContainerName, AzureFunctions.FileTimeValue.LastWriteTime, oReturnResult), "yyyyMMddHHmmss")
            Catch
            End Try

            Try
                Dim bMetaDataChange As Boolean = False

                If Not (String.IsNullOrEmpty(sFileTime)) Then
                    If (oBlockBlob.Metadata.ContainsKey("LastModified")) Then
                        oBlockBlob.Metadata("LastModified") = sFileTime
                    Else
                        oBlockBlob.Metadata.Add("LastModified", sFileTime)
                    End If

                    bMetaDataChange = True
                End If

                ' Same merge rules as UploadDocumentToAzure. This reference was never fetched, so
                ' the request sent by SetMetadata carries only LastModified and the caller's
                ' non-empty keys, and the service replaces whatever metadata the blob held with
                ' that set.
                If Not (oMetadata Is Nothing) Then
                    For Each sKey As String In oMetadata.Keys
                        Dim sV As String = String.Empty
                        Try
                            sV = oMetadata.GetMetaData(sKey, String.Empty)
                        Catch
                        End Try
                        sV = sV.Trim
                        If Not (String.IsNullOrEmpty(sV)) Then
                            If (oBlockBlob.Metadata.ContainsKey(sKey)) Then
                                oBlockBlob.Metadata(sKey) = sV
                            Else
                                oBlockBlob.Metadata.Add(sKey, sV)
                            End If
                        Else
                            If (oBlockBlob.Metadata.ContainsKey(sKey)) Then
                                oBlockBlob.Metadata.Remove(sKey)
                            End If
                        End If

                        bMetaDataChange = True
                    Next
                End If

                If (bMetaDataChange) Then
                    oBlockBlob.SetMetadata()
                End If

            Catch ex As Exception
                ' A metadata failure is reported here as BlockBlobFailure with its exception; a
                ' Destination with no stored blob fails at SetMetadata and ends here.
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try

        Return oResult

    End Function

#Region "Save File Routine"

    ''' <summary>
    ''' Writes a downloaded buffer to disk, creating the folder first. Failures to create the folder
    ''' or the file reach the caller's Catch; later write errors are absorbed here.
    ''' </summary>
    Private Shared Sub SaveMemoryStream(ms As IO.MemoryStream, FileName As String)
        Dim oFile As System.IO.FileStream

        ' A Nothing stream writes nothing and returns without error, so no file is created.
        If (Not ms Is Nothing) Then
            ' FileName needs a directory part. For a bare name GetDirectoryName gives an empty
            ' string and CreateDirectory throws, so the sub throws without writing. An empty
            ' DownloadFilePath in the callers' Path.Combine produces such a bare name.
            If (System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(FileName)) = False) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))
            End If

            oFile = Nothing
            ' File.Create replaces an existing file with an empty one before any bytes are
            ' written, so the previous local copy is gone from this point on.
            oFile = System.IO.File.Create(FileName)

            If (oFile IsNot Nothing) Then

                Try
                    ' WriteTo copies the MemoryStream's full contents whatever its Position, so
                    ' the callers need not rewind after downloading into it.
                    ms.WriteTo(oFile)
                Catch
                End Try

                Try
                    '  Push out the remaining bytes.
                    oFile.Flush()
                Catch
                End Try

                Try
                    oFile.Close()
                Catch
                End Try

                Try
                    oFile.Dispose()
                Catch
                End Try

                oFile = Nothing
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Selects the time GetDocumentFileTime returns: CreationTime is the service's creation time,
    ''' LastWriteTime prefers the "LastModified" metadata written on upload and otherwise uses the
    ''' service's last-modified time, and LastWriteTimeUtc is the LastWriteTime value converted to
    ''' UTC.
    ''' </summary>
    Public Enum FileTimeValue
        CreationTime = 0
        LastWriteTime = 1
        LastWriteTimeUtc = 2
    End Enum

    ''' <summary>
    ''' Returns one time of a blob, located with the same alternate-case retry as the other lookups,
    ''' and reports status through oAzureResult, which is assigned on every path. Any failure
    ''' returns DateTime.MinValue with the failing step's code in oAzureResult; only the success
    ''' path sets ErrorCode to Ok and clears Ex explicitly, unlike the other routines, which leave a
    ''' successful result as constructed.
    ''' </summary>
    Public Shared Function GetDocumentFileTime(ByVal AzureFileName As String,
                                               ByVal AzureContainerName As String,
                                               ByVal nValue As FileTimeValue,
                                               ByRef oAzureResult As AzureResult) As Date

        Dim oResult As AzureResult

        oResult = New AzureResult
        ' dResult starts at DateTime.MinValue, the value returned on every failure and kept when
        ' no time could be read.
        Dim dResult As DateTime = DateTime.MinValue

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()

            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    oAzureResult = oResult
                    Return DateTime.MinValue
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                oAzureResult = oResult
                Return DateTime.MinValue
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    oAzureResult = oResult
                    Return DateTime.MinValue
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                oAzureResult = oResult
                Return DateTime.MinValue
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    oAzureResult = oResult
                    Return DateTime.MinValue
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                oAzureResult = oResult
                Return DateTime.MinValue
            End If

            'check container exists
            Try
                ' Every early exit assigns oAzureResult before returning MinValue, so the caller
                ' can read the status whatever happened.
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    oAzureResult = oResult
                    Return DateTime.MinValue
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                oAzureResult = oResult
                Return DateTime.MinValue
            End Try

            Dim oBlockBlob As CloudBlockBlob = Nothing
            Try
                oBlockBlob = oC.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                oAzureResult = oResult
                Return DateTime.MinValue
            End Try
            If (oBlockBlob Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oAzureResult = oResult
                Return DateTime.MinValue
            End If

            Try
                'Check for existence and try some case manipulations if required
                Dim bExists As Boolean = blockBlobExists(oBlockBlob)

                If Not (bExists) Then
                    Try
                        Dim sExtension As String = System.IO.Path.GetExtension(AzureFileName)

                        Dim sAlternate As String = String.Empty

                        If (sExtension = sExtension.ToLower) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToUpper

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                oAzureResult = oResult
                                Return DateTime.MinValue
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            oAzureResult = oResult
                            Return DateTime.MinValue

                        ElseIf (sExtension = sExtension.ToUpper) Then
                            sAlternate = AzureFileName.Substring(0, AzureFileName.Length - sExtension.Length) + sExtension.ToLower

                            Try
                                oBlockBlob = oC.GetBlockBlobReference(sAlternate)
                            Catch ex As Exception
                                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                oResult.Ex = ex
                                oAzureResult = oResult
                                Return DateTime.MinValue
                            End Try
                            If (blockBlobExists(oBlockBlob)) Then
                                Exit Try
                            End If

                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            oAzureResult = oResult
                            Return DateTime.MinValue

                        Else
                            'Where the file extension mixes upper and lower case there is no alternate to test for
                            oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            oAzureResult = oResult
                            Return DateTime.MinValue

                        End If

                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        oAzureResult = oResult
                        Return DateTime.MinValue
                    End Try

                End If

            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                oResult.Ex = ex
                oAzureResult = oResult
                Return DateTime.MinValue

            End Try

            Try
                ' nValue selects the source; a value outside the three members matches no Case,
                ' leaving dResult at MinValue, and the method still reports Ok.
                Select Case nValue
                    Case FileTimeValue.CreationTime
                        ' Created.Value.DateTime is the clock time in whatever offset the service
                        ' returned, with Kind Unspecified and no conversion to local time. If no
                        ' creation time was reported, .Value throws and the Catch below returns
                        ' MinValue with BlockBlobFailure.
                        dResult = oBlockBlob.Properties.Created.Value.DateTime

                    Case FileTimeValue.LastWriteTime, FileTimeValue.LastWriteTimeUtc
                        Try
                            Dim sLastModified As String = String.Empty

                            Try
                                ' Reads the metadata held on the reference after the existence
                                ' check; a missing key, or an error reading it, leaves
                                ' sLastModified empty and the server time is used.
                                If (oBlockBlob.Metadata.ContainsKey("LastModified")) Then
                                    sLastModified = oBlockBlob.Metadata("LastModified")
                                End If
                            Catch
                            End Try

                            ' The text must match "yyyyMMddHHmmss" exactly in the invariant
                            ' culture; text that does not parse, or parses to DateTime.MinValue,
                            ' is replaced by the server's last-modified time. A parsed value has
                            ' Kind Unspecified and holds the uploader's local clock time, while
                            ' the fallback has Kind Utc, so for LastWriteTime the two sources can
                            ' differ by the uploader's offset from UTC.
                            If Not (String.IsNullOrEmpty(sLastModified)) Then
                                Try
                                    If String.IsNullOrEmpty(sLastModified) Then
                                        dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                                    ElseIf Not DateTime.TryParseExact(sLastModified, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dResult) Then
                                        dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                                    ElseIf (DateTime.Compare(dResult, DateTime.MinValue) = 0) Then
                                        dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                                    End If

                                Catch ex As Exception
                                    dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                                End Try
                                ' Exit Try leaves the Try of this Case, skipping the server-time
                                ' read that follows.
                                Exit Try
                            End If

                            ' Reached only when no metadata value was found. If the server time is
                            ' missing too, the empty Catch leaves dResult at MinValue and, for
                            ' LastWriteTime, the method still reports Ok.
                            Try
                                dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                            Catch
                            End Try

                        Catch ex As Exception
                            dResult = oBlockBlob.Properties.LastModified.Value.UtcDateTime
                        End Try
                End Select
                ' The metadata holds the local write time; the server's time is already UTC (its Kind
                ' says so), which ToUniversalTime leaves as it is.
                If nValue = FileTimeValue.LastWriteTimeUtc Then dResult = dResult.ToUniversalTime()

            Catch ex As Exception
                ' Reached when reading a time throws outside the inner handlers, such as a missing
                ' creation time, or when a fallback read inside a Catch throws again.
                oResult.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oResult.Ex = ex
                oAzureResult = oResult
                Return DateTime.MinValue
            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
            oAzureResult = oResult
            Return DateTime.MinValue
        End Try

        oResult.ErrorCode = AzureResult.AzureResultCode.Ok
        oResult.Ex = Nothing

        oAzureResult = oResult
        Return dResult

    End Function

#End Region

#Region "Azure Container Routines"

    ''' <summary>
    ''' Checks the container only, with no blob lookup; success leaves the result as constructed,
    ''' and a missing container or a failed check is reported as in DeleteAzureDocument.
    ''' </summary>
    Public Shared Function ContainerExistsInAzure(ByVal AzureContainerName As String) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            'check container exists
            Try
                If Not CloudBlobContainerExists(oC) Then
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Ensures the container exists. An existing container, or one created now, returns the result
    ''' without a code; a failed Create gives BlobContainerExistenceFailure with no Ex, while a
    ''' failed existence check keeps its exception.
    ''' </summary>
    Public Shared Function GetOrCreateAzureContainer(ByVal AzureContainerName As String) As AzureResult

        Dim oResult As AzureResult

        oResult = New AzureResult

        Try

            Dim connectionString As String

            connectionString = BuildConnectionString()
            Dim oQ As CloudStorageAccount = Nothing
            Dim nTries As Integer = 3
            While (nTries > 0)
                ' Parse the connection string and return a reference to the storage account.
                Try
                    oQ = CloudStorageAccount.Parse(connectionString)
                    Exit While
                Catch exAccount As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    oResult.Ex = exAccount
                    Return oResult
                End Try
            End While
            If (oQ Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return oResult
            End If

            Dim oB As CloudBlobClient = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oB = oQ.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oB Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return oResult
            End If

            Dim oC As CloudBlobContainer = Nothing
            nTries = 3
            While (nTries > 0)
                Try
                    oC = oB.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    oResult.Ex = ex
                    Return oResult
                End Try
            End While
            If (oC Is Nothing) Then
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return oResult
            End If

            Try
                ' Create is reached only when the service reported the container missing; a check
                ' that throws ends at the Catch below with its exception and no create attempt.
                If Not CloudBlobContainerExists(oC) Then
                    Try
                        ' Create, unlike CreateIfNotExists, throws if another client created the
                        ' container between the check and this call, which is then reported as
                        ' BlobContainerExistenceFailure.
                        oC.Create()
                    Catch ex As Exception
                        oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    End Try
                    ' This Return follows any create attempt, successful or not; an existing
                    ' container skips the block and reaches the final Return.
                    Return oResult
                End If
            Catch ex As Exception
                oResult.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                oResult.Ex = ex
                Return oResult
            End Try

        Catch ex As Exception
            oResult.ErrorCode = AzureResult.AzureResultCode.Unhandled
            oResult.Ex = ex
        End Try

        Return oResult

    End Function

#End Region

End Class
